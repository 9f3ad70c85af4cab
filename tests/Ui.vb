' Runs frmMain for the tests as the program starts it, on one UI thread, beside an in-process board
' stand-in on the board end of the link (WUXGASW_BOARD). The form's modal boxes are answered: a
' message box gets Answer and its text is kept in Messages, any other dialog is cancelled.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Ui

    Public Device As Stubs.Board
    Public Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public Form As frmMain
    Private Marshal As Control
    Private ReadOnly Started As New Threading.ManualResetEvent(False)

    ''' <summary>
    ''' A new frmMain, shown, with the one before it disposed (which closes its port).
    ''' </summary>
    Public Function Start() As frmMain
        If Marshal Is Nothing Then
            Device = New Stubs.Board(Environment.GetEnvironmentVariable("WUXGASW_BOARD"))
            Dim BoardThread As New Threading.Thread(AddressOf Device.Run)
            BoardThread.IsBackground = True
            BoardThread.Start()
            Dim UiThread As New Threading.Thread(AddressOf RunUi)
            UiThread.IsBackground = True
            UiThread.SetApartmentState(Threading.ApartmentState.STA)
            UiThread.Start()
            Started.WaitOne()
        End If
        Device.Silent = False
        Answer = DialogResult.OK
        Messages.Clear()
        Run(Sub()
                If Form IsNot Nothing Then Form.Dispose()
                Form = New frmMain()
                Form.Show()
            End Sub)
        Return Form
    End Function

    ''' <summary>
    ''' Start, then the port chosen as the user chooses it.
    ''' </summary>
    Public Function StartOnPort() As frmMain
        Start()
        Run(Sub() Form.cmbPort.SelectedItem = "/dev/ttyUSB0")
        Return Form
    End Function

    Public Sub Run(ByVal Action As Action)
        Marshal.Invoke(Action)
    End Sub

    Public Sub Click(ByVal Button As Button)
        Run(Sub() Button.PerformClick())
    End Sub

    Private Sub RunUi()
        Marshal = New Control()
        Marshal.CreateControl()
        Dim Handle = Marshal.Handle
        Dim Answerer As New Timer()
        Answerer.Interval = 100
        AddHandler Answerer.Tick, AddressOf AnswerDialogs
        Answerer.Start()
        Started.Set()
        Application.Run()
    End Sub

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        For Each Dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            If TypeOf Dialog Is frmMain Then Continue For
            Dim Text = Dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If Text IsNot Nothing Then
                Messages.Add(Text.GetValue(Dialog))
                Dialog.DialogResult = Answer
            Else
                Dialog.DialogResult = DialogResult.Cancel
            End If
        Next
    End Sub

End Module
