'' 로그: 프로그램 옆의 날짜별 파일(yyyyMMdd.log)에 시각과 함께 한 줄씩 덧붙인다.
'' 여러 세션 스레드가 함께 부르며, 로그 실패가 작업을 멈추지 않는다.
Module xLog
    Private ReadOnly m_oLock As New Object

    Public Sub Save_Log(ByVal sTitle As String, ByVal sText As String)
        AppendLine(sTitle & vbTab & sText)
    End Sub

    Public Sub Save_Log_Exception(ByVal ex As Exception, ByVal sText As String)
        AppendLine("Exception" & vbTab & sText & If(ex Is Nothing, "", vbTab & ex.Message))
    End Sub

    Public Sub Save_Log_SQL(ByVal sSQL As String, ByVal sTag As String)
        AppendLine("SQL[" & sTag & "]" & vbTab & sSQL)
    End Sub

    Public Sub Save_Log_Socket(ByVal sTag As String, ByVal sText As String)
        AppendLine(sTag & vbTab & sText)
    End Sub

    '' 오늘의 로그 파일
    Friend Function LogFile() As String
        Return IO.Path.Combine(AppContext.BaseDirectory, Format(Now, "yyyyMMdd") & ".log")
    End Function

    Private Sub AppendLine(ByVal sLine As String)
        Try
            SyncLock m_oLock
                IO.File.AppendAllText(LogFile(), Format(Now, "HH:mm:ss.fff") & vbTab & sLine & vbCrLf)
            End SyncLock
        Catch
        End Try
    End Sub
End Module
