Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads EEPROM addresses 0 to 147 into the serial, lot, wafer and default boxes, and logs the
    ''' values to Msgs.
    ''' </summary>
    Private Sub btnReadEEPROM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadEEPROM.Click
        If IsProductSelected() = False Then Exit Sub
        If SerialPort1.IsOpen = False Then SerialPort1.Open()

        DisableBtns()
        gbx2.Enabled = True
        ' Box 0 is set so that the FF/FF/FF check below cannot trip on values left from an earlier
        ' read before the defaults are read.
        txtBoxArray(0).Text = "00" 'Set revision

        txtNumLot.Text = ""
        txtNumWafer.Text = ""
        txtNumSerial.Text = ""

        Dim y As Integer
        Dim input As String = ""
        For y = 0 To 147

            If y = 0 Then
                ' Address 0 is read once extra, and the result is overwritten by the read just
                ' below. This matches the discarded first pass in btnReadRegisters.
                input = Chr(ReadOLEDSerial(y))
            End If

            'Read Serial Number
            If y < 5 Then
                ' Addresses 0 to 4 hold the five serial characters, 5 to 10 the six lot
                ' characters, and 11 to 14 the four wafer characters. checkValidSerialInfo expects
                ' these lengths.
                input = Chr(ReadOLEDSerial(y))
                txtNumSerial.Text += input
                Msgs.Text = Msgs.Text & y & "  SN: " & input & vbCrLf
            End If


            'Read Lot Number
            If y > 4 And y < 11 Then
                input = Chr(ReadOLEDSerial(y))
                txtNumLot.Text += input
                Msgs.Text = Msgs.Text & y & "  LOT: " & input & vbCrLf
            End If

            'Read Wafer Number
            If y > 10 And y < 15 Then
                input = Chr(ReadOLEDSerial(y))
                txtNumWafer.Text += input
                Msgs.Text = Msgs.Text & y & "  WAFER: " & input & vbCrLf
            End If

            'read the normal defaults.
            If y > 14 And y < 79 Then
                ' Addresses 15 to 78 map to txtBoxArray(0) to (63) and DefaultRegNames(0) to (63).
                input = ReadOLEDEEPROM(y)
                ' Addresses 47, 48, 71 and 72 (boxes 32, 33, 56 and 57) are logged, but their
                ' boxes keep their text and are only marked yellow.
                If y = 47 Or y = 48 Or y = 71 Or y = 72 Then
                    txtBoxArray(y - 15).BackColor = Color.Yellow
                Else
                    txtBoxArray(y - 15).Text = input
                    txtBoxChangeBackColor(y - 15)
                End If

                Msgs.Text = Msgs.Text & y & " : " & DefaultRegNames(y - 15) & " : " & input & vbCrLf
            End If

            ' Addresses 79 to 84, 135, 136, 141, 146 and 147 fall in none of these branches.
            If y > 84 And y < 117 Then
                Msgs.Text = Msgs.Text & y & "  VGN: " & ReadOLEDEEPROM(y) & vbCrLf
            End If

            If y > 116 And y < 135 Then
                Msgs.Text = Msgs.Text & y & "  GAMMA: " & ReadOLEDEEPROM(y) & vbCrLf
            End If

            ' The year spans addresses 139 and 140, the slope 142 and 143, and the intercept 144
            ' and 145. Each byte is logged through Hex2Dec.
            If y = &H89 Then
                Msgs.Text = Msgs.Text & y & "  MONTH: " & Hex2Dec(ReadOLEDEEPROM(y)) & vbCrLf
            ElseIf y = &H8A Then
                Msgs.Text = Msgs.Text & y & "  DAY: " & Hex2Dec(ReadOLEDEEPROM(y)) & vbCrLf
            ElseIf y > &H8A And y < &H8D Then
                Msgs.Text = Msgs.Text & y & "  YEAR: " & Hex2Dec(ReadOLEDEEPROM(y)) & vbCrLf
            ElseIf y > &H8D And y < &H90 Then
                Msgs.Text = Msgs.Text & y & "  SLOPE: " & Hex2Dec(ReadOLEDEEPROM(y)) & vbCrLf
            ElseIf y > &H8F And y < &H92 Then
                Msgs.Text = Msgs.Text & y & "  INTERCEPT: " & Hex2Dec(ReadOLEDEEPROM(y)) & vbCrLf
            End If

            ' This runs on every pass, so the read stops as soon as boxes 0 to 2 all hold "FF",
            ' the timeout result.
            If txtBoxArray(0).Text = "FF" And txtBoxArray(1).Text = "FF" And txtBoxArray(2).Text = "FF" Then
                MessageBox.Show("Serial communication or device Issue, Confirm a good device is plugged in, then Check cables")
                EnableBtns()
                Exit Sub
            End If

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
        Next
        ScanDirection = 0

        EnableBtns()
    End Sub

    ''' <summary>
    ''' The lengths match the EEPROM layout: 6 lot, 4 wafer and 5 serial characters. Each mismatch
    ''' shows its own message, and nothing is blocked.
    ''' </summary>
    Private Sub checkValidSerialInfo()
        If txtNumLot.Text.Length <> 6 Then
            MessageBox.Show("Lot # is incorrect, return unit to displaycheck station")
        End If
        If txtNumWafer.Text.Length <> 4 Then
            MessageBox.Show("Wafer # is incorrect, return unit to displaycheck station")
        End If
        If txtNumSerial.Text.Length <> 5 Then
            MessageBox.Show("Serial # is incorrect, return unit to displaycheck station")
        End If
    End Sub

    ''' <summary>
    ''' Boxes painted in one pass share a color. The color flips only after box 93 is painted, so
    ''' the next pass uses the other color and refreshed boxes stand out. A pass that stops before
    ''' index 93 leaves the color unchanged, so the next pass repeats it.
    ''' </summary>
    Private Sub txtBoxChangeBackColor(ByVal i As Integer)
        If lastcolor = False Then
            txtBoxArray(i).BackColor = Color.Aqua
        ElseIf lastcolor = True Then
            txtBoxArray(i).BackColor = Color.GreenYellow
        End If

        If i = RegistersCount Then
            If lastcolor = False Then
                lastcolor = True
            Else
                lastcolor = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes serial, lot, wafer, defaults, zeros, green gamma and date with "CW" commands, placed
    ''' between two "Cp" commands and two "Cq" commands. Each 9-byte command waits for a terminator
    ''' before the next one is sent.
    ''' </summary>
    Private Sub EEPROMWrite()
        If SerialPort1.IsOpen = False Then
            SerialPort1.Open()
        End If

        SerialPort1.DiscardOutBuffer() 'discard any existing data in output buffer

        Dim EEQCmd(9) As Byte
        Dim z As Byte
        Dim i As Byte
        Dim greengammaval As Integer

        ' Text is uppercased here, so the stored characters and the boxes both end up uppercase.
        txtNumSerial.Text = UCase(txtNumSerial.Text)
        txtNumLot.Text = UCase(txtNumLot.Text)
        txtNumWafer.Text = UCase(txtNumWafer.Text)

        ' "Cp" is sent twice, each time followed by a 100 ms pause, before the first write.
        For z = 0 To 1
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H70    'p
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = 0   'Placeholder
            EEQCmd(4) = 0   'Placeholder
            EEQCmd(5) = 0   'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            ' Each wait in this method ends when "0A 0D" arrives, or ends the method once
            ' _100msCounter passes 2.
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While

            System.Threading.Thread.Sleep(100)
        Next

        'Write Serial Number to EEPROM
        For z = 0 To 4
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z       'Placeholder
            ' Mid returns "" past the end of the text and Asc("") throws, so the serial box needs
            ' at least 5 characters. Only the first 5 are written.
            EEQCmd(4) = Asc(Mid(txtNumSerial.Text, z + 1, 1))   'Placeholder
            EEQCmd(5) = 0   'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
        Next

        'Write Lot Number to EEPROM
        For z = 5 To 10
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z       'Placeholder
            ' The lot box needs at least 6 characters, for the same reason.
            EEQCmd(4) = Asc(Mid(txtNumLot.Text, z - 4, 1)) 'Placeholder
            EEQCmd(5) = 0   'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
        Next

        'Write Wafer Number to EEPROM
        For z = 11 To 14
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z       'Placeholder
            ' The wafer box needs at least 4 characters.
            EEQCmd(4) = Asc(Mid(txtNumWafer.Text, z - 10, 1))   'Placeholder
            EEQCmd(5) = 0   'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
        Next

        'Write regular defaults to OLED EEPROM
        For z = 15 To 72
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z       'Placeholder
            ' Addresses 15 to 72 take boxes 0 to 57. Hex2Dec of each box must give 0 to 255 to fit
            ' the Byte.
            EEQCmd(4) = Hex2Dec(txtBoxArray(z - 15).Text)   'Placeholder
            EEQCmd(5) = 0   'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
        Next

        'Write all gamma register to EEPROM
        For z = 74 To 89
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z       'Placeholder
            ' Addresses 74 to 89 are cleared to 0.
            EEQCmd(4) = 0       'Placeholder
            EEQCmd(5) = 0       'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
        Next

        'Write VGN default.
        For z = 90 To 105
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z       'Placeholder
            ' Addresses 90 to 105 are cleared to 0.
            EEQCmd(4) = 0       'Placeholder
            EEQCmd(5) = 0       'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
        Next
        'Write all green gamma register values to EEPROM
        i = 0
        ' Step 2 gives z = 106, 108 and so on up to 122, which is nine passes, so GreenGammaArray
        ' needs at least nine boxes.
        For z = 106 To 123 Step 2
            greengammaval = Hex2Dec(GreenGammaArray(i).Text)

            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z       'Placeholder
            ' Each value is sent high byte first, then low byte: &H1234 gives &H12, then &H34.
            ' Values above &HFFFF would overflow the Byte.
            EEQCmd(4) = greengammaval \ &H100   'Placeholder
            EEQCmd(5) = 0       'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While

            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H57    'W
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = z + 1   'Placeholder
            EEQCmd(4) = greengammaval And &HFF   'Placeholder
            EEQCmd(5) = 0       'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
            i = i + 1 'increment the color index for this color (R, G, B, etc)
        Next

        'Write Date (Month, day, year)
        EEQCmd(0) = &H43        'C
        EEQCmd(1) = &H57        'W
        EEQCmd(2) = &H31        'Address
        EEQCmd(3) = &H89        'Placeholder
        ' Month (1 to 12) and day (1 to 31) are sent as plain numbers.
        EEQCmd(4) = Month(Today)   'Placeholder
        EEQCmd(5) = 0           'Placeholder
        EEQCmd(6) = &H49        'I
        EEQCmd(7) = 10          'Line Feed
        EEQCmd(8) = 13          'Carriage Return

        RxString = ""
        SerialPort1.Write(EEQCmd, 0, 9)

        System.Threading.Thread.Sleep(1)
        Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Exit Sub
        End While

        EEQCmd(0) = &H43        'C
        EEQCmd(1) = &H57        'W
        EEQCmd(2) = &H31        'Address
        EEQCmd(3) = &H8A        'Placeholder
        EEQCmd(4) = DateAndTime.Day(Today) 'Placeholder
        EEQCmd(5) = 0           'Placeholder
        EEQCmd(6) = &H49        'I
        EEQCmd(7) = 10          'Line Feed
        EEQCmd(8) = 13          'Carriage Return

        RxString = ""
        SerialPort1.Write(EEQCmd, 0, 9)

        System.Threading.Thread.Sleep(1)
        Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Exit Sub
        End While

        EEQCmd(0) = &H43        'C
        EEQCmd(1) = &H57        'W
        EEQCmd(2) = &H31        'Address
        EEQCmd(3) = &H8B        'Placeholder
        ' The four-digit year is split into its first two and last two decimal digits. Each is
        ' converted from text to a number from 0 to 99.
        EEQCmd(4) = Strings.Left(Year(Today), 2)    'Placeholder
        EEQCmd(5) = 0           'Placeholder
        EEQCmd(6) = &H49        'I
        EEQCmd(7) = 10          'Line Feed
        EEQCmd(8) = 13          'Carriage Return

        RxString = ""
        SerialPort1.Write(EEQCmd, 0, 9)

        System.Threading.Thread.Sleep(1)
        Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Exit Sub
        End While

        EEQCmd(0) = &H43        'C
        EEQCmd(1) = &H57        'W
        EEQCmd(2) = &H31        'Address
        EEQCmd(3) = &H8C        'Placeholder
        EEQCmd(4) = Strings.Right(Year(Today), 2)    'Placeholder
        EEQCmd(5) = 0           'Placeholder
        EEQCmd(6) = &H49        'I
        EEQCmd(7) = 10          'Line Feed
        EEQCmd(8) = 13          'Carriage Return

        RxString = ""
        SerialPort1.Write(EEQCmd, 0, 9)

        System.Threading.Thread.Sleep(1)
        Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Exit Sub
        End While

        ' Two "Cq" commands close the sequence.
        For z = 0 To 1
            EEQCmd(0) = &H43    'C
            EEQCmd(1) = &H71    'q
            EEQCmd(2) = &H31    'Address
            EEQCmd(3) = 0   'Placeholder
            EEQCmd(4) = 0   'Placeholder
            EEQCmd(5) = 0   'Placeholder
            EEQCmd(6) = &H49    'I
            EEQCmd(7) = 10      'Line Feed
            EEQCmd(8) = 13      'Carriage Return

            RxString = ""
            SerialPort1.Write(EEQCmd, 0, 9)

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            _100msCounter = 0
            While Not RxString.Contains("0A 0D")
                Application.DoEvents()
                If _100msCounter > 2 Then Exit Sub
            End While
        Next
    End Sub

    ''' <summary>
    ''' Reads registers 0 to RegistersCount into txtBoxArray, which must have at least
    ''' RegistersCount + 1 boxes.
    ''' </summary>
    Private Sub btnReadRegisters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadRegisters.Click
        If IsProductSelected() = False Then Exit Sub

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        DisableBtns()

        ' Box 0 is cleared so the FF/FF/FF check and the revision parse see only this pass's
        ' value.
        txtBoxArray(0).Text = "" 'Flush Revision for proper detection

        For i As Integer = &H0 To RegistersCount
            If i = 0 Then
                ReadRegister(i) 'Perform the first pass requirement
                'Throw away the result of the first pass it will be usually incorrect
            End If
            ' Revision 4 devices stop after register 57, which is 58 registers in all.
            If Rev = 4 And i > 57 Then
                Exit For
            End If

            txtBoxArray(i).Text = ReadRegister(i)
            txtBoxChangeBackColor(i)

            If txtBoxArray(0).Text = "FF" And txtBoxArray(1).Text = "FF" And txtBoxArray(2).Text = "FF" Then
                MessageBox.Show("Serial communication or device Issue, Confirm a good device is plugged in, then Check cables")
                EnableBtns()
                Exit Sub
            End If

            System.Threading.Thread.Sleep(1)
            Application.DoEvents()

            If i = 0 Then
                ' Val reads only leading decimal digits: "04" gives 4 and "1A" gives 1. Rev keeps
                ' this value after the method ends.
                Rev = Val(txtBoxArray(0).Text)
            End If
        Next

        btnReadBRT_Click(Nothing, Nothing)

        EnableBtns()
    End Sub

    Private Sub btnWriteRegisters_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnWriteRegisters.Click
        If IsProductSelected() = False Then Exit Sub

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        DisableBtns()

        SerialPort1.DiscardOutBuffer() 'discard any existing data in output buffer

        For i As Integer = &H0 To RegistersCount
            If i = 0 Then
                Rev = Val(ReadRegister(0))
                Rev = Val(ReadRegister(0))   'i purposely call this twice to ensure a correct revision read
                ' Box 0 is replaced with the decimal text of Rev, so "04" becomes "4", which is
                ' padded back to "04" below.
                txtBoxArray(0).Text = Rev.ToString
            End If

            txtBoxArray(i).Text = UCase(txtBoxArray(i).Text) 'Better chance to ensure good entry
            ' Single-digit entries are padded, so "A" becomes "0A" before Hex2Dec.
            If Len(txtBoxArray(i).Text) = 1 Then txtBoxArray(i).Text = "0" & txtBoxArray(i).Text

            ' This check comes after the normalizing lines, so for revision 4 box 58 is uppercased
            ' and padded but not written.
            If Rev = 4 And i > 57 Then
                Exit For
            End If

            WriteRegister(i, Hex2Dec(txtBoxArray(i).Text))
            txtBoxChangeBackColor(i)
        Next

        EnableBtns()
    End Sub

    Private Sub btnEEPROMWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEEPROMWrite.Click
        If IsProductSelected() = False Then Exit Sub

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        DisableBtns()

        EEPROMWrite()

        System.Threading.Thread.Sleep(1)
        Application.DoEvents()

        EnableBtns()
    End Sub

    ''' <summary>
    ''' This is the timeout result shared by the read functions. It returns "FF" once _100msCounter
    ''' exceeds 2 and "00" otherwise. Either way it clears SerialTransmissionFlag, so the next read
    ''' is not refused.
    ''' </summary>
    Private Function CheckSerialResponseTime() As String
        ' a timeout occurred on serial response.
        If _100msCounter > 2 Then 'Wait for 100ms at least
            SerialTransmissionFlag = False
            Return "FF"
        End If
        SerialTransmissionFlag = False
        Return "00"
    End Function

    Private Function ReadRegister(ByVal RegAddr As Integer) As String
        Dim regdatatext As String

        Dim Mtxt(9) As Byte
        ' DoEvents in the wait loop below lets other button handlers run while a reply is pending.
        ' This flag makes such a nested call return "" instead of sending a second command into
        ' the same reply buffer.
        If SerialTransmissionFlag = True Then
            Return ""
        End If

        ' Mtxt(3) is a Byte, so an address outside 0 to 255 would throw on assignment. Rejecting
        ' it here, before the flag is set, keeps the flag from staying True.
        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        SerialTransmissionFlag = True

        ExpectedByteCount = 7   '1 Start Byte  --- 1 Command --- 1 Address --- 1 Packet Count --- 1 Data --- 2 CR LF
        Mtxt(0) = &H43  'C - Command: Read EEPROM
        Mtxt(1) = &H52  'R
        Mtxt(2) = &H30  'Command Byte
        Mtxt(3) = RegAddr  'Address to be read
        Mtxt(4) = 0     'Number of packets to be read
        Mtxt(5) = 0
        Mtxt(6) = &H49  ' I - terminate
        Mtxt(7) = 10    ' Line feed
        Mtxt(8) = 13    ' Carriage return

        ' RxString is emptied so that a terminator from an earlier reply cannot end this wait.
        RxString = ""
        SerialPort1.Write(Mtxt, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            ' On timeout the result comes from CheckSerialResponseTime, which always returns "FF"
            ' here and clears the flag. That "FF" is what the FF/FF/FF checks in the read loops
            ' detect.
            If _100msCounter > 2 Then 'Wait for 80ms at least
                Return CheckSerialResponseTime()
            End If
        End While

        Dim buffer(1) As Char 'Create a buffer to hold the value we need
        ' Each byte appears as two hex digits and a space, as the "0A 0D" terminator implies, so
        ' characters 6 and 7 are the third reply byte.
        buffer = RxString.ToCharArray(6, 2) 'Read the value out of the RxData

        regdatatext = New String(buffer) 'Set the value to a string

        SerialTransmissionFlag = False

        Return regdatatext
    End Function

    Private Function ReadFPGARegister(ByVal RegAddr As Integer) As String
        Dim regdatatext As String

        Dim Mtxt(9) As Byte
        If SerialTransmissionFlag = True Then
            Return ""
        End If

        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        SerialTransmissionFlag = True

        ExpectedByteCount = 7   '1 Start Byte  --- 1 Command --- 1 Address --- 1 Packet Count --- 1 Data --- 2 CR LF

        Mtxt(0) = &H43  'C - Command: Read EEPROM
        Mtxt(1) = &H47  'G
        Mtxt(2) = &H46  'F
        Mtxt(3) = RegAddr  'Address to be read
        Mtxt(4) = 0     'Number of packets to be read
        Mtxt(5) = 0
        Mtxt(6) = 0
        Mtxt(7) = 10    ' Line feed
        Mtxt(8) = 13    ' Carriage return

        RxString = ""
        SerialPort1.Write(Mtxt, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then Return CheckSerialResponseTime()
        End While

        Dim buffer(1) As Char 'Create a buffer to hold the value we need
        buffer = RxString.ToCharArray(6, 2) 'Read the value out of the RxData

        regdatatext = New String(buffer) 'Set the value to a string

        SerialTransmissionFlag = False

        Return regdatatext
    End Function

    Private Function ReadGammaRegister(ByVal RegAddr As Integer) As String
        Dim regval As String
        Dim regdatahex1 As String
        Dim regdatahex2 As String

        Dim Mtxt(9) As Byte
        If SerialTransmissionFlag = True Then
            Return ""
        End If

        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7   '1 Start Byte  --- 1 Command --- 1 Address --- 1 Packet Count --- 1 Data --- 2 CR LF

        Mtxt(0) = &H43  'C - Command: Read EEPROM
        Mtxt(1) = &H4E  'N
        Mtxt(2) = &H4F  'O
        Mtxt(3) = RegAddr  'Address to be read
        Mtxt(4) = 0     'Number of packets to be read
        Mtxt(5) = 0
        Mtxt(6) = 0
        Mtxt(7) = 10    ' Line feed
        Mtxt(8) = 13    ' Carriage return

        RxString = ""
        SerialPort1.Write(Mtxt, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then 'Wait for 80ms at least
                Return CheckSerialResponseTime()
            End If
        End While

        Dim buffer1(1) As Char 'Create a buffer to hold the value we need
        Dim buffer2(1) As Char 'Create a buffer to hold the value we need
        buffer1 = RxString.ToCharArray(6, 2) 'Read the value out of the RxData
        ' Characters 9 and 10 are the fourth reply byte.
        buffer2 = RxString.ToCharArray(9, 2) 'Read the value out of the RxData
        regdatahex1 = New String(buffer1) 'Set the value to a string
        regdatahex2 = New String(buffer2) 'Set the value to a string
        ' The third byte is the low byte and the fourth is the high byte. "34" and "12" give 52 +
        ' 18 * 256 = 4660, that is &H1234, which is returned as decimal text.
        regval = Hex2Dec(regdatahex1) + (Hex2Dec(regdatahex2) * 256)

        SerialTransmissionFlag = False

        Return regval
    End Function

    ' function implies Hex value argument.
    ' convert greeen gamma into decimal from Hex and return the result
    Private Function ReadColorGammaRegister(ByVal RegAddr As Integer, tbl As Integer) As String
        ' Same request and decoding as ReadGammaRegister, except that Mtxt(4) carries tbl, which
        ' must fit in a Byte.
        Dim regval As String
        Dim regdatahex1 As String
        Dim regdatahex2 As String

        Dim Mtxt(9) As Byte
        If SerialTransmissionFlag = True Then
            Return ""
        End If

        If RegAddr > 255 Or RegAddr < 0 Then
            Return ""
        End If

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7   '1 Start Byte  --- 1 Command --- 1 Address --- 1 Packet Count --- 1 Data --- 2 CR LF

        Mtxt(0) = &H43  'C - Command: Read EEPROM
        Mtxt(1) = &H4E  'N
        Mtxt(2) = &H4F  'O
        Mtxt(3) = RegAddr  'Address to be read
        Mtxt(4) = tbl   'table location 0 or 1
        Mtxt(5) = 0
        Mtxt(6) = 0
        Mtxt(7) = 10    ' Line feed
        Mtxt(8) = 13    ' Carriage return

        RxString = ""
        SerialPort1.Write(Mtxt, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then 'Wait for 80ms at least
                Return CheckSerialResponseTime()
            End If
        End While

        Dim buffer1(1) As Char 'Create a buffer to hold the value we need
        Dim buffer2(1) As Char 'Create a buffer to hold the value we need
        buffer1 = RxString.ToCharArray(6, 2) 'Read the value out of the RxData
        buffer2 = RxString.ToCharArray(9, 2) 'Read the value out of the RxData
        regdatahex1 = New String(buffer1) 'Set the value to a string
        regdatahex2 = New String(buffer2) 'Set the value to a string
        regval = Hex2Dec(regdatahex1) + (Hex2Dec(regdatahex2) * 256)

        SerialTransmissionFlag = False

        Return regval
    End Function

    Private Sub ReadSystemGamma()
        Dim regdatatext As String

        Dim Mtxt(9) As Byte   'command
        If SerialTransmissionFlag = True Then
            Exit Sub
        End If

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7   '1 Start Byte  --- 1 Command --- 1 Address --- 1 Packet Count --- 1 Data --- 2 CR LF

        Mtxt(0) = &H43  'C - Command: Read EEPROM
        Mtxt(1) = &H73  's
        Mtxt(2) = &H4F  'O
        Mtxt(3) = 0     'Address to be read
        Mtxt(4) = 0     'Number of packets to be read
        Mtxt(5) = 0
        Mtxt(6) = 0
        Mtxt(7) = 10    ' Line feed
        Mtxt(8) = 13    ' Carriage return

        RxString = ""
        SerialPort1.Write(Mtxt, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then 'Wait for 80ms at least
                SerialTransmissionFlag = False
                Exit Sub
            End If
        End While

        Dim buffer(1) As Char 'Create a buffer to hold the value we need
        buffer = RxString.ToCharArray(6, 2) 'Read the value out of the RxData

        regdatatext = New String(buffer) 'Set the value to a string
        ' The device value is the gamma times 100, so "DC" (220) shows as 2.2.
        txtSystemGamma.Text = Hex2Dec(regdatatext) / 100
        SerialTransmissionFlag = False
    End Sub

    Private Sub WriteSystemGamma()
        Dim regrequest As Integer

        Dim Mtxt(9) As Byte   'command
        If SerialTransmissionFlag = True Then
            Exit Sub
        End If

        ' This is the inverse of ReadSystemGamma: 2.2 becomes 220. Mtxt(4) is a Byte, so only
        ' entries from 0 to 2.55 are sent. Text that Val cannot read gives 0.
        regrequest = Val(txtSystemGamma.Text) * 100
        If regrequest > 255 Or regrequest < 0 Then Exit Sub

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7   '1 Start Byte  --- 1 Command --- 1 Address --- 1 Packet Count --- 1 Data --- 2 CR LF

        Mtxt(0) = &H43  'C - Command: Read EEPROM
        Mtxt(1) = &H6E  'n
        Mtxt(2) = &H4F  'O
        Mtxt(3) = 0     'Address to be read
        Mtxt(4) = regrequest     'New setting for the system gamma
        Mtxt(5) = 0
        Mtxt(6) = 0
        Mtxt(7) = 10    ' Line feed
        Mtxt(8) = 13    ' Carriage return

        RxString = ""
        SerialPort1.Write(Mtxt, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then 'Wait for 80ms at least
                SerialTransmissionFlag = False
                Exit Sub
            End If
        End While

        SerialTransmissionFlag = False
    End Sub

    Private Function ReadOLEDEEPROM(ByVal RegAddr As Integer) As String
        Dim regdatatext As String

        Dim Mtxt(9) As Byte
        If SerialTransmissionFlag = True Then
            Return ""
        End If

        If SerialPort1.IsOpen = False Then SerialPort1.Open()
        SerialTransmissionFlag = True
        ExpectedByteCount = 7   '1 Start Byte  --- 1 Command --- 1 Address --- 1 Packet Count --- 1 Data --- 2 CR LF

        Mtxt(0) = &H43  'C - Command: Read EEPROM
        Mtxt(1) = &H52  'R
        Mtxt(2) = &H31  'Command Byte
        ' There is no range check in this function, so RegAddr must stay within 0 to 255 to fit
        ' Mtxt(3). btnReadEEPROM passes 0 to 147.
        Mtxt(3) = RegAddr  'Address to be read
        Mtxt(4) = 0     'Number of packets to be read
        Mtxt(5) = 0
        Mtxt(6) = &H49  ' I - Wait until everything received
        Mtxt(7) = 10    ' Line feed
        Mtxt(8) = 13    ' Carriage return

        RxString = ""
        SerialPort1.Write(Mtxt, 0, 9)

        System.Windows.Forms.Application.DoEvents()

        _100msCounter = 0
        While Not RxString.Contains("0A 0D")
            Application.DoEvents()
            If _100msCounter > 2 Then 'Wait for 40ms at least
                Return CheckSerialResponseTime()
            End If
        End While

        Dim buffer(1) As Char 'Create a buffer to hold the value we need
        buffer = RxString.ToCharArray(6, 2) 'Read the value out of the RxData

        regdatatext = New String(buffer) 'Set the value to a string

        SerialTransmissionFlag = False

        Return regdatatext
    End Function

End Class
