' Builds and drives the main form. On load it lists the serial ports and creates the register,
' gamma, VGN and FPGA panels from labels and text boxes made in code, then sets the initial
' product and user state. Serial reads follow a request/reply pattern. ReadVGNRegister sends a
' fixed 9-byte frame and waits. SerialPort1_DataReceived, once ExpectedByteCount bytes are
' buffered, turns them into a space-separated hex string, shows it in rtbReceived and stores it in
' RxString, which the waiting reader decodes. SerialTransmissionFlag lets only one read run at a
' time, even when DoEvents re-enters the form's handlers.
Imports System.Text

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' End stops the whole application at once, so no further form, timer or serial events run
    ''' after the window closes.
    ''' </summary>
    Private Sub frmMain_FormClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.FormClosed

        End

    End Sub

    ''' <summary>
    ''' The dynamic control arrays are created here, and other handlers index them. Any code that
    ''' touches lblArray, the gamma arrays, the VGN arrays or the FPGA arrays must run after these
    ''' Setup calls.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Width = 977

        ' Buttons stay disabled while the form is still being built, so no handler can run against
        ' control arrays that do not exist yet.
        DisableBtns()

        PollAvailableSerialPorts()
        ' The form is shown before the panels are filled, so the DoEvents calls in the Setup
        ' routines repaint a visible window while controls are added one by one.
        Me.Show()


        SetupRegistersControls()
        SetupGammaRegistersControls()
        SetupVGNControls()
        SetupFPGARegistersControls()

        ' The name comes from the advapi32 call wrapped by the parameterless GetUserName overload
        ' below.
        txtUserName.Text = GetUserName()

        ' ReadVGNRegister returns an empty string at once while this flag is True, so it must
        ' start False.
        SerialTransmissionFlag = False

        DUT = "WUXGA"

        CreateDefaultsFolder()

        setProdWUXGA()

        Rev = 4

    End Sub


    ''' <summary>
    ''' Fills the nine green gamma boxes from DefaultLUT. It returns without changes when no product
    ''' is selected.
    ''' </summary>
    Private Sub SetLUT()
        Dim i As Integer

        If IsProductSelected() = False Then Exit Sub

        ' SetDefaultLUT is expected to fill DefaultLUT(0) to DefaultLUT(8), which this loop reads.
        SetDefaultLUT(0)

        For i = 0 To 8
            ' A 3-character entry is split: its first character counts as the high part, times
            ' 256, and its last two characters are read as hex. For example, "1A0" gives 1*256 +
            ' 160 = 416. Any other length is converted as hex in one piece.
            If Len(DefaultLUT(i)) = 3 Then
                GreenGammaArray(i).Text = CStr(CDbl(LSet(DefaultLUT(i), 1)) * 256)
                GreenGammaArray(i).Text = CStr(CDbl(GreenGammaArray(i).Text) + Hex2Dec(Mid(DefaultLUT(i), 2, 2)))
            Else
                GreenGammaArray(i).Text = CStr(Hex2Dec(DefaultLUT(i)))
            End If

            System.Windows.Forms.Application.DoEvents()
        Next

    End Sub

    ''' <summary>
    ''' Overload resolution separates this parameterless wrapper from the two-argument Declare
    ''' below, so the call inside it reaches the Windows API and not itself.
    ''' </summary>
    Private Function GetUserName() As String

        Dim strTemp As String
        Dim lngLen As Integer
        Dim lngReturn As Integer

        ' A 50-character buffer is passed with its size. The API writes the name into it, and VB
        ' copies the ByVal String buffer back after the call.
        strTemp = New String(" "c, 50)
        lngLen = 50
        lngReturn = GetUserName(strTemp, lngLen)
        ' The API ends the name with a null character, so the text before the first null is the
        ' user name. The return code in lngReturn is not checked.
        GetUserName = strTemp.Substring(0, strTemp.IndexOf(vbNullChar))
    End Function

    Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nsize As Integer) As Integer


    ''' <summary>
    ''' Refills cmbPort with the port names the system currently reports. Clearing the list first
    ''' keeps repeated calls from adding duplicates.
    ''' </summary>
    Private Sub PollAvailableSerialPorts()

        Dim i As Integer

        cmbPort.Items.Clear()

        myPort = IO.Ports.SerialPort.GetPortNames()

        ' When no ports exist, GetPortNames gives an empty array, UBound is -1, and the loop adds
        ' nothing.
        For i = 0 To UBound(myPort, 1)
            cmbPort.Items.Add(myPort(i))
        Next i
    End Sub


    ''' <summary>
    ''' Opens SerialPort1 as 8 data bits, no parity and one stop bit at the given port and rate,
    ''' then shows the settings in the UI.
    ''' </summary>
    Private Sub SerialPortInit(ByVal PortNum As String, ByVal BaudRate As String)

        '// Com1 initialization
        SerialPort1.PortName = PortNum
        ' The string is converted implicitly to the Integer property, so a non-numeric rate throws
        ' here, before the port is opened.
        SerialPort1.BaudRate = BaudRate
        SerialPort1.Parity = IO.Ports.Parity.None
        SerialPort1.StopBits = IO.Ports.StopBits.One
        SerialPort1.DataBits = 8
        ' Open throws if the port does not exist or is already in use. In that case the text boxes
        ' below are not updated.
        SerialPort1.Open()

        '// Show initial state in UI.
        txtCurrentComPort.Text = PortNum
        txtCurrentBaudRate.Text = BaudRate

    End Sub


    ''' <summary>
    ''' Resets each register label, indices 0 to RegistersCount, to its hex address. It relies on
    ''' SetupRegistersControls having created lblArray first.
    ''' </summary>
    Private Sub ClearRegisterNames()

        Dim i As Integer

        For i = 0 To RegistersCount
            lblArray(i).Text = ""
            ' Single-digit hex addresses get a leading zero so every label has two digits: 10
            ' gives "0Ah: " and 20 gives "14h: ".
            If i < 16 Then
                lblArray(i).Text = "0" & i.ToString("X") & "h: "
            Else
                lblArray(i).Text = i.ToString("X") & "h: "
            End If
            System.Windows.Forms.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Builds the eight VGN labels and text boxes. Labels go in a column at left 0 and text boxes
    ''' in a column at left 65.
    ''' </summary>
    Private Sub SetupVGNControls()

        Dim i As Integer
        Dim MaxTop As Integer
        Dim MaxLeft As Integer
        Dim MaxRegCount As Integer

        MaxLeft = 0
        MaxTop = 8
        MaxRegCount = 8

        ' ReDim with upper bound 8 makes nine slots, but both loops fill only indices 0 to 7, the
        ' eight that btnVGNRead_Click writes to.
        ReDim lblVGNArray(MaxRegCount)
        For i = 0 To MaxRegCount - 1

            lblVGNArray(i) = New System.Windows.Forms.Label()
            lblVGNArray(i).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            lblVGNArray(i).Width = 60
            lblVGNArray(i).Height = 20
            If i < 16 Then
                lblVGNArray(i).Text = "0" & i.ToString("X") & "h: "
            Else
                lblVGNArray(i).Text = i.ToString("X") & "h: "
            End If

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                ' Once the running top passes 420, a new column starts back at top 8 and moves
                ' right by the control's width plus a gap.
                MaxTop = 8
                MaxLeft = MaxLeft + lblVGNArray(i).Width + 30
            End If

            lblVGNArray(i).Top = MaxTop
            lblVGNArray(i).Left = MaxLeft

            ' Each control is stacked directly under the previous one, so its top grows by one
            ' control height per row.
            MaxTop = MaxTop + lblVGNArray(i).Height

            Me.PanelVGN.Controls.Add(lblVGNArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        ' The text box column starts at 65, which is just right of the 60-pixel-wide labels, so
        ' each value sits beside its address.
        MaxLeft = 65
        MaxTop = 8
        ReDim txtBoxVGNArray(MaxRegCount)
        For i = 0 To MaxRegCount - 1

            txtBoxVGNArray(i) = New System.Windows.Forms.TextBox()
            txtBoxVGNArray(i).Width = 55
            txtBoxVGNArray(i).Height = 24

            txtBoxVGNArray(i).Text = "00"

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + txtBoxVGNArray(i).Width + 65
            End If

            txtBoxVGNArray(i).Top = MaxTop
            txtBoxVGNArray(i).Left = MaxLeft

            MaxTop = MaxTop + txtBoxVGNArray(i).Height

            Me.PanelVGN.Controls.Add(txtBoxVGNArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

    End Sub

    ''' <summary>
    ''' Creates the register address labels and the matching aqua text boxes in PanelRegisters. It
    ''' also sets RegistersCount, which ClearRegisterNames and other loops use as their upper bound.
    ''' </summary>
    Private Sub SetupRegistersControls()

        Dim i As Integer
        Dim MaxTop As Integer
        Dim MaxLeft As Integer

        ' RegistersCount is an inclusive upper bound, so indices 0 to 93 give 94 registers.
        RegistersCount = 93

        MaxLeft = 0
        MaxTop = 8
        ReDim lblArray(RegistersCount)
        For i = 0 To RegistersCount

            lblArray(i) = New System.Windows.Forms.Label()
            lblArray(i).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            lblArray(i).Width = 90
            lblArray(i).Height = 20
            ' With AutoSize on, the width comes from the text. The 90 set above only matters until
            ' the label is measured.
            lblArray(i).AutoSize = True
            If i < 16 Then
                lblArray(i).Text = "0" & i.ToString("X") & "h: "
            Else
                lblArray(i).Text = i.ToString("X") & "h: "
            End If
            ' Mono sizes an AutoSize label only once it has a parent: the columns below need its
            ' width now.
            lblArray(i).Width = lblArray(i).PreferredWidth

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + lblArray(i).Width + 30
            End If

            lblArray(i).Top = MaxTop
            lblArray(i).Left = MaxLeft

            MaxTop = MaxTop + lblArray(i).Height

            Me.PanelRegisters.Controls.Add(lblArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        ' Text boxes start at left 90 so they sit to the right of the first label column.
        MaxLeft = 90
        MaxTop = 8
        ReDim txtBoxArray(RegistersCount)
        For i = 0 To RegistersCount

            txtBoxArray(i) = New System.Windows.Forms.TextBox()
            txtBoxArray(i).Width = 25
            txtBoxArray(i).Height = 24
            txtBoxArray(i).BackColor = System.Drawing.Color.Aqua
            txtBoxArray(i).Text = "00"

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                ' Text box columns move by the width of the label at the same index plus 82, which
                ' ties their spacing to the label columns and not to the 25-pixel box.
                MaxLeft = MaxLeft + lblArray(i).Width + 82
            End If

            txtBoxArray(i).Top = MaxTop
            txtBoxArray(i).Left = MaxLeft

            MaxTop = MaxTop + txtBoxArray(i).Height

            Me.PanelRegisters.Controls.Add(txtBoxArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

    End Sub

    ''' <summary>
    ''' Creates six FPGA register labels and text boxes, indices 0 to 5, in PanelFPGA, laid out the
    ''' same way as the main register panel.
    ''' </summary>
    Private Sub SetupFPGARegistersControls()

        Dim i As Integer
        Dim MaxTop As Integer
        Dim MaxLeft As Integer
        Dim MaxRegCount As Integer

        MaxLeft = 0
        MaxTop = 8
        ' Unlike the VGN setup, these loops run up to MaxRegCount inclusive, so every slot the
        ' ReDim makes is filled.
        MaxRegCount = 5

        ReDim lblFPGAArray(MaxRegCount)
        For i = 0 To MaxRegCount

            lblFPGAArray(i) = New System.Windows.Forms.Label()
            lblFPGAArray(i).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            lblFPGAArray(i).Width = 90
            lblFPGAArray(i).Height = 20
            lblFPGAArray(i).AutoSize = True
            If i < 16 Then
                lblFPGAArray(i).Text = "0" & i.ToString("X") & "h: "
            Else
                lblFPGAArray(i).Text = i.ToString("X") & "h: "
            End If

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + lblFPGAArray(i).Width + 30
            End If

            lblFPGAArray(i).Top = MaxTop
            lblFPGAArray(i).Left = MaxLeft

            MaxTop = MaxTop + lblFPGAArray(i).Height

            Me.PanelFPGA.Controls.Add(lblFPGAArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        MaxLeft = 90
        MaxTop = 8
        ReDim txtBoxFPGAArray(MaxRegCount)
        For i = 0 To MaxRegCount

            txtBoxFPGAArray(i) = New System.Windows.Forms.TextBox()
            txtBoxFPGAArray(i).Width = 25
            txtBoxFPGAArray(i).Height = 24

            txtBoxFPGAArray(i).Text = "00"

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + txtBoxFPGAArray(i).Width + 95
            End If

            txtBoxFPGAArray(i).Top = MaxTop
            txtBoxFPGAArray(i).Left = MaxLeft

            MaxTop = MaxTop + txtBoxFPGAArray(i).Height

            Me.PanelFPGA.Controls.Add(txtBoxFPGAArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

    End Sub

    ''' <summary>
    ''' Creates nine gamma entries, indices 0 to 8, for each of red, green and blue in PanelGamma.
    ''' Each colour gets a label column and a text box column at a fixed left offset: red at 0 and
    ''' 50, green at 110 and 180, blue at 220 and 270.
    ''' </summary>
    Private Sub SetupGammaRegistersControls()
        Dim i As Integer
        Dim MaxTop As Integer
        Dim MaxLeft As Integer
        Dim MaxRegCount As Integer	'8 for now

        MaxLeft = 0
        MaxTop = 8
        MaxRegCount = 8

        ' The gamma arrays are sized to match SetLUT's loop over 0 to 8.
        ReDim RlblGammaArray(MaxRegCount)
        For i = 0 To MaxRegCount

            RlblGammaArray(i) = New System.Windows.Forms.Label()
            RlblGammaArray(i).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            RlblGammaArray(i).Width = 90
            RlblGammaArray(i).Height = 20
            RlblGammaArray(i).AutoSize = True
            RlblGammaArray(i).Text = "Red " & i.ToString("X")

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + RlblGammaArray(i).Width + 30
            End If

            RlblGammaArray(i).Top = MaxTop
            RlblGammaArray(i).Left = MaxLeft

            MaxTop = MaxTop + RlblGammaArray(i).Height

            Me.PanelGamma.Controls.Add(RlblGammaArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        MaxLeft = 50
        MaxTop = 8
        ReDim RedGammaArray(MaxRegCount)
        For i = 0 To MaxRegCount

            RedGammaArray(i) = New TextBox()
            RedGammaArray(i).Width = 35
            RedGammaArray(i).Height = 24

            RedGammaArray(i).Text = "00"

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + RedGammaArray(i).Width + 95
            End If

            RedGammaArray(i).Top = MaxTop
            RedGammaArray(i).Left = MaxLeft

            MaxTop = MaxTop + RedGammaArray(i).Height

            Me.PanelGamma.Controls.Add(RedGammaArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        ' GREEN
        MaxLeft = 110
        MaxTop = 8
        ReDim GlblGammaArray(MaxRegCount)
        For i = 0 To MaxRegCount

            GlblGammaArray(i) = New System.Windows.Forms.Label()
            GlblGammaArray(i).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            GlblGammaArray(i).Width = 90
            GlblGammaArray(i).Height = 20
            GlblGammaArray(i).AutoSize = True
            GlblGammaArray(i).Text = "Green " & i.ToString("X")

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + GlblGammaArray(i).Width + 30
            End If

            GlblGammaArray(i).Top = MaxTop
            GlblGammaArray(i).Left = MaxLeft

            MaxTop = MaxTop + GlblGammaArray(i).Height

            Me.PanelGamma.Controls.Add(GlblGammaArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        MaxLeft = 180
        MaxTop = 8
        ReDim GreenGammaArray(MaxRegCount)
        For i = 0 To MaxRegCount

            GreenGammaArray(i) = New TextBox()
            GreenGammaArray(i).Width = 35
            GreenGammaArray(i).Height = 24

            GreenGammaArray(i).Text = "00"

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + GreenGammaArray(i).Width + 95
            End If

            GreenGammaArray(i).Top = MaxTop
            GreenGammaArray(i).Left = MaxLeft

            MaxTop = MaxTop + GreenGammaArray(i).Height

            Me.PanelGamma.Controls.Add(GreenGammaArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        MaxLeft = 220
        MaxTop = 8
        ReDim BlblGammaArray(MaxRegCount)
        For i = 0 To MaxRegCount

            BlblGammaArray(i) = New System.Windows.Forms.Label()
            BlblGammaArray(i).BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
            BlblGammaArray(i).Width = 90
            BlblGammaArray(i).Height = 20
            BlblGammaArray(i).AutoSize = True
            BlblGammaArray(i).Text = "Blue " & i.ToString("X")

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + BlblGammaArray(i).Width + 30
            End If

            BlblGammaArray(i).Top = MaxTop
            BlblGammaArray(i).Left = MaxLeft

            MaxTop = MaxTop + BlblGammaArray(i).Height

            Me.PanelGamma.Controls.Add(BlblGammaArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

        MaxLeft = 270
        MaxTop = 8
        ReDim BlueGammaArray(MaxRegCount)
        For i = 0 To MaxRegCount

            BlueGammaArray(i) = New TextBox()
            BlueGammaArray(i).Width = 35
            BlueGammaArray(i).Height = 24

            BlueGammaArray(i).Text = "00"

            'create new columns if labels don't fit in panel
            If MaxTop > 420 Then
                MaxTop = 8
                MaxLeft = MaxLeft + BlueGammaArray(i).Width + 95
            End If

            BlueGammaArray(i).Top = MaxTop
            BlueGammaArray(i).Left = MaxLeft

            MaxTop = MaxTop + BlueGammaArray(i).Height

            Me.PanelGamma.Controls.Add(BlueGammaArray(i))
            System.Windows.Forms.Application.DoEvents()

        Next

    End Sub

    ''' <summary>
    ''' The serial port raises this event on a worker thread, not the UI thread. The UI is therefore
    ''' updated only through ReceivedText, and RxString is the handoff to the waiting reader.
    ''' </summary>
    Private Sub SerialPort1_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort1.DataReceived

        Dim totalBytes As Integer
        Dim sb As StringBuilder

        totalBytes = SerialPort1.BytesToRead

        ' Bytes stay in the driver buffer when too few have arrived. A later event then sees the
        ' full reply and reads it all in one pass.
        If totalBytes < ExpectedByteCount Then Exit Sub

        ' The array is sized to the bytes counted just above, so only those are read. Anything
        ' arriving later waits for the next event.
        Dim serialData_buf(totalBytes - 1) As Byte
        SerialPort1.Read(serialData_buf, 0, totalBytes)

        Dim theByte As Byte
        sb = New StringBuilder(serialData_buf.Length * 4)  'each BYTE stored will have "XXX " max


        For Each theByte In serialData_buf
            ' Each byte becomes two hex digits plus a space: 10 becomes "0A " and 255 becomes "FF
            ' ". A 7-byte reply therefore gives 21 characters, and byte k starts at character 3k.
            sb.Append(Convert.ToString(theByte, 16).PadLeft(2, "0"c).PadRight(3, " "c))
            System.Windows.Forms.Application.DoEvents()
        Next

        ' Invoke waits until the UI thread has shown the text. The UI thread keeps pumping
        ' messages through DoEvents while ReadVGNRegister waits, so RxString is set only after the
        ' display, and setting it ends that wait.
        ReceivedText(sb.ToString.ToUpper)
        RxString = sb.ToString.ToUpper

    End Sub

    ''' <summary>
    ''' Writes to rtbReceived directly, without the thread check that ReceivedText does, so it may
    ''' only be called on the UI thread.
    ''' </summary>
    Private Sub ReceivedByte(ByVal [text] As String)

        rtbReceived.Text = [text]

    End Sub

    ''' <summary>
    ''' When called from the serial worker thread, it re-invokes itself on the UI thread through the
    ''' SetTextCallback delegate. The second pass takes the Else branch.
    ''' </summary>
    Private Sub ReceivedText(ByVal [text] As String)

        If (Me.rtbReceived.InvokeRequired) Then
            Dim x As New SetTextCallback(AddressOf ReceivedText)
            Me.Invoke(x, New Object() {([text])})
        Else
            rtbReceived.Text = [text]
        End If

    End Sub

    ''' <summary>
    ''' The port name can only change while the port is closed, because SerialPort throws if
    ''' PortName is set on an open port.
    ''' </summary>
    Private Sub cmbPort_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If SerialPort1.IsOpen = False Then
            SerialPort1.PortName = cmbPort.Text
        Else
            MsgBox("Valid only if port is Closed", MsgBoxStyle.Critical)
        End If

    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Fills the eight VGN boxes. For each index it writes the index to register 14, pauses, then
    ''' reads the VGN register at that index.
    ''' </summary>
    Private Sub btnVGNRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVGNRead.Click

        Dim i As Integer
        Dim Reply As String

        If IsProductSelected() = False Then Exit Sub
        ' The port is opened with whatever name and settings it already holds.
        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        DisableBtns()

        ' Box 0 shows 0 until its read completes.
        Me.txtBoxVGNArray(0).Text = "0"

        ' The Reply values from WriteRegister are overwritten without being checked. Only the
        ' ReadVGNRegister results reach the boxes.
        Reply = WriteRegister(14, 0)
        For i = 0 To 7
            Reply = WriteRegister(14, i)
            Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()

            ' Index 0 is read twice with a pause between, and only the second reply is displayed.
            If i = 0 Then
                Reply = ReadVGNRegister(i)
                Threading.Thread.Sleep(100)
            End If

            Reply = ReadVGNRegister(i)
            ' ReadVGNRegister returns a decimal string, or an empty string when busy or out of
            ' range. Val turns the empty string into 0, so a skipped read shows 0.
            Me.txtBoxVGNArray(i).Text = Val(Reply)
            Threading.Thread.Sleep(1)
            System.Windows.Forms.Application.DoEvents()
        Next

        ' The Sleep calls block the UI thread, so the whole loop takes at least about 1.7 seconds
        ' before the buttons come back.
        EnableBtns()

    End Sub


#Region " FUNCTIONS HERE "

    ''' <summary>
    ''' Sends one read request for a register and waits for the 7-byte reply, then returns the
    ''' 16-bit value as a decimal string. It returns an empty string when another transfer is
    ''' running or the address is out of range.
    ''' </summary>
    Private Function ReadVGNRegister(ByVal RegAddr As Integer) As String
        Dim HighChars(0 To 1) As Char
        Dim HighByte As String
        Dim Value As String

        Dim LowChars(0 To 1) As Char
        Dim LowByte As String

        ' The busy check stops re-entry, for example from a second click handled during the
        ' DoEvents loop below, from sending a second frame while the first is waiting.
        If SerialTransmissionFlag = True Then
            ReadVGNRegister = ""
            Exit Function
        End If

        ' Only 0 to 255 are accepted, because the address is sent as a single byte through CByte.
        If (RegAddr > 255 Or RegAddr < 0) Then
            ReadVGNRegister = ""
            Exit Function
        End If

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        ' The flag is set before sending so any nested call during the wait returns empty at once.
        SerialTransmissionFlag = True
        ' SerialPort1_DataReceived ignores events until this many bytes are buffered, so the reply
        ' is parsed in one piece.
        ExpectedByteCount = 7
        Dim TxArray(9) As Byte

        ' The frame is the three characters C, A and O, then the address, three zero bytes, and 10
        ' and 13. TxArray has ten slots, but only the first nine are sent.
        TxArray(0) = Asc("C")
        TxArray(1) = Asc("A")
        TxArray(2) = Asc("O")
        TxArray(3) = CByte(RegAddr)
        TxArray(4) = 0
        TxArray(5) = 0
        TxArray(6) = 0
        TxArray(7) = 10
        TxArray(8) = 13

        ' RxString is cleared before sending so an older reply that already holds 0A 0D cannot end
        ' the wait early.
        RxString = ""
        SerialPort1.Write(TxArray, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        ' The timeout count starts from the moment of the send.
        _100msCounter = 0

        ' This returns once a reply containing bytes 0A 0D has been stored, or with the timeout
        ' result once _100msCounter passes 2.
        While RxString.Contains("0A 0D") = False
            System.Windows.Forms.Application.DoEvents()
            If _100msCounter > 2 Then Return CheckSerialResponseTime()
        End While

        ' Characters 6-7 hold byte 2, the high byte, and characters 9-10 hold byte 3, the low
        ' byte, in the "XX " layout.
        HighChars = RxString.ToCharArray(6, 2)
        LowChars = RxString.ToCharArray(9, 2)

        HighByte = New String(HighChars)
        LowByte = New String(LowChars)

        ' For example, high "01" and low "2C" give 44 + 1*256 = 300, returned as "300".
        Value = CStr(Hex2Dec(LowByte) + Hex2Dec(HighByte) * 256)

        ' Here, or in CheckSerialResponseTime on a timeout, the flag is reset.
        SerialTransmissionFlag = False
        Return Value

    End Function


#End Region
End Class
