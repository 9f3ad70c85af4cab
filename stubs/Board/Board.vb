' Stand-in for the OLED display controller board, a device that is not rebuilt. It opens the board
' end of the serial link, holds plain state, answers the frames frmMain sends in the form frmMain
' parses (../shared/BOARD.md), and prints one line a command: what it got, what it holds now.
Public Class Board

    Public Regs(255) As Byte
    Public Fpga(5) As Byte
    Public Gamma(2, 8) As Integer       'tables red, green, blue: nine 16-bit points each
    Public Lut(255) As Integer
    Public SystemGamma As Integer = 220
    Public A2D(7) As Integer
    Public Flash(&H1FFFF) As Byte
    Public Eeprom(255) As Byte
    Public EepromWritable As Boolean
    Public Bootloader As Boolean
    Public Silent As Boolean            'answers nothing, as a board that is not plugged in
    Public Erases As Integer
    Public Writes As Integer

    Private Port As SerialPort

    Public Sub New(ByVal PortName As String)
        Dim i As Integer
        For i = 0 To 255
            Regs(i) = i
        Next
        Regs(&H0) = &H4
        Regs(&H18) = &H90
        For i = 0 To 8
            Gamma(0, i) = (i + 1) * 110 + 1
            Gamma(1, i) = (i + 1) * 110 + 2
            Gamma(2, i) = (i + 1) * 110 + 3
        Next
        For i = 0 To 7
            A2D(i) = 300 + 100 * i
        Next
        For i = 0 To Flash.Length - 1
            Flash(i) = &HFF
        Next
        Text.Encoding.ASCII.GetBytes("A1B2CLT0042WF07").CopyTo(Eeprom, 0)
        For i = 0 To &H3F
            Eeprom(15 + i) = Regs(i)
        Next
        Port = New SerialPort(PortName, 9600, Parity.None, 8, StopBits.One)
    End Sub

    Public Sub Run()
        Dim b As Integer
        Port.Open()
        Do
            b = Port.ReadByte()
            If Silent Then Continue Do
            If Bootloader Then
                BootloaderByte(b)
            ElseIf b = &H43 Then
                Frame()
            ElseIf b = &H45 Then
                Bootloader = True
                Reply("A", "E: bootloader mode")
            End If
        Loop
    End Sub

    Private Function ReadBytes(ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim n As Integer = 0
        While n < Count
            n += Port.Read(Data, n, Count - n)
        End While
        Return Data
    End Function

    Private Sub Reply(ByVal Text As String, ByVal Line As String)
        Port.Write(Text)
        Console.WriteLine(Line)
    End Sub

    'Table index of a colour: 4 red, 2 green, 1 blue; 0 (ReadGammaRegister) is green
    Private Function Table(ByVal Colour As Integer) As Integer
        If Colour = 4 Then Return 0
        If Colour = 1 Then Return 2
        Return 1
    End Function

    'Frame: 43h, c1, c2, addr, d1, d2, d3, 0Ah, 0Dh. Reply: 43h, c1, b2, b3, 00h, 0Ah, 0Dh.
    Private Sub Frame()
        Dim f() As Byte = ReadBytes(8)
        Dim Cmd As String = Chr(f(0)) & Chr(f(1))
        Dim Addr As Integer = f(2)
        Dim b2 As Integer = 0
        Dim b3 As Integer = 0
        Dim Held As String
        Select Case Cmd
            Case "R0"
                b2 = Regs(Addr)
                Held = "register " & Addr.ToString("X2") & "h = " & b2.ToString("X2")
            Case "WO"
                Regs(Addr) = f(3)
                b3 = Regs(Addr)
                Held = "register " & Addr.ToString("X2") & "h := " & b3.ToString("X2")
            Case "GF"
                If Addr <= 5 Then b2 = Fpga(Addr)
                Held = "FPGA " & Addr & " = " & b2.ToString("X2")
            Case "HO"
                If Addr <= 5 Then Fpga(Addr) = f(3) : b2 = Fpga(Addr)
                Held = "FPGA " & Addr & " := " & b2.ToString("X2")
            Case "NO"
                b2 = Gamma(Table(f(3)), Addr Mod 9) And &HFF
                b3 = Gamma(Table(f(3)), Addr Mod 9) >> 8
                Held = "gamma table " & f(3) & " point " & Addr & " = " & Gamma(Table(f(3)), Addr Mod 9)
            Case "KO"
                Gamma(1, Addr Mod 9) = f(3) * 256 + f(4)
                Held = "green point " & Addr & " := " & Gamma(1, Addr Mod 9)
            Case "cO"
                Gamma(Table(f(5)), Addr Mod 9) = f(3) * 256 + f(4)
                Held = "gamma table " & f(5) & " point " & Addr & " := " & Gamma(Table(f(5)), Addr Mod 9)
            Case "U0"
                UpdateLut(1)
                Held = "LUT from green: " & String.Join(" ", Lut)
            Case "C0"
                UpdateLut(Table(Addr))
                Held = "LUT from table " & Addr & ": " & String.Join(" ", Lut)
            Case "VO"
                b2 = Lut(Addr) >> 8
                b3 = Lut(Addr) And &HFF
                Held = "LUT " & Addr & " = " & Lut(Addr)
            Case "sO"
                b2 = SystemGamma
                Held = "system gamma = " & SystemGamma
            Case "nO"
                SystemGamma = f(3)
                b2 = SystemGamma
                Held = "system gamma := " & SystemGamma
            Case "AO"
                b2 = A2D(Regs(&HE) And 7) >> 8
                b3 = A2D(Regs(&HE) And 7) And &HFF
                Held = "A2D channel " & (Regs(&HE) And 7) & " = " & A2D(Regs(&HE) And 7)
            Case "R1"
                b2 = Eeprom(Addr)
                Held = "EEPROM " & Addr & " = " & b2.ToString("X2")
            Case "p1"
                EepromWritable = True
                Held = "EEPROM writes allowed"
            Case "q1"
                EepromWritable = False
                Held = "EEPROM writes refused"
            Case "W1"
                If EepromWritable Then Eeprom(Addr) = f(3)
                b3 = Eeprom(Addr)
                Held = "EEPROM " & Addr & " := " & b3.ToString("X2")
            Case Else
                Held = "unknown command"
        End Select
        Port.Write(New Byte() {&H43, f(0), CByte(b2), CByte(b3), 0, &HA, &HD}, 0, 7)
        Console.WriteLine("C" & Cmd & " " & BitConverter.ToString(f, 2, 5) & ": " & Held)
    End Sub

    'Straight lines between the nine points, point k at entry 32 * k (point 8 at 255)
    Private Sub UpdateLut(ByVal t As Integer)
        Dim e, k, x0, x1 As Integer
        For e = 0 To 255
            k = Math.Min(e \ 32, 7)
            x0 = 32 * k
            x1 = Math.Min(32 * (k + 1), 255)
            Lut(e) = Gamma(t, k) + (Gamma(t, k + 1) - Gamma(t, k)) * (e - x0) \ (x1 - x0)
        Next
    End Sub

    Private Sub BootloaderByte(ByVal b As Integer)
        Dim Header() As Byte
        Dim Address As Integer
        If b = &H45 Then
            Reply("A", "E: bootloader mode")
        ElseIf b = &H43 Then
            Bootloader = False
            Console.WriteLine("C: command mode")
            Frame()
        ElseIf b = 0 Or b = 25 Then
            Header = ReadBytes(3)
            Address = Header(0) * 256 + Header(1)
            If b = 25 Then Address += &H10000
            ReadBytes(64).CopyTo(Flash, Address)
            Writes += 1
            Reply("K", "write 64 bytes at " & Address.ToString("X6") & ": " & BitConverter.ToString(Flash, Address, 64))
        ElseIf b = &H40 Then
            Header = ReadBytes(4)
            Address = Header(0) * 1024
            For i As Integer = Address To Address + 1023
                Flash(i) = &HFF
            Next
            Erases += 1
            Console.WriteLine("erase 1024 bytes at " & Address.ToString("X6"))
        Else
            Console.WriteLine("bootloader: byte " & b.ToString("X2") & " ignored")
        End If
    End Sub

End Class

Module Program
    Sub Main(ByVal args() As String)
        Dim b As New Board(args(0))
        b.Run()
    End Sub
End Module
