Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class ServerTests
    <Fact>
    Sub SubMainAnswersEachMessageOnOneConnection()
        ' Main never returns, so it runs on a background thread that is left listening when the
        ' test ends.
        Dim oThread As New Thread(AddressOf MainModule.Main) With {.IsBackground = True}
        oThread.Start()
        Dim oClient As New TcpClient
        ' The listener may not have started yet, so connecting is retried up to 50 times, 100 ms
        ' apart, about 5 seconds in all.
        For nTry = 1 To 50
            Try
                oClient.Connect("127.0.0.1", CInt(Global.ServerSocket2Cust.My.MySettings.Default.port))
                Exit For
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Using oClient
            Dim oStream = oClient.GetStream()
            ' Send adds the terminator and reads until the answer ends with it or the server
            ' closes. An answer may arrive over several reads.
            Dim Send = Function(sMessage As String) As String
                           ' The messages are plain ASCII, so these UTF-8 bytes read the same
                           ' under the server's Encoding.Default.
                           Dim aOut = Encoding.UTF8.GetBytes(sMessage & ETX)
                           oStream.Write(aOut, 0, aOut.Length)
                           Dim sAnswer = ""
                           Do Until sAnswer.EndsWith(ETX, StringComparison.Ordinal)
                               Dim aIn(4095) As Byte
                               Dim nRead = oStream.Read(aIn, 0, aIn.Length)
                               If nRead = 0 Then Exit Do
                               sAnswer &= Encoding.UTF8.GetString(aIn, 0, nRead)
                           Loop
                           Return sAnswer
                       End Function
            ' Both messages go over one connection. This checks that the server keeps serving
            ' after its first answer: 444 is expected to send its data row back.
            Assert.Equal("s" & ETX, Send(Row("U1", "user", "100", 0)))
            Assert.Equal(Row("A", "B") & ETX, Send(Row("U1", "user", "444", 0) & vbCr & Row("A", "B")))
        End Using
    End Sub
End Class
