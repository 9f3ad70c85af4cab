<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents WriteBlueGamma As System.Windows.Forms.Button
    Friend WithEvents WriteGreenGamma As System.Windows.Forms.Button
    Friend WithEvents WriteRedGamma As System.Windows.Forms.Button
    Friend WithEvents ReadBlueGamma As System.Windows.Forms.Button
    Friend WithEvents ReadGreenGamma As System.Windows.Forms.Button
    Friend WithEvents ReadRedGamma As System.Windows.Forms.Button
    Friend WithEvents btnReadFullGamma As System.Windows.Forms.Button
    Friend WithEvents PanelVGN As System.Windows.Forms.Panel
    Friend WithEvents btnVGNRead As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label

    'init class level variables
    Dim myPort As Array                             'COM1,COM2 etc. to store all available ports
    ''' <summary>
    ''' These arrays are Nothing until they are allocated with ReDim or assigned at run time, so
    ''' indexing any of them earlier throws a NullReferenceException.
    ''' </summary>
    Dim lblArray() As Label                         'gamma lables()
    Dim lblFPGAArray() As Label
    Dim lblGammaArray() As Label
    Dim RlblGammaArray() As Label
    Dim GlblGammaArray() As Label
    Dim BlblGammaArray() As Label
    Dim txtBoxArray() As TextBox                    'txtBox Gamma
    Dim txtBoxFPGAArray() As TextBox
    Dim lblVGNArray() As Label
    Dim txtBoxVGNArray() As TextBox

    ''' <summary>
    ''' Like the arrays above, these are Nothing until allocated.
    ''' </summary>
    Dim RedGammaArray() As TextBox
    Dim GreenGammaArray() As TextBox
    Dim BlueGammaArray() As TextBox

    ''' <summary>
    ''' Bounds run from 0 to 6, so the array holds seven bytes.
    ''' </summary>
    Dim RxArray(6) As Byte                          'für row F
    ''' <summary>
    ''' The string is Nothing until first assigned. The &amp; operator treats Nothing as an empty
    ''' string, but calling a member on it before assignment throws.
    ''' </summary>
    Dim RxString As String                          'für row 0 und A
    Dim ExpectedByteCount As Integer
    Dim DUT As String                               'String for Device Under Test
    Dim RegistersCount As Integer
    Dim SerialTransmissionFlag As Boolean
    Dim ScanDirection As Integer
    Dim lastcolor As Boolean
    Dim Rev As Integer
    ''' <summary>
    ''' Bounds run from 0 to 131072 inclusive, so the array holds 131073 bytes, one more than 128
    ''' KB.
    ''' </summary>
    Public mem(0 To 131072) As Byte
    Dim MEM_START As Long
    Dim MEM_END As Long
    Private _100msCounter As Integer 'keeps track of when a new line is required
    Private AccessingSerialPort As Boolean

    ''' <summary>
    ''' InitializeComponent must run first. Until it does, every WithEvents control field is Nothing
    ''' and none of their Handles procedures are attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form dispose even if disposing the component container
        ' throws.
        Try
            ' The components container is released only on an explicit Dispose call. When
            ' disposing is False, other managed objects must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
