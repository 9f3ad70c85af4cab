' Drives a serial-attached device from this form in three areas: bootloader flashing, temperature
' calibration and gamma tables. For flashing, LoadHexFile fills mem from an Intel HEX file, then
' ConnectToBootloader sends E until an A comes back. After that, writeProgram or eraseFlash sends
' 64-byte blocks, each with a four-byte header, and waits for a K or N reply. Every wait loop
' calls Application.DoEvents so that tmr100ms can advance _100msCounter, which each loop resets
' and checks as its timeout. The register and gamma routines send nine-byte frames ending &HA, &HD
' and wait for RxString to contain "0A 0D". SerialTransmissionFlag marks the port as busy across
' those exchanges.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '----------------------------------------------------------
    '----------------------------------------------------------

    Private Sub eraseFlash()
        ' Erases 124 sectors of 1024 bytes, then writes the 128 bytes of Btldr as two 64-byte
        ' packets at addresses 0 and 64. It expects SerialPort1 to be open and the bootloader
        ' already answering, which EraseBtn_Click arranges before calling it.
        Dim address As Long
        Dim W(1) As Byte
        Dim eraseN As Integer
        Dim address1 As Long

        Dim Buffer(3) As Byte
        Dim byte0 As Byte
        Dim byte1 As Byte
        Dim byte2 As Byte

        ' MEM_START and MEM_END are shared with writeProgram, which sets its own values, so each
        ' routine must set them before its loop.
        MEM_START = 0 '&H0000&
        MEM_END = 126976 '&H1F000

        SerialPort1.DiscardInBuffer()
        byte1 = 0
        eraseN = 0

        ' Steps start at 0, 1024, ..., 125952, so the last sector ends at 126975, just below
        ' MEM_END.
        For address = MEM_START To MEM_END - 1024 Step 1024
            With SerialPort1
                ' The six-digit Hex text is used only in the status message; the packet carries
                ' byte2 and byte0.
                Dim Hex As String = Microsoft.VisualBasic.Hex(address)
                Do While Len(Hex) < 6 : Hex = "0" & Hex : Loop
                byte2 = 0
                byte0 = 0
                ' Example: address 66560 gives address1 = 1024, byte2 = 65, byte0 = 0. Address 2048
                ' gives byte2 = 2.
                If address > 65535 Then
                    ' In every branch byte2 ends up equal to address / 1024 (the added 64 puts
                    ' back the 65536 taken off), and byte0 is 0 because address is a multiple of
                    ' 1024. The largest byte2 is 123, so it fits a Byte.
                    byte1 = 25
                    address1 = address - 65536
                    byte2 = Fix(address1 / 1024) + 64
                    byte0 = address1 - (byte2 - 64) * 1024
                ElseIf address > 1023 Then
                    byte2 = Fix(address / 1024)
                    address1 = address - byte2 * 1024
                    byte0 = address1
                Else
                    byte0 = address
                End If
                Buffer(0) = &H40 ' command: erase
                Buffer(1) = byte2
                Buffer(2) = byte0
                Buffer(3) = 0
                System.Threading.Thread.Sleep(60)
                ' Each erase sends the four-byte packet, waits 300 ms, then sends its first byte,
                ' &H40, once more on its own. Example: address 2048 sends &H40, 2, 0, 0 and then
                ' &H40.
                SerialPort1.Write(Buffer, 0, 4)
                System.Threading.Thread.Sleep(300)
                SerialPort1.Write(Buffer, 0, 1)
                Msgs.Text = "Erasing 1024 bytes at Address: " & Hex & vbCrLf
                ' DoEvents lets the status text repaint, because this loop holds the UI thread for
                ' about half a second per sector.
                Application.DoEvents()
                System.Threading.Thread.Sleep(100)
            End With
        Next
        SetEEPROMbtldr()
        System.Threading.Thread.Sleep(1000)
        ' Clearing both buffers after the pause keeps leftover bytes from the erase phase from
        ' being read as the reply to the first write packet.
        SerialPort1.DiscardOutBuffer()
        SerialPort1.DiscardInBuffer()

        ' Header is 0, high byte, low byte, &H40. Example: address 64 gives 0, 0, 64, &H40. Btldr
        ' is read at indexes 0 to 127, so it needs 128 entries.
        For address = 0 To 64 Step 64
            Dim Rsp As String
            With SerialPort1
                ' Rsp is reset for every packet. VB compares Nothing as equal to "", so the wait
                ' loop below always runs at least once.
                Rsp = Nothing
                Dim Hex As String = Microsoft.VisualBasic.Hex(address)
                Do While Len(Hex) < 6 : Hex = "0" & Hex : Loop

                If address > 255 Then
                    byte2 = Fix(address / 256)
                    address1 = address - byte2 * 256
                    byte0 = address1
                Else
                    byte2 = 0
                    byte0 = address
                End If

                Buffer(0) = 0 'S
                Buffer(1) = byte2
                Buffer(2) = byte0
                Buffer(3) = &H40 ' Byte write
                SerialPort1.Write(Buffer, 0, 4)
                ' The 160 ms pause separates the header from the 64 data bytes, which go out with
                ' one Write call per byte.
                System.Threading.Thread.Sleep(160)
                Msgs.Text = "loading Bootloader at Address: " & Hex & vbCrLf

                ' 64 bytes go out per packet.
                For i As Integer = 0 To 63
                    W(0) = Btldr(address + i)
                    SerialPort1.Write(W, 0, 1)
                Next

                Application.DoEvents()
                System.Threading.Thread.Sleep(60)
                ' Any non-empty reply ends the wait, and no reply for more than 60 ticks of
                ' tmr100ms ends the erase. Text that doesn't start with K or N is dropped with no
                ' message.
                _100msCounter = 0
                Do Until Rsp <> ""
                    Application.DoEvents()
                    ' ReadExisting returns only what has arrived since the previous read, and the
                    ' loop stops on the first non-empty chunk, so a reply is judged by that chunk
                    ' alone.
                    Rsp = SerialPort1.ReadExisting
                    If InStr(Rsp, "K") = 1 Then
                        Msgs.Text = Msgs.Text & "   Write OK"
                    ElseIf InStr(Rsp, "N") = 1 Then
                        Msgs.Text = Msgs.Text & "Write Failed" & vbCrLf
                    End If
                    Application.DoEvents()
                    If _100msCounter > 60 Then
                        Msgs.Text = Msgs.Text & "Write Failed" & vbCrLf
                        ' Exit Sub also skips any remaining packet, so a timeout at address 0
                        ' leaves address 64 unsent.
                        Exit Sub
                    End If
                Loop

                System.Threading.Thread.Sleep(60)
            End With
        Next
    End Sub
    Private Sub writeProgram()

        ' Sends mem in 64-byte blocks from &HC0 (192) up to &H17FBF. Blocks whose bytes are all
        ' &HFF are skipped. Because LoadHexFile fills mem with &HFF first, blocks with no file
        ' data are not sent. It needs LoadHexFile and ConnectToBootloader to have succeeded first,
        ' in that order, as Program_Click does.
        Dim Hex As String
        Dim eraseSector As Boolean
        Dim address As Long
        Dim eraseN As Integer
        Dim input As String
        Dim address1 As Long
        Dim W(1) As Byte
        Dim byte0 As Byte
        Dim byte1 As Byte
        Dim byte2 As Byte

        Dim Buffer(3) As Byte
        MEM_START = &HC0
        MEM_END = &H17FFF

        input = Nothing
        byte1 = 0
        eraseN = 0
        ' Addresses run 192, 256, ..., 98176. Since 192 is 3 * 64, every block is 64-byte aligned.
        For address = MEM_START To MEM_END - 64 Step 64
            If eraseN = 0 Then
                eraseN = 16 ' 4 blocks consist of 16 sub-blocks of 1024 bytes = 64bytes x 16 sub-blocks
            End If
            eraseSector = False
            ' The check covers 64 bytes, the same span the send loop below writes.
            For i As Integer = 0 To 63
                If mem(address + i) <> &HFF Then
                    eraseSector = True
                    Exit For
                End If
            Next
            If eraseSector Then
                With SerialPort1
                    System.Threading.Thread.Sleep(60)
                    ' input is reset for each block so that the wait loop below runs, as in
                    ' eraseFlash.
                    input = Nothing
                    W(0) = 0

                    Hex = Microsoft.VisualBasic.Hex(address)
                    Do While Len(Hex) < 6 : Hex = "0" & Hex : Loop
                    byte2 = 0
                    byte0 = 0
                    ' byte1 becomes 25 at the first address above 65535 and is not reset inside
                    ' the loop; addresses only rise, so it stays correct. The remaining 16 bits
                    ' are split into a high byte and a low byte. Example: 320 gives 0, 1, 64 and
                    ' 65600 gives 25, 0, 64.
                    If address > 65535 Then
                        byte1 = 25
                        address1 = address - 65536
                        byte2 = Fix(address1 / 256)
                        byte0 = address1 - byte2 * 256
                    ElseIf address > 255 Then
                        byte2 = Fix(address / 256)
                        address1 = address - byte2 * 256
                        byte0 = address1
                    Else
                        byte0 = address
                    End If
                    Buffer(0) = byte1
                    Buffer(1) = byte2
                    Buffer(2) = byte0
                    Buffer(3) = &H40 ' Write 64
                    ' This header puts the address first and &H40 last, the reverse of the erase
                    ' packet in eraseFlash.
                    SerialPort1.Write(Buffer, 0, 4)
                    System.Threading.Thread.Sleep(160)

                    Msgs.Text = "Loading NEW code at Address: " & Hex & vbCrLf

                    ' 64 bytes per packet, as in eraseFlash.
                    For i As Integer = 0 To 63
                        W(0) = mem(address + i)
                        SerialPort1.Write(W, 0, 1)
                    Next
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(60)

                    ' The wait ends on any non-empty reply, and no reply for more than 60 ticks of
                    ' tmr100ms ends the programming.
                    _100msCounter = 0
                    Do Until input <> ""
                        Application.DoEvents()
                        input = SerialPort1.ReadExisting
                        If InStr(input, "K") = 1 Then
                            Msgs.Text = Msgs.Text & "   Write OK"
                        ElseIf InStr(input, "N") = 1 Then
                            Msgs.Text = Msgs.Text & "Write Failed" & vbCrLf
                        End If
                        Application.DoEvents()
                        If _100msCounter > 60 Then
                            Msgs.Text = Msgs.Text & "Write Failed" & vbCrLf
                            Exit Sub
                        End If
                    Loop
                    ' Blocks are spaced 200 ms apart after each acknowledgement.
                    System.Threading.Thread.Sleep(200)
                End With
            End If
            eraseN = eraseN - 1
        Next
    End Sub
    Private Sub Program_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Program.Click

        ' Runs in this order: check a port is chosen, pick and parse the file, open the port,
        ' connect to the bootloader, then write. A failure at any step returns before anything is
        ' sent to flash.
        Dim isConnected As Boolean = False

        ' Only an empty selection is rejected here; opening the port later fails on a bad name.
        If cmbPort.Text = "" Then
            MsgBox("Select a Comm Port First.")
            Exit Sub
        End If
        With OpenFileDialog1
            OpenFileDialog1.Title = "Hex file to load"
            OpenFileDialog1.DefaultExt = ".hex"
            OpenFileDialog1.Filter = "Hex (*.hex)|*.hex|All Files (*.*)|*.*"
            If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
            If Len(OpenFileDialog1.FileName) = 0 Then Exit Sub
            ' Only the last four characters are compared, in lower case, so FILE.HEX passes; the
            ' file contents are left to LoadHexFile to judge.
            If LCase(Microsoft.VisualBasic.Right(OpenFileDialog1.FileName, 4)) <> ".hex" Then
                MsgBox("Invalid file")
                Exit Sub
            End If
            ProgramFileTextBox.Text = OpenFileDialog1.FileName
            ' mem is filled from the file before the bootloader connection is tried, which a
            ' file that does not load stops.
            If Not LoadHexFile(OpenFileDialog1.FileName) Then Exit Sub
        End With
        ' ConnectToBootloader closes the port when it fails, so it has to be reopened here on the
        ' next attempt.
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        ' ConnectToBootloader adds its own progress trace to Msgs.
        isConnected = ConnectToBootloader()
        Application.DoEvents()
        If isConnected = False Then
            MsgBox("You must be connected to the bootloader first")
            Exit Sub
        End If

        ' writeProgram reports each block's result in Msgs itself.
        writeProgram()
        Application.DoEvents()
        Msgs.Text = Msgs.Text & " Finished." & vbCrLf

    End Sub
    Private Function ConnectToBootloader() As Boolean
        ' Makes up to 20 attempts. Each one sends E, waits 60 ms and reads; if no A is seen yet,
        ' it polls up to 20 more times about 60 ms apart. One attempt can take about 1.26 s, so a
        ' silent device is given up after roughly 25 s. The port is then closed and False is
        ' returned.
        Dim input As String = ""
        Dim found As Boolean = False
        Dim status As Boolean

        Dim i As Integer
        With SerialPort1
            status = False
            For i = 1 To 20
                Application.DoEvents()
                SerialPort1.Write("E")
                System.Threading.Thread.Sleep(30)
                Application.DoEvents()
                Dim ctr As Single = 0
                System.Threading.Thread.Sleep(30)
                input = SerialPort1.ReadExisting
                ' Every raw chunk and the attempt number are appended to Msgs, leaving a trace
                ' such as ", 1" plus a tab for each try.
                Msgs.Text = Msgs.Text & input & ", "
                Application.DoEvents()
                ' Each read replaces input rather than adding to it, so only the newest chunk is
                ' checked; an A anywhere in it counts.
                While ((InStr(input, "A") = 0) And (ctr < 20))
                    System.Threading.Thread.Sleep(30)
                    Application.DoEvents()
                    input = SerialPort1.ReadExisting
                    ctr = ctr + 1
                    Application.DoEvents()
                    System.Threading.Thread.Sleep(30)
                End While
                Msgs.Text = Msgs.Text & i & vbTab
                Dim param As Integer
                param = InStr(input, "A")
                If param > 0 Then
                    found = True
                    status = True
                    Exit For
                End If
            Next
            If found = False Then
                SerialPort1.Close()
                Msgs.Text = Msgs.Text & "Not Connected"
                status = False
            Else
                Msgs.Text = Msgs.Text & "Connected" & vbCrLf
                status = True
            End If
        End With
        Return status
    End Function
    ''' <summary>
    ''' Reads an Intel HEX file into mem after setting every byte to &amp;HFF. Record types 0, 1 and
    ''' 4 are used, and other types are skipped. The result is False when the file does not load.
    ''' </summary>
    Public Function LoadHexFile(ByVal name As String) As Boolean
        Dim FileNumber As Integer
        Dim address As Long
        Dim i As Long
        Dim mem_upper As Long

        mem_upper = 0
        ' Every cell from mem(0) to mem(&H1FFFE) is set to &HFF before parsing. writeProgram
        ' relies on this to skip blocks the file never wrote.
        For i = 0 To &H1FFFE
            mem(i) = &HFF ' &HFF
        Next
        ' Open the file and read it line by line.
        On Error GoTo BadInput
        FileNumber = FreeFile
        FileOpen(FileNumber, name, OpenMode.Input)
        On Error GoTo BadInput
        ' The BadInput handler covers only FileOpen; a failed open shows a message and returns
        ' False. From here on, any error goes to BadInputFile, which closes the file before
        ' returning.
        On Error GoTo BadInputFile

        Do While Not EOF(FileNumber)
            ' Get the next line.
            Dim txt As String
            Dim Txt1 As String
            txt = LineInput(FileNumber)

            ' Verify that this line is a record.
            If LSet(txt, 1) <> ":" Then GoTo BadInputFile

            ' Read the data length.
            Txt1 = txt
            ' Fields are removed from the front of txt with Mid$. After the colon come 2 count
            ' digits, 4 address digits, 2 type digits, then the data pairs. Only byte_count pairs
            ' are read, so the checksum pair at the end stays in txt unread.
            txt = Mid$(txt, 2)
            Dim byte_count As Integer
            byte_count = Hex2Dec(LSet(txt, 2))

            ' Read the address.
            txt = Mid$(txt, 3)
            ' This is only the 16-bit record address; mem_upper from the last type 4 record is
            ' added when data is stored.
            address = Val("&h" & LSet(txt, 4))

            ' Read the record type.
            txt = Mid$(txt, 5)
            Dim rec_type As Byte
            rec_type = Hex2Dec(LSet(txt, 2))

            ' Get rid of the type.
            txt = Mid$(txt, 3)

            ' Process the record.
            Select Case rec_type
                Case 0 ' Data.
                    ' The limit is checked once per record at its start address, not per byte.
                    ' Example: after a type 4 record with 0001, a record at address &H0010 with
                    ' count 4 and data 01 02 03 04 stores 1 to 4 in mem(&H10010) through
                    ' mem(&H10013).
                    If mem_upper + address < &H1FFF7 Then
                        ' Process the data.
                        For i = 1 To byte_count
                            mem(mem_upper + address) = Val("&h" & LSet(txt, 2))
                            txt = Mid$(txt, 3)
                            address = address + 1
                        Next i
                    End If
                Case 1 ' End of file.
                    ' Leaving the loop here means lines after the end-of-file record are never
                    ' read.
                    Exit Do
                ' Type 2 records are matched and ignored, like any type not listed.
                Case 2
                Case 4 ' Extended linear address record.
                    ' Starts with 2 bytes of data.
                    If byte_count <> 2 Then GoTo BadInputFile
                    ' The two data bytes are the upper 16 bits of the address. Data "0001" gives
                    ' an offset of &H10000.
                    mem_upper = Hex2Dec(Mid$(txt, 1, 4)) * &H10000
            End Select
        Loop


        ' This is reached only at end of file or after a type 1 record, and it is the only path
        ' that returns True.
        FileClose(FileNumber)
        Return True

