''' <summary>
''' Checks the bootloader tab's Program and Erase buttons against Device's flash. Record builds
''' Intel HEX lines and HexFile writes them to the temp folder. Program selects TabPage3, sets the
''' dialog's file name and clicks the button, and Ui's dialog answerer types that name into the file
''' dialog and opens it. Results are judged from Device's flash and from its write and erase
''' counters taken before each click.
''' </summary>
Public Class BootLoaderTests

    'An Intel HEX record with its checksum
    Private Function Record(ByVal Address As Integer, ByVal Type As Integer, ByVal Data As Byte()) As String
        ' The count, the address's high and low byte and the record type come first, then the
        ' data; CByte needs the address to fit in 16 bits.
        Dim Bytes = {CByte(Data.Length), CByte(Address >> 8), CByte(Address And &HFF), CByte(Type)}.Concat(Data).ToArray()
        ' Mod binds tighter than minus, so this is 256 minus (sum Mod 256), taken Mod 256 again so
        ' that a zero sum gives 00. For example, the end record 00 00 00 01 sums to 1 and gets FF.
        Dim Sum = CByte((256 - Bytes.Sum(Function(b) CInt(b)) Mod 256) Mod 256)
        Return ":" & String.Concat(Bytes.Concat({Sum}).Select(Function(b) b.ToString("X2")))
    End Function

    Private Function HexFile(ByVal Name As String, ByVal ParamArray Lines As String()) As String
        Dim Filespec = Path.Combine(Path.GetTempPath(), Name & ".hex")
        File.WriteAllLines(Filespec, Lines)
        Return Filespec
    End Function

    'Spans two 64-byte packets; the 00h at 100h would be read as a header after a 65-byte packet
    Private ReadOnly Low As Byte() = Enumerable.Range(0, 32).Select(Function(i) CByte(i Mod 16)).ToArray()
    ''' <summary>
    ''' Written at 40h under an extended linear address of 0001h, so it must land at 10040h, while
    ''' 40h stays erased.
    ''' </summary>
    Private ReadOnly High As Byte() = {&HDE, &HAD, &HBE, &HEF}

    Private Sub Program(ByVal Form As frmMain, ByVal Filespec As String)
        Ui.Run(Sub()
                   Form.tabRegisters.SelectedTab = Form.TabPage3
                   Form.OpenFileDialog1.FileName = Filespec
               End Sub)
        Ui.Click(Form.Program)
    End Sub

    <Fact>
    Public Sub ProgramWritesTheHexFileThroughTheBootloader()
        Dim Form = Ui.StartOnPort()
        Dim Writes = Device.Writes
        Dim Filespec = HexFile("wuxgasw-program", Record(&HF0, 0, Low), Record(0, 4, {0, 1}), Record(&H40, 0, High), Record(0, 1, {}))
        Program(Form, Filespec)
        Assert.Equal(Filespec, Form.ProgramFileTextBox.Text)
        Assert.True(Device.Bootloader)
        ' The file takes three writes, Low arrives whole at F0h, and the byte after High stays
        ' FFh.
        Assert.Equal(Writes + 3, Device.Writes)
        Assert.Equal(Low, Device.Flash.Skip(&HF0).Take(32))
        Assert.Equal(High, Device.Flash.Skip(&H10040).Take(4))
        Assert.Equal(&HFF, Device.Flash(&H10044))
        Assert.Equal(&HFF, Device.Flash(&H40))
        Assert.EndsWith("Finished." & vbCrLf, Form.Msgs.Text)
    End Sub

    <Fact>
    Public Sub ProgramRefusesNoPortOtherFilesBadRecordsAndACancelledDialog()
        ' With no port chosen, Program only asks for one. A .txt file, a file with a line that is
        ' not a record, and a cancelled dialog must each stop before any write.
        Dim Form = Ui.Start()
        Program(Form, "")
        Assert.Equal("Select a Comm Port First.", Messages.Last())
        Form = Ui.StartOnPort()
        Dim Other = Path.Combine(Path.GetTempPath(), "firmware.txt")
        File.WriteAllText(Other, "")
        Program(Form, Other)
        Assert.Equal("Invalid file", Messages.Last())
        Dim Writes = Device.Writes
        Program(Form, HexFile("wuxgasw-bad", Record(&HC0, 0, Low), "not a record"))
        Assert.Contains("Error loading hex file", Messages)
        Ui.Answer = DialogResult.Cancel
        Program(Form, HexFile("wuxgasw-cancelled", Record(&HC0, 0, Low), Record(0, 1, {})))
        Assert.Equal(Writes, Device.Writes)
    End Sub

    <Fact>
    Public Sub HiddenEraseConnectsClearsTheFlashAndWritesTheBootloaderBack()
        Dim Form = Ui.StartOnPort()
        ' The zeroed bytes at C0h, 10000h and 1EFFFh must all read FFh again, after 124 erases and
        ' 2 writes that end in Write OK.
        Device.Bootloader = False
        Device.Flash(&HC0) = 0
        Device.Flash(&H10000) = 0
        Device.Flash(&H1EFFF) = 0
        Dim Erases = Device.Erases
        Dim Writes = Device.Writes
        Ui.Run(Sub()
                   Form.tabRegisters.SelectedTab = Form.TabPage3
                   Form.EraseBtn.Visible = True
               End Sub)
        Ui.Click(Form.EraseBtn)
        Assert.Equal(Erases + 124, Device.Erases)
        Assert.Equal(Writes + 2, Device.Writes)
        Assert.Equal(&HFF, Device.Flash(&HC0))
        Assert.Equal(&HFF, Device.Flash(&H10000))
        Assert.Equal(&HFF, Device.Flash(&H1EFFF))
        Assert.EndsWith("Write OK", Form.Msgs.Text)
    End Sub

End Class
