Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

'' 시작: port 설정으로 듣고, 접속마다 스레드 하나와 CThreadTask 하나로 메시지(Chr(3)로 끝남)마다 응답한다.
Module MainModule
    Public g_sDBUpGradeVer As String = My.Settings.db_upgrade_ver

    Sub Main()
        Dim oListener As New TcpListener(IPAddress.Any, CInt(My.Settings.port))
        Dim nSessionID As Long = 0
        oListener.Start()
        Do
            Dim oClient As TcpClient = oListener.AcceptTcpClient()
            nSessionID += 1
            Dim oTask As New CThreadTask(nSessionID)
            ' oClient and oTask are declared inside the loop, so each lambda captures its own pair
            ' and every connection keeps its own session number, counted from 1.
            Dim oThread As New Thread(Sub() Serve(oClient, oTask))
            ' A background thread does not keep the process alive, so session threads end with the
            ' process once the thread running Main ends, as in ServerTests.
            oThread.IsBackground = True
            oThread.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal oClient As TcpClient, ByVal oTask As CThreadTask)
        Dim aRead(4095) As Byte
        Dim oMessage As New List(Of Byte)
        Dim nSEQ As Long = 0
        Try
            Using oClient
                Dim oStream As NetworkStream = oClient.GetStream()
                Dim nRead As Integer = oStream.Read(aRead, 0, aRead.Length)
                ' Bytes are gathered until byte 3, and the bytes after the last 3 stay in oMessage
                ' for the next read. A message may therefore span reads, and one read may hold
                ' several. For a read of "ab", 3, "cd", doParsing gets "ab" with nSEQ 1, and "cd"
                ' waits for its terminator.
                Do While nRead > 0
                    For i = 0 To nRead - 1
                        If aRead(i) = 3 Then
                            nSEQ += 1
                            ' The terminator is not passed on. An empty answer (doParsing returns
                            ' "" for an empty message) writes nothing back.
                            Dim aAnswer() As Byte = Encoding.Default.GetBytes(oTask.doParsing(Encoding.Default.GetString(oMessage.ToArray()), nSEQ))
                            oStream.Write(aAnswer, 0, aAnswer.Length)
                            oMessage.Clear()
                        Else
                            oMessage.Add(aRead(i))
                        End If
                    Next
                    nRead = oStream.Read(aRead, 0, aRead.Length)
                Loop
            End Using
        Catch ex As Exception
            ' Any failure, a dropped client included, ends only this session. Using has already
            ' closed the client.
            xLog.Save_Log_Exception(ex, "Session")
        End Try
    End Sub
End Module