BadInput:
        MsgBox("Error opening '" & name & _
            "' for input")
        ' Exit Function returns False. The file was never opened, so nothing needs closing.
        Exit Function


BadInputFile:
        ' The function then ends with False. mem keeps whatever records were stored before the bad
        ' line.
        FileClose(FileNumber)
        MsgBox("Error loading hex file")
    End Function
    Private Sub CalibrateBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CalibrateBtn.Click
        ' Calibrates the temperature offset in order. It sets registers 2, 21, 22 and 23 and
        ' writes every register, waits 4 s, and reads them all back. It then computes an offset
        ' from the raw reading at &H18 and the user's temperature, and writes it to &H16 with &H17
        ' set to 10. Finally it reads everything back again and restores register 2.
        Dim txt As String
        Dim i As Integer
        Dim TempOffset As Double
        Dim DefaultValue As String
        Dim Temp As Integer
        If Not IsNumeric(txtCalibrationTemperature.Text) Then
            MsgBox("Enter the calibration temperature.")
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        DisableBtns()
        ' Register 2's text is saved so its value can be written back at the end.
        DefaultValue = txtBoxArray(2).Text
        txtSoftMesg.Text = "Calibrating Temperature Sensor. Please Wait." & vbCrLf
        txtSoftMesg.Text = txtSoftMesg.Text & "Turning OFF Display." & vbCrLf
        txtBoxArray(2).Text = "20"
        txtBoxArray(21).Text = "1B"
        txtBoxArray(22).Text = "00"
        txtBoxArray(23).Text = "10"

        ' Every register is written from its text box through Hex2Dec, so the calibration values
        ' go out together with whatever the other boxes hold.
        For i = 0 To RegistersCount - 1
            WriteRegister(i, Hex2Dec(Me.txtBoxArray(i).Text))
        Next i
        Application.DoEvents()
        ' These sleeps block the UI thread; the DoEvents just before them lets the messages appear
        ' first.
        System.Threading.Thread.Sleep(4000)

        For i = 0 To RegistersCount - 1
            txtBoxArray(i).Text = ""
            txtBoxArray(i).Text = ReadRegister(i)
        Next i
        System.Threading.Thread.Sleep(3000)
        Application.DoEvents()

        txtSoftMesg.Text = txtSoftMesg.Text & "Reading Temperature Register." & vbCrLf
        ReadRegister(&H18)
        Temp = Hex2Dec(Me.txtBoxArray(&H18).Text)
        'Calculates the temperature using the value in the temp register for the calibration temperature entered by the user  using an entry field.
        TempOffset = 1.82 * CInt(txtCalibrationTemperature.Text) + 109 - Hex2Dec(txtBoxArray(&H18).Text)

        For i = 0 To RegistersCount - 1
            txtBoxArray(i).Text = ""
            txtBoxArray(i).Text = ReadRegister(i)
        Next i

        txtSoftMesg.Text = "Calculating Temperature Offset Value." & vbCrLf
        ' Example: 25 degrees and a raw reading of 144 give 1.82 * 25 + 109 - 144 = 10.5. CInt
        ' rounds halves to even, giving 10, which is written as "0A". A negative offset makes Hex
        ' return eight digits, for example FFFFFFF6 for -10.
        txt = Hex(CInt(TempOffset))
        If Len(txt) = 1 Then
            txt = "0" & txt
        End If
        txtBoxArray(&H16).Text = txt
        txtBoxArray(&H17).Text = "10"

        For i = 0 To RegistersCount - 1
            WriteRegister(i, Hex2Dec(Me.txtBoxArray(i).Text))
        Next i
        Application.DoEvents()
        txtSoftMesg.Text = txtSoftMesg.Text & "Updating Temperature Registers." & vbCrLf
        System.Threading.Thread.Sleep(3000)

        For i = 0 To RegistersCount - 1
            txtBoxArray(i).Text = ""
            txtBoxArray(i).Text = ReadRegister(i)
        Next i
        ' The raw value maps linearly from -60 at 0 to 80 at 255. For example, a raw reading of
        ' 128 gives 128 * 140 / 255 - 60, shown as 10.27.
        txtCurrentTemp.Text = Format(Hex2Dec(txtBoxArray(&H18).Text) * 140 / 255 - 60, "##.##")
        ' Only the device register is restored; txtBoxArray(2) keeps the text read back above.
        WriteRegister(&H2, Hex2Dec(DefaultValue))
        txtSoftMesg.Text = "Temperature Sensor Calibration Complete." & vbCrLf
        EnableBtns()

    End Sub
    Private Sub cmdReadBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReadBtn.Click
        ' Unlike the other handlers here, it neither opens SerialPort1 nor disables the buttons
        ' while reading.
        Dim i As Integer

        txtCurrentTemp.Text = ""
        'reads a block of data from the micro and populates the associated texboxes
        For i = 0 To Me.RegistersCount - 1
            txtBoxArray(i).Text = ReadRegister(i)
        Next
        'although this value is located in another block, I like to grab the temp sensor value when doing reads.
        txtCurrentTemp.Text = Format(Hex2Dec(txtBoxArray(&H18).Text) * 140 / 255 - 60, "##.##")

    End Sub
    Private Sub A2DReadbtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles A2DReadbtn.Click
        ' Sends one nine-byte frame, C A O, four zeros, LF and CR, and shows the 16-bit value
        ' built from the reply in A2Ddata.
        Dim tempArray() As Char
        Dim tempArray2() As Char
        Dim LSB As String
        Dim MSB As String
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        ' While SerialTransmissionFlag is set, UpdateLUTColor and ReadFullGamma return at once.
        ' Every exit path below clears it.
        SerialTransmissionFlag = True
        ExpectedByteCount = 7

        Dim TxArray(9) As Byte
        '------------------------------------------------
        'A2D 7.5 Volts Vss management
        TxArray(0) = &H43   '<C "CD" >
        TxArray(1) = &H41
        TxArray(2) = &H4F   '<O "taq ESD check 5V DAC out 7.5-Vss A2d out" >
        TxArray(3) = &H0
        TxArray(4) = &H0
        TxArray(5) = &H0
        TxArray(6) = &H0
        TxArray(7) = &HA
        TxArray(8) = &HD
        RxString = ""
        ' TxArray has ten slots, but only the first nine are sent.
        SerialPort1.Write(TxArray, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        Do Until RxString.Contains("0A 0D")
            Application.DoEvents()
            ' More than 2 ticks without the terminator gives up and leaves A2Ddata unchanged.
            If _100msCounter > 2 Then
                SerialTransmissionFlag = False
                Exit Sub
            End If
        Loop

        ' RxString is read as hex pairs three characters apart. With a reply such as 43 41 01 2C
        ' 0A 0D, index 6 picks 01 and index 9 picks 2C. That makes MSB 1 and LSB 44, which shows
        ' as 300.
        tempArray = RxString.ToCharArray(6, 2)
        tempArray2 = RxString.ToCharArray(9, 2)
        MSB = New String(tempArray)
        LSB = New String(tempArray2)
        A2Ddata.Text = Hex2Dec(LSB) + Hex2Dec(MSB) * 256
        SerialTransmissionFlag = False
    End Sub
    Private Sub LoadDefaultGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadDefaultGamma.Click
        SetDefaultLUT("WUXGA")
        SetLUT()
    End Sub
    Private Sub EraseBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EraseBtn.Click
        ' The port is opened here because ConnectToBootloader writes to it at once and closes it
        ' if it fails.
        If Not SerialPort1.IsOpen Then SerialPort1.Open()
        If Not ConnectToBootloader() Then
            MsgBox("You must be connected to the bootloader first")
            Exit Sub
        End If
        eraseFlash()
    End Sub
    Private Sub ReadRedGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadRedGamma.Click
        ' Reads nine gamma entries from bank 4; the green and blue handlers use 2 and 1, the same
        ' codes UpdateLUTColor sends. ReadRegister(0) runs once, before entry 0, and its return
        ' value is discarded.
        Dim i As Integer
        If Not IsProductSelected() Then
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        DisableBtns()

        For i = 0 To 8
            If i = 0 Then
                ReadRegister(i)
            End If
            RedGammaArray(i).Text = ReadColorGammaRegister(i, 4)
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next

        EnableBtns()
    End Sub
    Private Sub ReadGreenGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadGreenGamma.Click
        Dim i As Integer
        If Not IsProductSelected() Then
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        DisableBtns()

        For i = 0 To 8
            If i = 0 Then
                ReadRegister(i)
            End If
            GreenGammaArray(i).Text = ReadColorGammaRegister(i, 2)
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next

        EnableBtns()
    End Sub
    Private Sub ReadBlueGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadBlueGamma.Click
        Dim i As Integer
        If Not IsProductSelected() Then
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        DisableBtns()

        For i = 0 To 8
            If i = 0 Then
                ReadRegister(i)
            End If
            BlueGammaArray(i).Text = ReadColorGammaRegister(i, 1)
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next

        EnableBtns()
    End Sub
    Private Sub UpdateLUTColor(ByVal tbl As Byte)
        ' Sends C C 0 with the bank code, then waits up to just over 60 ticks for "0A 0D". It
        ' returns without sending while another exchange holds SerialTransmissionFlag, and it
        ' tells the caller nothing about a timeout. It calls EnableBtns on both the success and
        ' timeout paths, so the buttons return before the caller's own EnableBtns.
        If SerialTransmissionFlag Then
            Exit Sub
        End If
        If Not IsProductSelected() Then
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        SerialTransmissionFlag = True
        DisableBtns()
        ExpectedByteCount = 7

        Dim TxArray(9) As Byte
        '------------------------------------------------
        TxArray(0) = &H43   '<C >
        TxArray(1) = &H43   '<C >
        TxArray(2) = &H30   '<0 >
        TxArray(3) = tbl   '<GammaBankAddress >
        TxArray(4) = &H0
        TxArray(5) = &H0
        TxArray(6) = &H0
        TxArray(7) = &HA
        TxArray(8) = &HD
        RxString = ""
        SerialPort1.Write(TxArray, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        Do Until RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 60 Then
                EnableBtns()
                SerialTransmissionFlag = False
                Exit Sub
            End If
        Loop

        EnableBtns()
        SerialTransmissionFlag = False
    End Sub
    Private Sub WriteRedGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteRedGamma.Click
        ' Writes nine 16-bit gamma entries to bank 4, each split into a high byte and a low byte,
        ' and then asks the device to update that bank's table.
        Dim i As Integer
        Dim byte1 As Byte
        Dim byte0 As Byte
        If Not IsProductSelected() Then
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        DisableBtns()

        For i = 0 To 8
            ' Example: text 700 gives byte1 = Fix(2.73) = 2 and byte0 = 700 - 512 = 188. Text must
            ' be 0 to 65535, because a larger or negative value overflows the conversion to Byte.
            byte1 = Fix(Val(RedGammaArray(i).Text) / 256)
            byte0 = Val(RedGammaArray(i).Text) - byte1 * 256
            WriteColorGammaRegister(i, byte1, byte0, 4)
            If i = 8 Then
                ' The last entry gets an extra 100 ms before UpdateLUTColor runs.
                System.Threading.Thread.Sleep(100)
            End If

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next

        UpdateLUTColor(4)

        EnableBtns()
    End Sub
    Private Sub WriteGreenGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteGreenGamma.Click
        Dim i As Integer
        Dim byte1 As Byte
        Dim byte0 As Byte

        If Not IsProductSelected() Then
            Exit Sub
        End If

        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        DisableBtns()

        For i = 0 To 8
            byte1 = Fix(Val(GreenGammaArray(i).Text) / 256)
            byte0 = Val(GreenGammaArray(i).Text) - byte1 * 256
            WriteColorGammaRegister(i, byte1, byte0, 2)
            If i = 8 Then
                System.Threading.Thread.Sleep(100)
            End If

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next

        UpdateLUTColor(2)

        EnableBtns()
    End Sub
    Private Sub WriteBlueGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WriteBlueGamma.Click
        Dim i As Integer
        Dim byte1 As Byte
        Dim byte0 As Byte
        If Not IsProductSelected() Then
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        DisableBtns()

        For i = 0 To 8
            byte1 = Fix(Val(BlueGammaArray(i).Text) / 256)
            byte0 = Val(BlueGammaArray(i).Text) - byte1 * 256
            WriteColorGammaRegister(i, byte1, byte0, 1)
            If i = 8 Then
                System.Threading.Thread.Sleep(100)
            End If
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next

        UpdateLUTColor(1)

        EnableBtns()
    End Sub
    Private Function ReadFullGamma(ByVal RegAddr As Integer) As String
        ' Reads one 16-bit gamma entry with the frame C V O and the entry number. It returns ""
        ' when the port is busy or RegAddr is outside 0 to 255, the range that fits the single
        ' address byte TxArray(3).
        Dim TempString As String
        Dim tempArray() As Char
        Dim tempArray2() As Char
        Dim LSB As String
        Dim MSB As String
        If SerialTransmissionFlag Then
            Return ""
        End If
        If (RegAddr > &HFF) Or (RegAddr < 0) Then
            Return ""
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        SerialTransmissionFlag = True
        ExpectedByteCount = 7

        Dim TxArray(9) As Byte
        '------------------------------------------------
        TxArray(0) = &H43   '<C >
        TxArray(1) = &H56   '<V>
        TxArray(2) = &H4F   '<O >
        TxArray(3) = RegAddr
        TxArray(4) = &H0
        TxArray(5) = &H0
        TxArray(6) = &H0
        TxArray(7) = &HA
        TxArray(8) = &HD
        RxString = ""
        SerialPort1.Write(TxArray, 0, 9)
        Application.DoEvents()

        _100msCounter = 0
        Do Until RxString.Contains("0A 0D")
            Application.DoEvents()
            ' This wait is much shorter than in UpdateLUTColor: only more than 2 ticks.
            If _100msCounter > 2 Then
                Return CheckSerialResponseTime()
            End If
        Loop

        tempArray = RxString.ToCharArray(6, 2)
        tempArray2 = RxString.ToCharArray(9, 2)
        MSB = New String(tempArray)
        LSB = New String(tempArray2)
        ' Example: MSB 01 and LSB 2C give 1 * 256 + 44 = 300, returned as the text "300".
        TempString = Hex2Dec(MSB) * 256 + Hex2Dec(LSB)
        SerialTransmissionFlag = False
        Return TempString
    End Function
    Private Sub btnReadFullGamma_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadFullGamma.Click
        ' Reads all 256 entries, adding one line per entry to txtSoftMesg. An entry that returns
        ' "" adds an empty line, so line positions still follow entry numbers.
        Dim i As Integer
        If Not IsProductSelected() Then
            Exit Sub
        End If
        If Not SerialPort1.IsOpen Then
            SerialPort1.Open()
        End If
        DisableBtns()

        For i = 0 To 255
            If i = 0 Then
                ReadRegister(i)
            End If
            txtSoftMesg.Text = txtSoftMesg.Text & ReadFullGamma(i) & vbCrLf
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next

        EnableBtns()
    End Sub

    Public Delegate Sub SetTextCallback(ByVal text As String)
End Class
