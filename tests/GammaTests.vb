''' <summary>
''' Drives the gamma tab: the FPGA and VGN panels, the red, green and blue gamma tables, the LUT,
''' the system gamma, and hidden buttons that are made visible first. GammaTab starts a new form on
''' the port and selects TabPage2 before any click. Boxes returns the 27 gamma boxes in table order,
''' so point i of table t is box 9t + i, matching Device.Gamma(t, i). Each test sets or reads Device
''' directly around the clicks.
''' </summary>
Public Class GammaTests

    'Red, green and blue boxes, nine each
    Private Function Boxes() As List(Of TextBox)
        Return Ui.Form.PanelGamma.Controls.OfType(Of TextBox).ToList()
    End Function

    Private Function GammaTab() As frmMain
        Dim Form = Ui.StartOnPort()
        Ui.Run(Sub() Form.tabRegisters.SelectedTab = Form.TabPage2)
        Return Form
    End Function

    <Fact>
    Public Sub FpgaReadAndWriteTheSixRegisters()
        Dim Form = GammaTab()
        ' FPGA boxes 0 to 5 show Device.Fpga(0) to Device.Fpga(5) in hex.
        Dim FpgaBoxes = Form.PanelFPGA.Controls.OfType(Of TextBox).ToList()
        Device.Fpga(5) = &H3C
        Ui.Click(Form.btnFPGARead)
        Assert.Equal("3C", FpgaBoxes(5).Text)
        Ui.Run(Sub() FpgaBoxes(0).Text = "A5")
        Ui.Click(Form.btnFPGAWrite)
        Assert.Equal(&HA5, Device.Fpga(0))
        ' The write sends all six boxes, so box 5, which was read as 3C, goes back unchanged.
        Assert.Equal(&H3C, Device.Fpga(5))
    End Sub

    <Fact>
    Public Sub GammaTabGivesUpWithNothingAnswering()
        Dim Form = GammaTab()
        Device.Silent = True
        Ui.Click(Form.btnVGNRead)
        Ui.Click(Form.btnFPGARead)
        Ui.Click(Form.btnUpdateLUT)
        ' With nothing answering, each click must give up by itself: Update LUT leaves its button
        ' enabled, and the FPGA read works again once the board answers.
        Assert.True(Form.btnUpdateLUT.Enabled)
        Ui.Click(Form.WriteRedGamma)
        Device.Silent = False
        Device.Fpga(5) = &H3C
        Ui.Click(Form.btnFPGARead)
        Assert.Equal("3C", Form.PanelFPGA.Controls.OfType(Of TextBox).ToList()(5).Text)
    End Sub

    <Fact>
    Public Sub ReadVgnWithThePortGoneLeavesTheButtonsEnabled()
        Dim Form = GammaTab()
        Ui.Run(Sub()
                   ' Once the port is closed and renamed to a device that does not exist, the VGN
                   ' read throws, yet the FPGA read button must stay enabled.
                   Form.SerialPort1.Close()
                   Form.SerialPort1.PortName = "/dev/ttyUSB9"
               End Sub)
        Assert.ThrowsAny(Of Exception)(Sub() Ui.Click(Form.btnVGNRead))
        Assert.True(Form.btnFPGARead.Enabled)
    End Sub

    <Fact>
    Public Sub ReadVgnShowsTheEightChannels()
        Dim Form = GammaTab()
        Ui.Click(Form.btnVGNRead)
        ' The eight VGN boxes show A2D channels 0 to 7 in decimal.
        Assert.Equal(Enumerable.Range(0, 8).Select(Function(i) CStr(Device.A2D(i))), Form.PanelVGN.Controls.OfType(Of TextBox).Select(Function(b) b.Text))
    End Sub

    <Fact>
    Public Sub ReadRedGreenBlueShowEachTable()
        Dim Form = GammaTab()
        Ui.Click(Form.ReadRedGamma)
        Ui.Click(Form.ReadGreenGamma)
        Ui.Click(Form.ReadBlueGamma)
        For i = 0 To 8
            Assert.Equal(CStr(Device.Gamma(0, i)), Boxes()(i).Text)
            Assert.Equal(CStr(Device.Gamma(1, i)), Boxes()(9 + i).Text)
            Assert.Equal(CStr(Device.Gamma(2, i)), Boxes()(18 + i).Text)
        Next
    End Sub

    <Fact>
    Public Sub WriteRedGreenBlueSetEachTableThenItsLut()
        Dim Form = GammaTab()
        Ui.Run(Sub()
                   For i = 0 To 26
                       ' Box i gets 1000 − 9i, so the red points start at 1000, green at 919 and
                       ' blue at 838.
                       Boxes()(i).Text = CStr(1000 - i * 9)
                   Next
               End Sub)
        Ui.Click(Form.WriteRedGamma)
        ' Lut(32) follows the table just written: 991, red's point 1, after the red write, and
        ' 829, blue's point 1, after the blue write.
        Assert.Equal(1000 - 9, Device.Lut(32))
        Ui.Click(Form.WriteGreenGamma)
        Ui.Click(Form.WriteBlueGamma)
        For i = 0 To 8
            Assert.Equal(1000 - i * 9, Device.Gamma(0, i))
            Assert.Equal(1000 - (9 + i) * 9, Device.Gamma(1, i))
            Assert.Equal(1000 - (18 + i) * 9, Device.Gamma(2, i))
        Next
        Assert.Equal(1000 - 19 * 9, Device.Lut(32))
    End Sub

    <Fact>
    Public Sub UpdateLutRebuildsItFromTheGreenPoints()
        Dim Form = GammaTab()
        ' Update LUT must carry green's last point, Gamma(1, 8) at 1023, into Lut(255).
        Device.Gamma(1, 8) = 1023
        Device.Lut(255) = 0
        Ui.Click(Form.btnUpdateLUT)
        Assert.Equal(1023, Device.Lut(255))
        Assert.True(Form.btnUpdateLUT.Enabled)
    End Sub

    <Fact>
    Public Sub SetWritesTheSystemGammaThenUpdatesTheLut()
        Dim Form = GammaTab()
        Device.Lut(255) = 0
        Ui.Run(Sub() Form.txtSystemGamma.Text = "1.8")
        Ui.Click(Form.btnSetSystemGamma)
        ' 1.8 is stored in hundredths as 180 and the LUT is refreshed from green; 2.6 is refused
        ' and 180 stays.
        Assert.Equal(180, Device.SystemGamma)
        Assert.Equal(Device.Gamma(1, 8), Device.Lut(255))
        Ui.Run(Sub() Form.txtSystemGamma.Text = "2.6")
        Ui.Click(Form.btnSetSystemGamma)
        Assert.Equal(180, Device.SystemGamma)
    End Sub

    <Fact>
    Public Sub HiddenGammaReadAndWriteTheGreenPointsAndSystemGamma()
        Dim Form = GammaTab()
        ' The hidden read shows the green points and turns 220 into 2.2. The hidden write sends
        ' box 13, green point 4, back to the board.
        Device.SystemGamma = 220
        Ui.Run(Sub()
                   Form.btnGammaRead.Visible = True
                   Form.btnGammaWrite.Visible = True
               End Sub)
        Ui.Click(Form.btnGammaRead)
        Assert.Equal(CStr(Device.Gamma(1, 4)), Boxes()(9 + 4).Text)
        Assert.Equal("2.2", Form.txtSystemGamma.Text)
        Ui.Run(Sub() Boxes()(9 + 4).Text = "700")
        Ui.Click(Form.btnGammaWrite)
        Assert.Equal(700, Device.Gamma(1, 4))
    End Sub

    <Fact>
    Public Sub HiddenDefaultsFillTheGreenBoxesFromTheBuiltInLut()
        Dim Form = GammaTab()
        Ui.Run(Sub() Form.LoadDefaultGamma.Visible = True)
        Ui.Click(Form.LoadDefaultGamma)
        ' The built-in LUT must give these nine green points.
        Assert.Equal({"0", "11", "49", "119", "225", "367", "548", "769", "1023"}, Boxes().Skip(9).Take(9).Select(Function(b) b.Text))
    End Sub

    <Fact>
    Public Sub HiddenReadFullGammaButtonListsEveryAddress()
        Dim Form = GammaTab()
        Ui.Run(Sub() Form.btnReadFullGamma.Visible = True)
        Ui.Click(Form.btnReadFullGamma)
        Dim Lines = Form.txtSoftMesg.Text.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal(257, Lines.Length)
        Assert.Equal(CStr(Device.Lut(200)), Lines(200))
    End Sub

End Class
