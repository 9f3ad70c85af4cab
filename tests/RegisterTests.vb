''' <summary>
''' Covers the registers tab: choosing the port, the WUXGA product button, reading and writing the
''' register boxes, the two brightness sliders, and loading and storing the defaults file. Boxes
''' returns the register boxes, whose index is the register number. Filespec is WUXGA.txt in the
''' program folder; it is deleted in Finally so that later starts fall back to the built-in
''' defaults. Scroll raises a slider's Scroll event as a user drag would.
''' </summary>
Public Class RegisterTests

    Private Function Boxes() As List(Of TextBox)
        Return Ui.Form.PanelRegisters.Controls.OfType(Of TextBox).ToList()
    End Function

    Private ReadOnly Filespec As String = Path.Combine(Application.StartupPath, "WUXGA.txt")

    'A slider step to NewValue, as the user makes it
    Private Sub Scroll(ByVal Bar As ScrollBar, ByVal NewValue As Integer)
        ' OnScroll is protected, so it is reached by reflection; setting Value alone raises
        ' ValueChanged but not Scroll.
        Dim OnScroll = GetType(ScrollBar).GetMethod("OnScroll", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        OnScroll.Invoke(Bar, {New ScrollEventArgs(ScrollEventType.SmallIncrement, Bar.Value, NewValue)})
    End Sub

    <Fact>
    Public Sub ChoosingThePortShowsItAndEnablesTheButtons()
        Dim Form = Ui.Start()
        Assert.False(Form.btnReadRegisters.Enabled)
        ' Choosing the item is enough to show the port at 9600 baud and enable the buttons.
        Ui.Run(Sub() Form.cmbPort.SelectedItem = "/dev/ttyUSB0")
        Assert.Equal("/dev/ttyUSB0", Form.txtCurrentComPort.Text)
        Assert.Equal("9600", Form.txtCurrentBaudRate.Text)
        Assert.True(Form.btnReadRegisters.Enabled)
    End Sub

    <Fact>
    Public Sub WuxgaButtonSetsTheProductUpAgain()
        Dim Form = Ui.StartOnPort()
        Ui.Run(Sub() Boxes()(5).Text = "AA")
        Ui.Click(Form.btnProdWUXGA)
        ' The button puts box 5 back to its default 00, turns LawnGreen and fills the port list
        ' again.
        Assert.Equal("00", Boxes()(5).Text)
        Assert.Equal(Drawing.Color.LawnGreen, Form.btnProdWUXGA.BackColor)
        Assert.Contains("/dev/ttyUSB0", Form.cmbPort.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ReadShowsTheBoardRegistersUpTo39hThenBrightness()
        Dim Form = Ui.StartOnPort()
        Device.Regs(&H13) = &H40
        Device.Regs(&H39) = &H5A
        Device.Regs(&H3A) = &H6B
        Ui.Click(Form.btnReadRegisters)
        ' Only 00h–39h are loaded, so box 3Ah stays 00 although the board holds 6Bh. Register 13h
        ' at 40h shows in txtBRT1 as decimal 64.
        Assert.Equal("04", Boxes()(0).Text)
        Assert.Equal("5A", Boxes()(&H39).Text)
        Assert.Equal("00", Boxes()(&H3A).Text)
        Assert.Equal("64", Form.txtBRT1.Text)
    End Sub

    <Fact>
    Public Sub ReadAndSliderWithNothingAnsweringGiveUp()
        Dim Form = Ui.StartOnPort()
        Device.Silent = True
        Ui.Click(Form.btnReadRegisters)
        Assert.StartsWith("Serial communication or device Issue", Messages.Last())
        Assert.True(Form.btnReadRegisters.Enabled)
        ' A slider step that gets no reply must not block later reads; brightness is read again
        ' once the board answers.
        Ui.Run(Sub() Scroll(Form.scrlBRT1, 100))
        Device.Silent = False
        Device.Regs(&H13) = &H40
        Ui.Click(Form.btnReadBRT)
        Assert.Equal("64", Form.txtBRT1.Text)
    End Sub

    <Fact>
    Public Sub WriteLeavesTheBoxValuesOnTheBoardUpTo39h()
        Dim Form = Ui.StartOnPort()
        Device.Regs(&H3A) = &H3A
        Ui.Run(Sub()
                   ' A single hex digit is taken, so "a" becomes 0Ah. Box 3Ah is not written, so
                   ' the board keeps 3Ah.
                   Boxes()(5).Text = "a"
                   Boxes()(&H39).Text = "C3"
                   Boxes()(&H3A).Text = "C4"
               End Sub)
        Ui.Click(Form.btnWriteRegisters)
        Assert.Equal(&HA, Device.Regs(5))
        Assert.Equal(&HC3, Device.Regs(&H39))
        Assert.Equal(&H3A, Device.Regs(&H3A))
    End Sub

    <Fact>
    Public Sub ReadBrtMovesTheSlidersToRegisters13hAnd14h()
        Dim Form = Ui.StartOnPort()
        Device.Regs(&H13) = &H40
        Device.Regs(&H14) = &H22
        Ui.Click(Form.btnReadBRT)
        ' The sliders take the raw register values and the texts show decimal, so 22h shows as 34.
        ' C8h (200) is past the slider's reach: it stops at 127 while the text still shows 200.
        Assert.Equal(&H40, Form.scrlBRT1.Value)
        Assert.Equal(&H22, Form.scrlBRT2.Value)
        Assert.Equal("34", Form.txtBRT2.Text)
        Device.Regs(&H14) = &HC8
        Ui.Click(Form.btnReadBRT)
        Assert.Equal(127, Form.scrlBRT2.Value)
        Assert.Equal("200", Form.txtBRT2.Text)
    End Sub

    <Fact>
    Public Sub SliderStepsWriteRegisters13hAnd14hAndReadThemBack()
        Dim Form = Ui.StartOnPort()
        Ui.Run(Sub()
                   ' Each value is set one below first, so each Scroll is a one-step move to 100
                   ' and 50. The register box then shows hex (64 and 32) and txtBRT1 shows decimal
                   ' 100.
                   Form.scrlBRT1.Value = 99
                   Form.scrlBRT2.Value = 49
                   Scroll(Form.scrlBRT1, 100)
                   Scroll(Form.scrlBRT2, 50)
               End Sub)
        Assert.Equal(100, Device.Regs(&H13))
        Assert.Equal("64", Boxes()(&H13).Text)
        Assert.Equal("100", Form.txtBRT1.Text)
        Assert.Equal(50, Device.Regs(&H14))
        Assert.Equal("32", Boxes()(&H14).Text)
    End Sub

    <Fact>
    Public Sub LoadDefaultsReadsWuxgaTxtElseShowsTheBuiltInDefaults()
        Dim Form = Ui.StartOnPort()
        Try
            ' 94 lines from 01 to 5E, one per register box, so box 93 shows 5E. With the file
            ' gone, the message appears and the built-in defaults 04 and 00 return.
            File.WriteAllText(Filespec, String.Join(vbCrLf, Enumerable.Range(1, 94).Select(Function(i) i.ToString("X2"))) & vbCrLf)
            Ui.Click(Form.btnOpenFile)
            Assert.Equal("01", Boxes()(0).Text)
            Assert.Equal("5E", Boxes()(93).Text)
        Finally
            File.Delete(Filespec)
        End Try
        Ui.Click(Form.btnOpenFile)
        Assert.StartsWith("Defaults file does not exist", Messages.Last())
        Assert.Equal("04", Boxes()(0).Text)
        Assert.Equal("00", Boxes()(93).Text)
    End Sub

    <Fact>
    Public Sub StoreDefaultsWritesWuxgaTxtOnlyWhenAnsweredYes()
        Dim Form = Ui.StartOnPort()
        Try
            File.WriteAllText(Filespec, "kept")
            ' No must leave the file as it was. Yes writes 95 lines, register boxes first, holding
            ' box 0's 04 and the edited 7E of box 93; Trim allows padded lines.
            Ui.Answer = DialogResult.No
            Ui.Click(Form.btnWriteFile)
            Assert.Equal("kept", File.ReadAllText(Filespec))
            Ui.Answer = DialogResult.Yes
            Ui.Run(Sub()
                       Boxes()(93).Text = "7E"
                       Form.txtSoftMesg.Text = "note"
                   End Sub)
            Ui.Click(Form.btnWriteFile)
            Dim Lines = File.ReadAllLines(Filespec)
            Assert.Equal(95, Lines.Length)
            Assert.Equal("04", Lines(0).Trim())
            Assert.Equal("7E", Lines(93).Trim())
        Finally
            File.Delete(Filespec)
        End Try
    End Sub

End Class
