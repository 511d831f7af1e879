Imports MySqlConnector
Imports Xunit

'' The tests share one database: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'' Each test starts on a fresh database (db/schema.sql) and sends its messages through doParsing, as the server does.
Module Db
    Public Const ETX As String = Chr(3)
    '' The connection strings as CThreadTask makes them (the web host's with the names that it gives).
    Public ReadOnly WebHost As String = New MySQLDriverCS.MySQLConnectionString("webhost.example", "webhost", "<DB_USER>", "<DB_PASSWORD>").AsString
    Private ReadOnly m_oSettings As Global.ServerSocket2Cust.My.MySettings = Global.ServerSocket2Cust.My.MySettings.Default
    Private ReadOnly m_sShop As String = New MySQLDriverCS.MySQLConnectionString(m_oSettings.db_host, m_oSettings.db_name, m_oSettings.db_user, m_oSettings.db_pwd).AsString

    '' The schema, user U1 (office 1), customer C1 and product P1 (both taxmode 1), 100 of P1 in store 1, then aSQL; a new session.
    Public Function Fresh(ParamArray aSQL() As String) As CThreadTask
        Exec(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "schema.sql")) &
             "INSERT INTO local_user VALUES ('U1', 1); INSERT INTO customer (code, taxmode) VALUES ('C1', 1);" &
             "INSERT INTO product_m (code, taxmode) VALUES ('P1', 1); INSERT INTO invn_real (ocode, scode, pcode, qnt) VALUES (1, 1, 'P1', 100);" &
             String.Join(";", aSQL))
        Return New CThreadTask(1)
    End Function

    Public Sub Exec(ByVal sSQL As String, Optional ByVal sConn As String = Nothing)
        Using oConn As New MySqlConnection(If(sConn, m_sShop))
            oConn.Open()
            Using oCmd As New MySqlCommand(sSQL, oConn)
                oCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    '' The query's rows: fields joined by |, rows by ;
    Public Function Rows(ByVal sSQL As String) As String
        Dim oRows As New List(Of String)
        Using oConn As New MySqlConnection(m_sShop)
            oConn.Open()
            Using oCmd As New MySqlCommand(sSQL, oConn), oDR = oCmd.ExecuteReader()
                Do While oDR.Read()
                    Dim aField(oDR.FieldCount - 1) As Object
                    oDR.GetValues(aField)
                    oRows.Add(String.Join("|", aField))
                Loop
            End Using
        End Using
        Return String.Join(";", oRows)
    End Function

    '' A PDA message: header (location L, user U1, command, n) and the data rows.
    Public Function Ask(ByVal oTask As CThreadTask, ByVal sCmd As String, ByVal n As Integer, ParamArray aRow() As String) As String
        Return oTask.doParsing(String.Join(vbCr, {Row("L", "U1", sCmd, n)}.Concat(aRow)), 1)
    End Function

    Public Function Row(ParamArray aField() As Object) As String
        Return String.Join(vbTab, aField)
    End Function

    '' A row of 003/103/203/303.
    Public Function Trade(ByVal dQnt As Double, ByVal dPrice As Double, Optional ByVal sCcode As String = "C1", Optional ByVal sPcode As String = "P1",
                          Optional ByVal dDC As Double = 0, Optional ByVal nSpec As Integer = 0, Optional ByVal sDealNo As String = "") As String
        Return Row(0, "Prod", "Std", 0, 0, dQnt, dPrice, 1, 0, sCcode, sPcode, dDC, 0, nSpec, "", 0, sDealNo)
    End Function

    '' A row of 004/104 (and of 204 with the order number after it).
    Public Function Order(ByVal dQnt As Double, ByVal dPrice As Double) As String
        Return Row(0, "Prod", "Std", 0, 0, dQnt, dPrice, "2026-12-01", "2026-12-05", "C1", "P1", 1, 0, 0)
    End Function

    Public Function TodaysLog() As String
        Return IO.File.ReadAllText(xLog.LogFile())
    End Function
End Module
