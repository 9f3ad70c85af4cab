' Drives a device over SerialPort1 with fixed nine-byte frames, and manages the form's product
' setup, button states, brightness sliders, defaults files and a flash-read request loop. Each
' frame writer opens the port if needed and sets SerialTransmissionFlag as a busy guard. It then
' clears RxString, writes the frame, zeroes _100msCounter and pumps Application.DoEvents until
' RxString contains "0A 0D" or tmr100ms_Tick has raised the counter past a limit. Button handlers
' wrap such transfers in DisableBtns and EnableBtns, and the brightness handlers use
' AccessingSerialPort as a second guard against re-entry while events are pumped. SetupProduct,
' the defaults-file handlers and the port selection all read DUT, so the product should be chosen
' first; Sleep resolves to Thread.Sleep through the import.
Imports System.IO
Imports System.Threading.Thread
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'For dumping of orion flash contents

    Private Function ReadOLEDSerial(ByVal RegAddr As Integer) As Byte
        ' Reads one register by sending RegAddr in byte 3 with zeros in bytes 4 and 5. While
        ' another transfer holds SerialTransmissionFlag it returns 0 at once, so a caller cannot
        ' tell a busy port from a register value of 0.
        If SerialTransmissionFlag Then Return 0
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        ' MyCommand(9) declares ten elements, but only indices 0 to 8 are written to the port;
        ' bytes 7 and 8 are the same 0A 0D pair the reply is searched for.
        Dim MyCommand(9) As Byte
        MyCommand(0) = &H43
        MyCommand(1) = &H52
        MyCommand(2) = &H31
        ' CByte raises OverflowException for RegAddr outside 0 to 255; unlike the write functions,
        ' this one has no range check before the conversion.
        MyCommand(3) = CByte(RegAddr)
        MyCommand(4) = &H0
        MyCommand(5) = &H0
        MyCommand(6) = &H49
        MyCommand(7) = &HA
        MyCommand(8) = &HD
        ' RxString is cleared before the write so the terminator search below can only match text
        ' that arrives for this request.
        RxString = ""
        SerialPort1.Write(MyCommand, 0, 9)
        Application.DoEvents()
        ' The counter is zeroed after the write, and tmr100ms_Tick increments it, so the timeout
        ' counts timer ticks from the send.
        _100msCounter = 0
        ' The loop ends only when RxString changes while DoEvents lets other events run; once the
        ' counter reaches 3 (greater than 2), the response-time check's result is converted with
        ' Hex2Dec and returned instead.
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then
                Return Hex2Dec(CheckSerialResponseTime())
            End If
        End While
        Dim RxValueStr(1) As Char
        Dim RetValue As Integer
        ' Takes the characters at zero-based positions 6 and 7. If RxString holds hex pairs
        ' separated by single spaces, as the "0A 0D" search implies, that is the third byte: "43
        ' 52 1F 00 00 0A 0D" gives "1F".
        RxValueStr = RxString.ToCharArray(6, 2)
        Dim TempStr As String
        TempStr = New String(RxValueStr)
        ' Hex2Dec turns "1F" into 31; CByte keeps the result within 0 to 255 and throws for
        ' anything larger.
        RetValue = CByte(Hex2Dec(TempStr))
        SerialTransmissionFlag = False
        Return RetValue
    End Function

    ''' <summary>
    ''' Writes one data byte to a register and returns two reply characters, or "" when the port is
    ''' busy or either argument is outside 0 to 255. The range checks come before the CByte
    ''' conversions so those cannot overflow.
    ''' </summary>
    Private Function WriteRegister(ByVal RegAddr As Integer, ByVal data As Integer) As String
        If SerialTransmissionFlag Then Return ""
        'second param decides the length of the response expected
        If data > 255 Or data < 0 Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        Dim MyCommand(9) As Byte
        MyCommand(0) = &H43
        MyCommand(1) = &H57
        MyCommand(2) = &H4F
        MyCommand(3) = CByte(RegAddr)
        MyCommand(4) = CByte(data) 'TxData
        MyCommand(5) = &H0
        MyCommand(6) = &H0
        MyCommand(7) = &HA
        MyCommand(8) = &HD
        RxString = ""
        SerialPort1.Write(MyCommand, 0, 9)
        Application.DoEvents()
        _100msCounter = 0
        ' This loop polls every 10 ms until the terminator appears or _100msCounter passes 2.
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
            ' On timeout the string from CheckSerialResponseTime is returned directly in place of
            ' reply characters.
            If _100msCounter > 2 Then Return CheckSerialResponseTime()
        End While
        Dim RxValueStr(1) As Char
        Dim RxValue As String
        ' This reader takes positions 9 and 10, which under the three-characters-per-byte layout
        ' is the fourth byte: "43 57 05 3C ..." yields "3C". The other functions here take
        ' positions 6 and 7.
        RxValueStr = RxString.ToCharArray(9, 2)
        RxValue = New String(RxValueStr)
        ' Assigning to the function name sets the return value without leaving, so the busy flag
        ' is still cleared on the next line.
        WriteRegister = RxValue
        SerialTransmissionFlag = False
    End Function

    ''' <summary>
    ''' Uses the same frame layout and range checks as WriteRegister with a different second byte.
    ''' It has no 10 ms sleep in the wait loop and takes the reply from positions 6 and 7.
    ''' </summary>
    Private Function WriteFPGARegister(ByVal RegAddr As Integer, ByVal data As Integer) As String
        If SerialTransmissionFlag Then Return ""
        'second param decides the length of the response expected
        If data > 255 Or data < 0 Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        Dim MyCommand(9) As Byte
        MyCommand(0) = &H43
        MyCommand(1) = &H48
        MyCommand(2) = &H4F
        MyCommand(3) = CByte(RegAddr)
        MyCommand(4) = CByte(data) 'TxData
        MyCommand(5) = &H0
        MyCommand(6) = &H0
        MyCommand(7) = &HA
        MyCommand(8) = &HD
        RxString = ""
        SerialPort1.Write(MyCommand, 0, 9)
        Application.DoEvents()
        _100msCounter = 0
        ' Without a sleep this loop spins on DoEvents until the terminator appears or the third
        ' tick passes.
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Return CheckSerialResponseTime()
        End While
        Dim RxValueStr(1) As Char
        Dim RxValue As String
        RxValueStr = RxString.ToCharArray(6, 2)
        RxValue = New String(RxValueStr)
        WriteFPGARegister = RxValue
        SerialTransmissionFlag = False
    End Function

    ''' <summary>
    ''' Sends a register address with two data bytes in positions 4 and 5; btnGammaWrite_Click
    ''' passes the high and low halves of a 16-bit value. data1 and data2 are only checked against
    ''' 255, so a negative value reaches CByte and raises OverflowException.
    ''' </summary>
    Private Function WriteGammaRegister(ByVal RegAddr As Integer, ByVal data1 As Integer, ByVal data2 As Integer) As String
        If SerialTransmissionFlag Then Return ""
        'second 2 params decide the length of the response expected
        If data1 > 255 Then Return ""
        If data2 > 255 Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        Dim MyCommand(9) As Byte
        MyCommand(0) = &H43
        MyCommand(1) = &H4B
        MyCommand(2) = &H4F
        MyCommand(3) = CByte(RegAddr)
        MyCommand(4) = CByte(data1) 'TxData
        MyCommand(5) = CByte(data2)
        MyCommand(6) = &H0
        MyCommand(7) = &HA
        MyCommand(8) = &HD
        RxString = ""
        SerialPort1.Write(MyCommand, 0, 9)
        Application.DoEvents()
        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Return CheckSerialResponseTime()
        End While
        Dim RxValueStr(1) As Char
        Dim RxValue As String
        RxValueStr = RxString.ToCharArray(6, 2)
        RxValue = New String(RxValueStr)
        WriteGammaRegister = RxValue
        SerialTransmissionFlag = False
    End Function

    ''' <summary>
    ''' Like WriteGammaRegister but with a different second command byte and a third value, tbl,
    ''' placed in byte 6, which the other frames leave 0. tbl has no range check, so CByte throws
    ''' for a value outside 0 to 255.
    ''' </summary>
    Private Function WriteColorGammaRegister(ByVal RegAddr As Integer, ByVal data1 As Integer, ByVal data2 As Integer, ByVal tbl As Integer) As String
        If SerialTransmissionFlag Then Return ""
        'second 2 params decide the length of the response expected
        If data1 > 255 Then Return ""
        If data2 > 255 Then Return ""
        If RegAddr > 255 Or RegAddr < 0 Then Return ""
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7
        Dim MyCommand(9) As Byte
        MyCommand(0) = &H43
        MyCommand(1) = &H63
        MyCommand(2) = &H4F
        MyCommand(3) = CByte(RegAddr)
        MyCommand(4) = CByte(data1) 'TxData
        MyCommand(5) = CByte(data2)
        MyCommand(6) = CByte(tbl)
        MyCommand(7) = &HA
        MyCommand(8) = &HD
        RxString = ""
        SerialPort1.Write(MyCommand, 0, 9)
        Application.DoEvents()
        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Return CheckSerialResponseTime()
        End While
        Dim RxValueStr(1) As Char
        Dim RxValue As String
        RxValueStr = RxString.ToCharArray(6, 2)
        RxValue = New String(RxValueStr)
        WriteColorGammaRegister = RxValue
        SerialTransmissionFlag = False
    End Function

    ''' <summary>
    ''' Sends a frame whose address and data bytes are all zero, then waits for the terminator with
    ''' a limit of 60 ticks instead of 2. Controls stay disabled for the whole wait, and the reply's
    ''' contents are not inspected.
    ''' </summary>
    Private Sub btnUpdateLUT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateLUT.Click
        If SerialTransmissionFlag Then Exit Sub
        If Not IsProductSelected() Then Exit Sub
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        SerialTransmissionFlag = True
        DisableBtns()
        ExpectedByteCount = 7
        Dim MyCommand(9) As Byte
        MyCommand(0) = &H43
        MyCommand(1) = &H55
        MyCommand(2) = &H30
        MyCommand(3) = &H0
        MyCommand(4) = &H0
        MyCommand(5) = &H0
        MyCommand(6) = &H0
        MyCommand(7) = &HA
        MyCommand(8) = &HD
        RxString = ""
        SerialPort1.Write(MyCommand, 0, 9)
        Application.DoEvents()
        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            ' Both the timeout path and the normal path re-enable the controls and release
            ' SerialTransmissionFlag, so a silent device does not leave the form locked.
            If _100msCounter > 60 Then
                EnableBtns()
                SerialTransmissionFlag = False
                Exit Sub
            End If
        End While
        EnableBtns()
        SerialTransmissionFlag = False
    End Sub

    ''' <summary>
    ''' Builds the frame as nine characters and sends them with the string overload of Write, which
    ''' encodes them using the port's Encoding. It does not open the port, clear RxString or wait
    ''' for a reply.
    ''' </summary>
    Private Sub btnSendCommand_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If SerialTransmissionFlag Then Exit Sub
        SerialTransmissionFlag = True
        Dim MyCommand(8) As Char
        'command
        MyCommand(0) = "C"
        MyCommand(1) = "R"
        MyCommand(2) = "O"
        'read/write = data1
        MyCommand(3) = Chr(&H5)
        MyCommand(4) = Chr(0)
        'address = data2
        MyCommand(5) = Chr(0)
        MyCommand(6) = Chr(0)
        'TxData
        MyCommand(7) = Chr(0)
        'checksum
        MyCommand(8) = Chr(0)
        Dim MyString As String
        MyString = New String(MyCommand)
        SerialPort1.Write(MyString)
        SerialTransmissionFlag = False
    End Sub

    ''' <summary>
    ''' Selects WUXGA, rebuilds the form for it and refreshes the port list. The port prompt comes
    ''' last, so the setup has already run when no port is selected.
    ''' </summary>
    Private Sub btnProdWUXGA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnProdWUXGA.Click
        DUT = "WUXGA"
        SetupProduct()
        PollAvailableSerialPorts()
        If cmbPort.Text = "" Then
            MessageBox.Show("Please select a Comm Port.")
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Does the same as the WUXGA button handler without refreshing the list of available ports.
    ''' </summary>
    Private Sub setProdWUXGA()
        DUT = "WUXGA"
        SetupProduct()

        If cmbPort.Text = "" Then
            MessageBox.Show("Please select a Comm Port.")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Resets every product button's background to the default control colour and enables the
    ''' EEPROM read button. SetupProduct then colours the chosen product, so this reset must run
    ''' first.
    ''' </summary>
    Private Sub SetupControlsForTesting()
        btnReadEEPROM.Enabled = True
        btnProdRev2.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
        btnProd3D.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
        btnProdVGA.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
        btnProdSXGA.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
        btnProdWUXGA.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
        btnProdXGA.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
        btnProdSXGA096.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
        btnProdDSVGA.BackColor = System.Drawing.Color.FromKnownColor(KnownColor.Control)
    End Sub

    ''' <summary>
    ''' Prepares the form for DUT: sets slider ranges of 0 to 255 and 0 to 127, then fills the
    ''' register boxes in stages. The boxes first take DefaultRegs after ClearDefaultRegValues and
    ''' are marked green. Names are assigned next, and finally btnOpenDefaultsFile_Click overwrites
    ''' the values from the product's file, or from SetDefaultRegisterValues when the file is
    ''' absent.
    ''' </summary>
    Private Sub SetupProduct()

        SetupControlsForTesting()
        ' The green highlight always goes to the WUXGA button, whatever DUT holds.
        btnProdWUXGA.BackColor = Color.LawnGreen
        ExpectedByteCount = 7
        btnReadEEPROM.Text = "Read"
        cmbNumWafer.Visible = False
        txtNumWafer.Visible = True
        scrlBRT1.Minimum = 0
        scrlBRT1.Maximum = 255
        scrlBRT2.Minimum = 0
        scrlBRT2.Maximum = 127
        lblScrll1.Text = "IDRF"
        lblScrl2.Text = "DIMCTL"
        ClearRegisterNames()
        ClearDefaultRegValues()
        Dim i As Integer
        ' The bound is inclusive, so RegistersCount + 1 boxes are filled; txtBoxArray and
        ' DefaultRegs must each hold that many entries.
        For i = 0 To RegistersCount
            txtBoxArray(i).Text = DefaultRegs(i)
            txtBoxArray(i).BackColor = Color.GreenYellow
            Application.DoEvents()
        Next i
        SetDefaultRegistersNames(DUT)
        ' SetupRegNames appends to each label with +=, so the names are added after any text a
        ' label already holds.
        SetupRegNames()
        ' The handler does not read sender or e, so Nothing is passed for both.
        btnOpenDefaultsFile_Click(Nothing, Nothing)
        ' With ScanDirection at 0, the next btnFlip_Click writes 3 to register 2.
        ScanDirection = 0
    End Sub

    ''' <summary>
    ''' Some controls are enabled more than once here; the repeats have no further effect.
    ''' </summary>
    Private Sub EnableBtns()
        btnReadRegisters.Enabled = True
        btnWriteRegisters.Enabled = True

        btnProdXGA.Enabled = True
        btnProdWUXGA.Enabled = True
        btnProdSXGA.Enabled = True
        btnProd3D.Enabled = True
        btnProdVGA.Enabled = True
        btnProdRev2.Enabled = True
        btnProdSXGA096.Enabled = True
        btnProdDSVGA.Enabled = True

        btnReadEEPROM.Enabled = True

        LoadDefaultGamma.Enabled = True
        A2DReadbtn.Enabled = True
        gbx2.Enabled = True
        CalibrateBtn.Enabled = True
        cmdReadBtn.Enabled = True

        btnReadBRT.Enabled = True

        btnOpenFile.Enabled = True
        btnWriteFile.Enabled = True
        ReadBlueGamma.Enabled = True
        ReadRedGamma.Enabled = True
        ReadGreenGamma.Enabled = True
        WriteBlueGamma.Enabled = True
        WriteRedGamma.Enabled = True
        WriteGreenGamma.Enabled = True
        btnUpdateLUT.Enabled = True
        btnGammaRead.Enabled = True
        btnFPGARead.Enabled = True
        btnGammaWrite.Enabled = True
        btnFPGAWrite.Enabled = True
        btnSetSystemGamma.Enabled = True
        btnFPGARead.Enabled = True
        btnFPGAWrite.Enabled = True
        btnGammaRead.Enabled = True
        btnFPGAWrite.Enabled = True
        btnGammaRead.Enabled = True
        btnUpdateLUT.Enabled = True
        scrlBRT1.Enabled = True
        scrlBRT2.Enabled = True
    End Sub

    ''' <summary>
    ''' Disables the controls that start serial transfers while an operation runs. Of the product
    ''' buttons only btnProdDSVGA and btnProdXGA are disabled here, while EnableBtns enables all
    ''' eight.
    ''' </summary>
    Private Sub DisableBtns()
        btnReadRegisters.Enabled = False
        btnWriteRegisters.Enabled = False

        btnProdDSVGA.Enabled = False

        btnReadEEPROM.Enabled = False

        CalibrateBtn.Enabled = False
        cmdReadBtn.Enabled = False

        gbx2.Enabled = False

        btnWriteRegisters.Enabled = False
        btnProdXGA.Enabled = False

        btnReadEEPROM.Enabled = False

        A2DReadbtn.Enabled = False
        btnSetSystemGamma.Enabled = False
        btnUpdateLUT.Enabled = False

        LoadDefaultGamma.Enabled = False

        btnReadBRT.Enabled = False

        btnOpenFile.Enabled = False
        btnWriteFile.Enabled = False
        ReadBlueGamma.Enabled = False
        ReadRedGamma.Enabled = False
        ReadGreenGamma.Enabled = False
        WriteBlueGamma.Enabled = False
        WriteRedGamma.Enabled = False
        WriteGreenGamma.Enabled = False
        btnUpdateLUT.Enabled = False
        btnGammaRead.Enabled = False
        btnGammaWrite.Enabled = False
        btnSetSystemGamma.Enabled = False
        btnFPGARead.Enabled = False
        btnFPGAWrite.Enabled = False
        btnGammaRead.Enabled = False
        btnUpdateLUT.Enabled = False

        scrlBRT1.Enabled = False
        scrlBRT2.Enabled = False

    End Sub

    ''' <summary>
    ''' Re-enables controls without touching SerialTransmissionFlag or AccessingSerialPort, so a
    ''' flag still held by a transfer keeps blocking the guarded methods.
    ''' </summary>
    Private Sub btnForceEnableBtns_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Shows a prompt and returns False while DUT is empty; each caller here exits early on False.
    ''' </summary>
    Private Function IsProductSelected() As Boolean
        If DUT = "" Then
            MessageBox.Show("Select Product to be Tested.")
            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Loads the built-in defaults for DUT into boxes 0 through RegistersCount.
    ''' btnOpenDefaultsFile_Click falls back on this handler when the product's file is missing.
    ''' </summary>
    Private Sub btnDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsProductSelected() Then Exit Sub
        SetDefaultRegisterValues(DUT)
        Dim i As Integer
        For i = 0 To RegistersCount
            txtBoxArray(i).Text = DefaultRegs(i)
            Application.DoEvents()
        Next i


    End Sub

    ''' <summary>
    ''' Clears the serial-number box between DisableBtns and EnableBtns, so the controls end up
    ''' enabled.
    ''' </summary>
    Private Sub btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If Not IsProductSelected() Then Exit Sub
        DisableBtns()
        txtNumSerial.Text = ""
        EnableBtns()

    End Sub

    ''' <summary>
    ''' SetupProduct calls this right after SetDefaultRegistersNames(DUT), so the names shown follow
    ''' the selected product.
    ''' </summary>
    Private Sub SetupRegNames()
        If Not IsProductSelected() Then Exit Sub
        Dim i As Integer
        For i = 0 To RegistersCount
            lblArray(i).Text += DefaultRegNames(i)
            Application.DoEvents()
        Next i
    End Sub

    ''' <summary>
    ''' Supplies the clock for every wait loop: each tick adds one, and the counter stops at 1000 so
    ''' it cannot overflow. The limits used here, 2 and 60, are well below that cap, and each sender
    ''' resets the counter to 0 before waiting.
    ''' </summary>
    Private Sub tmr100ms_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmr100ms.Tick
        If _100msCounter < 1000 Then
            _100msCounter += 1
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Fills the six FPGA boxes from registers 0 to 5. On the first pass ReadRegister(0) is called,
    ''' and its result discarded, before ReadFPGARegister(0).
    ''' </summary>
    Private Sub btnFPGARead_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles btnFPGARead.Click
        If Not IsProductSelected() Then Exit Sub
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        DisableBtns()

        Dim i As Integer
        For i = 0 To 5
            If i = 0 Then
                ReadRegister(i)
            End If
            txtBoxFPGAArray(i).Text = ReadFPGARegister(i)
            ' Sleep(1) pauses one millisecond, and DoEvents repaints the box before the next
            ' register is read.
            Sleep(1)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Each box's text is converted with Hex2Dec. A value outside 0 to 255 makes WriteFPGARegister
    ''' return "" without sending, and since the results are discarded, that box is skipped without
    ''' notice.
    ''' </summary>
    Private Sub btnFPGAWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFPGAWrite.Click
        If Not IsProductSelected() Then Exit Sub
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        DisableBtns()

        Dim i As Integer
        For i = 0 To 5
            WriteFPGARegister(i, Hex2Dec(txtBoxFPGAArray(i).Text))
            Sleep(1)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Reads nine gamma registers into GreenGammaArray. ReadRegister(0) is called first on the
    ''' first pass, and ReadSystemGamma runs after every register, nine times in all.
    ''' </summary>
    Private Sub btnGammaRead_Click(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles btnGammaRead.Click
        If Not IsProductSelected() Then Exit Sub
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        DisableBtns()
        Dim i As Integer
        For i = 0 To 8
            If i = 0 Then
                ReadRegister(i)
            End If
            GreenGammaArray(i).Text = ReadGammaRegister(i)
            ReadSystemGamma()
            Sleep(1)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Splits each box's decimal value into high and low bytes. For 1000, Fix(1000 / 256) is 3 and
    ''' 1000 - 3 * 256 leaves 232, so 3 and 232 are sent. Val reads the leading number of the text,
    ''' so non-numeric text gives 0; a value of 65536 or more, or below 0, makes a CByte conversion
    ''' throw.
    ''' </summary>
    Private Sub btnGammaWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGammaWrite.Click
        If Not IsProductSelected() Then Exit Sub
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        DisableBtns()
        Dim i As Integer
        Dim GammaData1 As Byte
        Dim GammaData2 As Byte
        For i = 0 To 8
            GammaData1 = CByte(Fix(Val(GreenGammaArray(i).Text) / 256))
            GammaData2 = CByte((Val(GreenGammaArray(i).Text) - (GammaData1 * 256)))
            WriteGammaRegister(i, GammaData1, GammaData2)
            ' After the ninth register an extra 100 ms pause comes before the controls are
            ' re-enabled.
            If i = 8 Then
                Sleep(100)
            End If
            Sleep(1)
            Application.DoEvents()
        Next
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Writes the system gamma and then runs the LUT update handler, so the update frame follows at
    ''' once. That handler does the product check and busy check that this one does not.
    ''' </summary>
    Private Sub btnSetSystemGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetSystemGamma.Click
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        WriteSystemGamma()
        btnUpdateLUT_Click(0, Nothing)
    End Sub
    ''' <summary>
    ''' Writes the slider position to register 20 (hex 14) and reads it back into box 20. EndScroll
    ''' and ThumbTrack events are ignored, so dragging sends nothing until the thumb is released,
    ''' while arrow and page clicks send at once. AccessingSerialPort keeps a scroll event delivered
    ''' during the port wait from starting a second transfer.
    ''' </summary>
    Private Sub scrlBRT2_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles scrlBRT2.Scroll
        If e.Type = ScrollEventType.EndScroll Then Exit Sub
        If e.Type = ScrollEventType.ThumbTrack Then Exit Sub
        If AccessingSerialPort Then Exit Sub
        If Not IsProductSelected() Then Exit Sub
        Dim TempInt As Integer
        TempInt = e.NewValue
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        AccessingSerialPort = True
        Call WriteRegister(20, TempInt)
        txtBoxArray(20).Text = ReadRegister(20)
        txtBRT2.Text = TempInt
        AccessingSerialPort = False
    End Sub

    ''' <summary>
    ''' Follows the same sequence for register 19 (hex 13), showing the value in txtBRT1.
    ''' </summary>
    Private Sub scrlBRT1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles scrlBRT1.Scroll
        If e.Type = ScrollEventType.EndScroll Then Exit Sub
        If e.Type = ScrollEventType.ThumbTrack Then Exit Sub
        If AccessingSerialPort Then Exit Sub
        If Not IsProductSelected() Then Exit Sub
        Dim TempInt As Integer
        TempInt = e.NewValue
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        AccessingSerialPort = True
        Call WriteRegister(19, TempInt)
        txtBoxArray(19).Text = ReadRegister(19)
        txtBRT1.Text = TempInt
        AccessingSerialPort = False
    End Sub

    ''' <summary>
    ''' Reads registers 19 and 20 into their boxes, then moves both sliders to match.
    ''' </summary>
    Private Sub btnReadBRT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadBRT.Click
        If AccessingSerialPort Then Exit Sub
        If Not IsProductSelected() Then Exit Sub
        Dim TempInt1, TempInt2 As Integer

        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        AccessingSerialPort = True

        txtBoxArray(19).Text = ReadRegister(19)
        txtBoxArray(20).Text = ReadRegister(20)

        'Read the register values 0x13 & 0x14
        'These correspond to values for BRT1 & BRT2 Respectively
        'Convert to decimal and update the scroll bars value
        TempInt1 = Hex2Dec(txtBoxArray(19).Text)
        TempInt2 = Hex2Dec(txtBoxArray(20).Text)
        ' The scroll bars and text boxes are updated only when both values are from 0 to 254. A
        ' value past a slider's maximum puts that slider at its maximum.
        If TempInt1 < 255 And TempInt1 >= 0 And TempInt2 < 255 And TempInt2 >= 0 Then
            scrlBRT1.Value = TempInt1
            If DUT = "REV2" Or DUT = "3D" Then
                ' For REV2 and 3D the slider shows 255 minus the register value: 32 gives 223,
                ' which is clipped to 127 by the Maximum set in SetupProduct.
                scrlBRT2.Value = Math.Min(255 - TempInt2, scrlBRT2.Maximum)
            Else
                scrlBRT2.Value = Math.Min(TempInt2, scrlBRT2.Maximum)
            End If
            ' The text boxes show the raw register values, not the mirrored slider position.
            txtBRT1.Text = TempInt1
            txtBRT2.Text = TempInt2
        End If
        AccessingSerialPort = False
    End Sub

    ''' <summary>
    ''' Toggles ScanDirection, writing 3 to register 2 when it goes from 0 to 1 and 0 when it goes
    ''' back. WriteRegister's reply is not checked, so ScanDirection changes even when the write is
    ''' refused.
    ''' </summary>
    Private Sub btnFlip_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not IsProductSelected() Then Exit Sub
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        DisableBtns()
        If ScanDirection = 0 Then
            ScanDirection = 1
            WriteRegister(2, &H3)
        Else
            ScanDirection = 0
            WriteRegister(2, &H0)
        End If


        Sleep(1)
        Application.DoEvents()
        EnableBtns()
    End Sub

    ''' <summary>
    ''' Gives public access to the selected product name, which is empty until a product is chosen.
    ''' </summary>
    Public Function GetDUT() As String
        GetDUT = DUT
    End Function


    ''' <summary>
    ''' Creates the startup folder only when DirectoryInfo reports that it does not exist.
    ''' </summary>
    Private Sub CreateDefaultsFolder()
        Dim DirInf As IO.DirectoryInfo
        Dim DirName As String

        DirName = Application.StartupPath & "\"
        DirInf = New IO.DirectoryInfo(DirName)

        If DirInf.Exists Then Exit Sub
        DirInf.Create()
    End Sub

    ''' <summary>
    ''' Loads StartupPath\&lt;DUT&gt;.txt into boxes 0 through RegistersCount. The text is split on
    ''' carriage returns only; because btnWriteDefaultsFile_Click ends each line with CR LF, each
    ''' piece after the first starts with a line feed, which Trim removes. The file must yield at
    ''' least RegistersCount + 1 pieces, or indexing RegValuesArray throws.
    ''' </summary>
    Private Sub btnOpenDefaultsFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        Dim Filespec As String
        Dim Filecontents As String
        Dim RegValuesArray() As String
        Dim j As Integer

        Filespec = Application.StartupPath & "\" & DUT & ".txt"
        If Not File.Exists(Filespec) Then
            MessageBox.Show("Defaults file does not exist. Save to file for a custom set of default values.")
            btnDefaults_Click(Nothing, Nothing)
            Exit Sub
        End If
        Filecontents = ""
        OpenDefaultsFile(Filespec, Filecontents)
        RegValuesArray = Filecontents.Split(ControlChars.Cr)
        For j = 0 To RegistersCount
            txtBoxArray(j).Text = RegValuesArray(j).Trim
            Sleep(1)
            Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' After a Yes/No confirmation, writes each box followed by CR LF to
    ''' StartupPath\&lt;DUT&gt;.txt. The line order matches the txtBoxArray indices, so
    ''' btnOpenDefaultsFile_Click reads the values back into the same boxes.
    ''' </summary>
    Private Sub btnWriteDefaultsFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteFile.Click
        Dim Filespec As String
        Dim Filecontents As String
        Dim Response As DialogResult
        Dim j As Integer
        Response = MessageBox.Show("Are you sure about changing default registers?", "Important Question", MessageBoxButtons.YesNo)
        If Response = DialogResult.No Then Exit Sub

        Filespec = Application.StartupPath & "\" & DUT & ".txt"

        Filecontents = ""

        For j = 0 To RegistersCount
            Filecontents += txtBoxArray(j).Text & vbCrLf
            Sleep(1)
            Application.DoEvents()
        Next
        ' The message text follows the values, where btnOpenDefaultsFile_Click reads no further.
        Filecontents += txtSoftMesg.Text
        SaveDefaultsFile(Filespec, Filecontents)

    End Sub

    ''' <summary>
    ''' Passes the chosen port name to SerialPortInit with 38400 for SXGA and 9600 otherwise, then
    ''' closes the port so later operations reopen it through their IsOpen checks. DUT is read only
    ''' here, so a product chosen after the port keeps the earlier rate until a port is selected
    ''' again.
    ''' </summary>
    Private Sub cmbPort_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPort.SelectedIndexChanged
        If DUT = "SXGA" Then
            SerialPortInit(cmbPort.Text, "38400")
        Else
            SerialPortInit(cmbPort.Text, "9600")
        End If
        If SerialPort1.IsOpen Then SerialPort1.Close()
        EnableBtns()
    End Sub


    Private Sub setAddress(ByVal I As Long)
        Dim Temp As String
        Dim bytPage As Byte
        Dim bytAddrinpage As Byte
        Dim byt As Byte
        Dim TXArray(1) As Byte

        Temp = Hex(I)
        ' The padded hex text is used only for the status message.
        Do While Len(Temp) < 6 'Make address (should be hex) 6 hex digits
            Temp = "0" & Temp
        Loop

        With SerialPort1
            bytPage = 0
            ' Both buffers are emptied before sending, so no stale output goes out ahead of the
            ' address and no earlier input remains to be taken as a reply.
            SerialPort1.DiscardOutBuffer()
            SerialPort1.DiscardInBuffer()
            If I > 255 Then
                bytAddrinpage = Fix(I / 256)
                I = I - (bytAddrinpage * 256)
            Else
                bytAddrinpage = 0
            End If
            If I > 0 Then
                byt = I
            Else
                byt = 0
            End If
            TXArray(0) = bytPage
            SerialPort1.Write(TXArray, 0, 1)
            TXArray(0) = bytAddrinpage
            SerialPort1.Write(TXArray, 0, 1)
            TXArray(0) = byt
            SerialPort1.Write(TXArray, 0, 1)
            TXArray(0) = &H40
            SerialPort1.Write(TXArray, 0, 1)
            Msgs.Text = "Address: " & Temp
        End With

    End Sub


    ''' <summary>
    ''' Connects to the bootloader, then sends a four-byte request for each address from MEM_START
    ''' to MEM_END in steps of 64. With 0 and 256 that is five requests: 0, 64, 128, 192 and 256.
    ''' Each request is followed by two 100 ms pauses around the address display.
    ''' </summary>
    Private Sub ReadFlash()

        Dim Temp As String
        Dim Connected As Boolean
        Dim Address As Long
        Dim Noanswer As Boolean, i As Integer
        Dim s As String
        Dim byt As Byte
        Dim TXArray(1) As Byte
        Dim bytPage As Byte
        Dim bytAddrinpage As Byte
        Dim bytCount As Byte
        Dim TXPROG(3) As Byte
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        Connected = ConnectToBootloader()
        Application.DoEvents()
        ' Reading stops here unless ConnectToBootloader returns True.
        If Not Connected Then
            MsgBox("You must be connected to the bootloader first")
            Exit Sub
        End If
        MEM_START = 0
        MEM_END = 256
        s = vbNullString
        ' Pending input is discarded once, before the first request.
        SerialPort1.DiscardInBuffer()
        i = 0
        For Address = MEM_START To MEM_END Step 64
            If i = 0 Then
                i = 16
            End If
            Noanswer = True
            If Noanswer Then
                With SerialPort1
                    s = vbNullString
                    Temp = Hex(Address)
                    Do While Len(Temp) < 6 'Make address (should be hex) 6 hex digits
                        Temp = "0" & Temp
                    Loop
                    bytPage = 0
                    bytAddrinpage = 0
                    bytCount = 0
                    If Address > 65535 Then
                        Address = Address - 65535
                        bytPage = 1
                    Else
                        ' Addresses up to 255 go out whole in the third byte. For 256 the second
                        ' byte is 1 and the third is 0.
                        If Address > 255 Then
                            bytAddrinpage = Fix(Address / 256)
                            byt = Address - (bytAddrinpage * 256)
                            bytCount = byt
                        Else
                            bytCount = Address
                        End If
                    End If
                    'Send the read page command
                    TXPROG(0) = bytPage
                    TXPROG(1) = bytAddrinpage
                    TXPROG(2) = bytCount
                    TXPROG(3) = &H0
                    ' All four bytes go out in a single Write call, whereas setAddress writes its
                    ' bytes one at a time.
                    SerialPort1.Write(TXPROG, 0, 4)
                    Sleep(100)
                    Msgs.Text = "Address: " & Temp & vbCrLf
                    Application.DoEvents()
                    Sleep(100)
                End With
            End If
            i = i - 1
        Next

    End Sub
End Class
