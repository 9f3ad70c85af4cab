'OLED EEPROM, temperature calibration and A2D
Public Class BoardTests

    ''' <summary>
    ''' Register boxes in the panel's control order, so index i is box i; it is fetched again on
    ''' each call because every test starts a new form.
    ''' </summary>
    Private Function Boxes() As List(Of TextBox)
        Return Ui.Form.PanelRegisters.Controls.OfType(Of TextBox).ToList()
    End Function

    <Fact>
    Public Sub ReadEepromShowsSerialLotWaferAndDefaults()
        Dim Form = Ui.StartOnPort()
        ' Box i is loaded from EEPROM byte 15 + i, so byte 20 set to 5Ah must show in box 5. Byte
        ' 47 (box 32) must instead stay 00, turn yellow and be listed in Msgs with its address 47
        ' and byte 77.
        Device.Eeprom(15 + 5) = &H5A
        Device.Eeprom(15 + 32) = &H77
        Ui.Click(Form.btnReadEEPROM)
        ' The first 15 bytes are ASCII text: the serial is bytes 0–4, the lot is bytes 5–10 and
        ' the wafer is bytes 11–14.
        Assert.Equal(Text.Encoding.ASCII.GetString(Device.Eeprom, 0, 5), Form.txtNumSerial.Text)
        Assert.Equal(Text.Encoding.ASCII.GetString(Device.Eeprom, 5, 6), Form.txtNumLot.Text)
        Assert.Equal(Text.Encoding.ASCII.GetString(Device.Eeprom, 11, 4), Form.txtNumWafer.Text)
        Assert.Equal("5A", Boxes()(5).Text)
        Assert.Equal("00", Boxes()(32).Text)
        Assert.Equal(Drawing.Color.Yellow, Boxes()(32).BackColor)
        Assert.Contains("47 : " & DefaultRegNames(32) & " : 77", Form.Msgs.Text)
    End Sub

    <Fact>
    Public Sub HiddenEepromWriteIsWhatALaterReadShows()
        Dim Form = Ui.StartOnPort()
        Ui.Run(Sub()
                   Form.btnEEPROMWrite.Visible = True
                   ' The lowercase serial must read back as S9876. Gamma box 9, entered as 1234,
                   ' must land as bytes 12h and 34h at 106 and 107.
                   Form.txtNumSerial.Text = "s9876"
                   Form.txtNumLot.Text = "LOT123"
                   Form.txtNumWafer.Text = "W001"
                   Boxes()(55).Text = "3C"
                   Form.PanelGamma.Controls.OfType(Of TextBox).ToList()(9).Text = "1234"
               End Sub)
        Ui.Click(Form.btnEEPROMWrite)
        ' After the write the EEPROM must be back to not writable.
        Assert.False(Device.EepromWritable)
        Assert.Equal(&H12, Device.Eeprom(106))
        Assert.Equal(&H34, Device.Eeprom(107))
        ' Today's date goes to 89h–8Ch as month, day, century and year within the century, so 2031
        ' gives 20 and 31.
        Assert.Equal(Today.Month, Device.Eeprom(&H89))
        Assert.Equal(Today.Day, Device.Eeprom(&H8A))
        Assert.Equal(Today.Year \ 100, Device.Eeprom(&H8B))
        Assert.Equal(Today.Year Mod 100, Device.Eeprom(&H8C))
        ' Box 55 is cleared first, so the 3C seen after the read can only have come from the
        ' board.
        Ui.Run(Sub() Boxes()(55).Text = "")
        Ui.Click(Form.btnReadEEPROM)
        Assert.Equal("S9876", Form.txtNumSerial.Text)
        Assert.Equal("LOT123", Form.txtNumLot.Text)
        Assert.Equal("W001", Form.txtNumWafer.Text)
        Assert.Equal("3C", Boxes()(55).Text)
    End Sub

    <Fact>
    Public Sub EepromAndA2dGiveUpWithNothingAnswering()
        Dim Form = Ui.StartOnPort()
        Device.Silent = True
        Ui.Click(Form.btnReadEEPROM)
        Assert.StartsWith("Serial communication or device Issue", Messages.Last())
        Ui.Click(Form.A2DReadbtn)
        Ui.Run(Sub() Form.btnEEPROMWrite.Visible = True)
        Ui.Click(Form.btnEEPROMWrite)
        ' With no reply the write gives up and leaves its button enabled, and an A2D read still
        ' works once the board answers again.
        Assert.True(Form.btnEEPROMWrite.Enabled)
        Device.Silent = False
        Device.Regs(&HE) = 3
        Ui.Click(Form.A2DReadbtn)
        Assert.Equal(CStr(Device.A2D(3)), Form.A2Ddata.Text)
    End Sub

    <Fact>
    Public Sub CalibrateWritesTheOffsetFromTheEnteredTemperature()
        Dim Form = Ui.StartOnPort()
        ' An empty temperature is refused with a message.
        Ui.Run(Sub() Form.txtCalibrationTemperature.Text = "")
        Ui.Click(Form.CalibrateBtn)
        Assert.Equal("Enter the calibration temperature.", Messages.Last())
        Device.Regs(&H2) = &H2
        Device.Regs(&H18) = &H90
        Ui.Click(Form.btnReadRegisters)
        Ui.Run(Sub() Form.txtCalibrationTemperature.Text = "25")
        Ui.Click(Form.CalibrateBtn)
        ' With 18h at 90h and 25 entered, the offset lands in 16h and 17h as 0Ah and 10h, register
        ' 2 keeps its 2, and the temperature is shown again as 19.06.
        Assert.Equal(&HA, Device.Regs(&H16))
        Assert.Equal(&H10, Device.Regs(&H17))
        Assert.Equal(&H2, Device.Regs(&H2))
        Assert.Equal("19.06", Form.txtCurrentTemp.Text)
    End Sub

    <Fact>
    Public Sub TemperatureReadScalesRegister18h()
        Dim Form = Ui.StartOnPort()
        Device.Regs(&H18) = &H80
        Ui.Click(Form.cmdReadBtn)
        Assert.Equal("10.27", Form.txtCurrentTemp.Text)
    End Sub

    <Fact>
    Public Sub ReadA2dShowsTheChannelRegister0EhSelects()
        Dim Form = Ui.StartOnPort()
        Device.Regs(&HE) = 3
        Ui.Click(Form.A2DReadbtn)
        Assert.Equal(CStr(Device.A2D(3)), Form.A2Ddata.Text)
    End Sub

End Class
