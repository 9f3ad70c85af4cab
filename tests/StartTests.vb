''' <summary>
''' Checks a start with WUXGA.txt deleted: the user name, 94 register labels from "00h: REV" to an
''' unnamed 5Dh, the LawnGreen product button, and panel box counts of 6, 8 and 27. It also checks
''' that the missing-defaults message comes before the port prompt, and built-in defaults such as 04
''' at 00h and 1B at 15h.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartShowsUserRegistersAndBuiltInDefaults()
        File.Delete(Path.Combine(Application.StartupPath, "WUXGA.txt"))
        Dim Form = Ui.Start()
        Dim Labels = Form.PanelRegisters.Controls.OfType(Of Label).ToList()
        Dim Boxes = Form.PanelRegisters.Controls.OfType(Of TextBox).ToList()
        Assert.Equal(Environment.UserName, Form.txtUserName.Text)
        Assert.Equal(94, Labels.Count)
        Assert.Equal("00h: REV", Labels(0).Text)
        Assert.Equal("5Dh: ", Labels(93).Text)
        Assert.Equal(Drawing.Color.LawnGreen, Form.btnProdWUXGA.BackColor)
        Assert.Equal(6, Form.PanelFPGA.Controls.OfType(Of TextBox).Count)
        Assert.Equal(8, Form.PanelVGN.Controls.OfType(Of TextBox).Count)
        Assert.Equal(27, Form.PanelGamma.Controls.OfType(Of TextBox).Count)
        Assert.StartsWith("Defaults file does not exist", Messages(0))
        Assert.Equal("Please select a Comm Port.", Messages(1))
        Assert.Equal("04", Boxes(0).Text)
        Assert.Equal("1B", Boxes(&H15).Text)
    End Sub

End Class
