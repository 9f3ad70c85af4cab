' Stand-in for SerialPort.DataReceived, which Mono never raises: compiled into the program only
' off Windows. From Load on, a background thread calls SerialPort1_DataReceived while bytes wait on
' the open port, as the event would.
Partial Public Class frmMain

    Private Sub StartDataReceivedPoll(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim Poll As New Threading.Thread(AddressOf PollDataReceived)
        Poll.IsBackground = True
        Poll.Start()
    End Sub

    Private Sub PollDataReceived()
        Do
            Try
                If SerialPort1.IsOpen AndAlso SerialPort1.BytesToRead > 0 Then
                    SerialPort1_DataReceived(SerialPort1, Nothing)
                End If
            Catch ex As Exception
                'the port was closed under the poll
            End Try
            Threading.Thread.Sleep(2)
        Loop
    End Sub

End Class
