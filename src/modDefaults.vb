Module modDefaults

    'Built-in default value (two hex digits) and name of each OLED register 00h..5Dh
    Public DefaultRegs(0 To 93) As String
    Public DefaultRegNames(0 To 93) As String

    'Default green gamma points in the text form SetLUT decodes
    Public DefaultLUT(0 To 8) As String

    'Bootloader image written back at addresses 0 and 64 after an erase
    Public Btldr(0 To 127) As Byte

    ''' <summary>
    ''' The value of hex text: "0A" gives 10, "FFFF" gives 65535. Empty text (a busy read) gives 0.
    ''' </summary>
    Public Function Hex2Dec(ByVal HexText As String) As Integer
        If Len(HexText) = 0 Then Return 0
        Return Convert.ToInt32(HexText, 16)
    End Function

    Public Sub ClearDefaultRegValues()
        Dim i As Integer
        For i = 0 To 93
            DefaultRegs(i) = "00"
        Next i
    End Sub

    Public Sub SetDefaultRegisterValues(ByVal DUT As String)
        ClearDefaultRegValues()
        DefaultRegs(&H0) = "04"     'Revision 4
        DefaultRegs(&H15) = "1B"    'Temperature registers as CalibrateBtn sets them
        DefaultRegs(&H16) = "00"
        DefaultRegs(&H17) = "10"
    End Sub

    Public Sub SetDefaultRegistersNames(ByVal DUT As String)
        Dim i As Integer
        For i = 0 To 93
            DefaultRegNames(i) = ""
        Next i
        DefaultRegNames(&H0) = "REV"
        DefaultRegNames(&HE) = "VGNSEL"
        DefaultRegNames(&H13) = "IDRF"
        DefaultRegNames(&H14) = "DIMCTL"
        'Temperature registers 15h..18h (offset at 16h, raw reading at 18h); the labels from 16h on
        'stand beside the first column of boxes, so a name there would cover them
        DefaultRegNames(&H15) = "TEMP"
    End Sub

    ''' <summary>
    ''' A 2.2 gamma curve over 0..1023 at LUT entries 0, 32 .. 224 and 255.
    ''' </summary>
    Public Sub SetDefaultLUT(ByVal DUT As Object)
        DefaultLUT(0) = "0"
        DefaultLUT(1) = "B"
        DefaultLUT(2) = "31"
        DefaultLUT(3) = "77"
        DefaultLUT(4) = "E1"
        DefaultLUT(5) = "16F"
        DefaultLUT(6) = "224"
        DefaultLUT(7) = "301"
        DefaultLUT(8) = "3FF"
    End Sub

    Public Sub OpenDefaultsFile(ByVal Filespec As String, ByRef Filecontents As String)
        Filecontents = IO.File.ReadAllText(Filespec)
    End Sub

    Public Sub SaveDefaultsFile(ByVal Filespec As String, ByVal Filecontents As String)
        IO.File.WriteAllText(Filespec, Filecontents)
    End Sub

    ''' <summary>
    ''' The maker's bootloader image cannot be had: this fills Btldr with a blank placeholder of
    ''' FFh, the erased-flash value.
    ''' </summary>
    Public Sub SetEEPROMbtldr()
        Dim i As Integer
        For i = 0 To 127
            Btldr(i) = &HFF
        Next i
    End Sub

End Module
