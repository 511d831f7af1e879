Imports Xunit

Public Class QueryTests
    <Fact>
    Sub AutoConnect777AnswersGoodAndLogs()
        ' No fresh database is needed, because 777 only answers "good" and logs the shop database
        ' name with the message text and "###" after it.
        Assert.Equal("good" & ETX, Ask(New CThreadTask(1), "777", 0, "hello777"))
        Assert.Contains("777자동연결" & vbTab & Global.ServerSocket2Cust.My.MySettings.Default.db_name & ";hello777###", TodaysLog())
    End Sub

    <Fact>
    Sub WebHostCheck001CountsRowsOnTheWebHostDatabase()
        ' The shop table is made on the web host database itself, the one command 001 queries.
        Exec("DROP TABLE IF EXISTS shop; CREATE TABLE shop (id INT); INSERT INTO shop VALUES (1)", WebHost)
        Dim oTask As New CThreadTask(1)
        ' A count above zero answers "s" and a count of zero "f", both followed by vbCr. A failing
        ' query answers "e" with no vbCr.
        Assert.Equal("s" & vbCr & ETX, Ask(oTask, "001", 0, "SELECT COUNT(*) AS cnt FROM shop"))
        Assert.Equal("f" & vbCr & ETX, Ask(oTask, "001", 0, "SELECT COUNT(*) AS cnt FROM shop WHERE id = 2"))
        Assert.Equal("e" & ETX, Ask(oTask, "001", 0, "SELECT COUNT(*) AS cnt FROM nowhere"))
    End Sub

    <Fact>
    Sub GeneralQuery002AnswersTheRows()
        Dim oTask = Fresh("INSERT INTO invn_real (ocode, scode, pcode, qnt) VALUES (1, 2, 'P1', 5)")
        ' The answer is "s" followed by each row's fields joined by tabs, each row ending in vbCr.
        ' An unknown column answers "e" and vbCr.
        Assert.Equal("s" & Row("P1", 100) & vbCr & Row("P1", 5) & vbCr & ETX, Ask(oTask, "002", 0, "SELECT pcode, qnt FROM invn_real ORDER BY scode"))
        Assert.Equal("e" & vbCr & ETX, Ask(oTask, "002", 0, "SELECT nothing FROM invn_real"))
    End Sub

    <Fact>
    Sub ModifyDelete005RunsTheStatement()
        Dim oTask = Fresh()
        Assert.Equal("s" & ETX, Ask(oTask, "005", 0, "UPDATE invn_real SET qnt = 7 WHERE pcode = 'P1'"))
        Assert.Equal("7", Rows("SELECT qnt FROM invn_real"))
        Ask(oTask, "005", 0, "UPDATE invn_real SET qnt = qnt + 1")
        Assert.Equal("8", Rows("SELECT qnt FROM invn_real"))
        ' A statement that fails answers "e".
        Assert.Equal("e" & ETX, Ask(oTask, "005", 0, "UPDATE nowhere SET qnt = 7"))
    End Sub

    <Fact>
    Sub EmptyMessageIsLoggedAndGetsNoAnswer()
        ' The log line carries the session and sequence numbers as [1:4242].
        Assert.Equal("", New CThreadTask(1).doParsing("", 4242))
        Assert.Contains("[1:4242] 0 byte Message Received", TodaysLog())
    End Sub

    <Fact>
    Sub HeaderWithoutItsFieldsAnswersF()
        ' A header with only two fields answers "f".
        Assert.Equal("f" & ETX, New CThreadTask(1).doParsing(Row("L", "U1"), 1))
    End Sub

    <Fact>
    Sub DBUpgradeVersion008AnswersTheSetting()
        Assert.Equal(Global.ServerSocket2Cust.My.MySettings.Default.db_upgrade_ver & ETX, Ask(New CThreadTask(1), "008", 0))
    End Sub
End Class
