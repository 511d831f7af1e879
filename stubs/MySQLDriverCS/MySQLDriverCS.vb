'' Stand-in for the MySQLDriverCS library, which no package registry serves.
'' Only what CThreadTask calls; the work is handed on to MySqlConnector.
'' A reader holds all its rows once ExecuteReader returns, so it can be read after its connection is closed.

Public Class MySQLConnectionString
    Private ReadOnly m_oBuilder As New MySqlConnector.MySqlConnectionStringBuilder

    Public Sub New(ByVal sHost As String, ByVal sDatabase As String, ByVal sUser As String, ByVal sPassword As String)
        m_oBuilder.Server = sHost
        m_oBuilder.Database = sDatabase
        m_oBuilder.UserID = sUser
        m_oBuilder.Password = sPassword
        m_oBuilder.ConvertZeroDateTime = True '' '0000-00-00' reads back as DateTime.MinValue
    End Sub

    Public ReadOnly Property AsString As String
        Get
            Return m_oBuilder.ConnectionString
        End Get
    End Property
End Class

Public Class MySQLConnection
    Friend ReadOnly Connection As MySqlConnector.MySqlConnection

    Public Sub New(ByVal sConnectionString As String)
        Connection = New MySqlConnector.MySqlConnection(sConnectionString)
    End Sub

    Public ReadOnly Property State As ConnectionState
        Get
            Return Connection.State
        End Get
    End Property

    Public Sub Open()
        Connection.Open()
    End Sub

    Public Sub Close()
        Connection.Close()
    End Sub
End Class

Public Class MySQLCommand
    Private ReadOnly m_oConn As MySQLConnection

    Public Property CommandText As String
    '' Values for the @names in CommandText.
    Public ReadOnly Property Parameters As New Dictionary(Of String, Object)

    Public Sub New(ByVal sSQL As String, ByVal oConn As MySQLConnection)
        CommandText = sSQL
        m_oConn = oConn
    End Sub

    Public Function ExecuteNonQuery() As Integer
        Using oCmd = NewCommand()
            Return oCmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function ExecuteReader() As MySQLDataReader
        Return ExecuteReader(CommandBehavior.Default)
    End Function

    Public Function ExecuteReader(ByVal eBehavior As CommandBehavior) As MySQLDataReader
        Dim oResult As New MySQLDataReader(If(eBehavior.HasFlag(CommandBehavior.CloseConnection), m_oConn, Nothing))
        Using oCmd = NewCommand()
            Using oDR = oCmd.ExecuteReader(eBehavior And Not CommandBehavior.CloseConnection)
                For i = 0 To oDR.FieldCount - 1
                    oResult.Names.Add(oDR.GetName(i))
                Next
                Do While oDR.Read()
                    Dim aRow(oDR.FieldCount - 1) As Object
                    oDR.GetValues(aRow)
                    oResult.Rows.Add(aRow)
                Loop
            End Using
        End Using
        Return oResult
    End Function

    Private Function NewCommand() As MySqlConnector.MySqlCommand
        Dim oCmd As New MySqlConnector.MySqlCommand(CommandText, m_oConn.Connection)
        For Each oParam In Parameters
            oCmd.Parameters.AddWithValue(oParam.Key, oParam.Value)
        Next
        Return oCmd
    End Function
End Class

Public Class MySQLDataReader
    Friend ReadOnly Names As New List(Of String)
    Friend ReadOnly Rows As New List(Of Object())
    Private ReadOnly m_oCloseConn As MySQLConnection
    Private m_nRow As Integer = -1

    Friend Sub New(ByVal oCloseConn As MySQLConnection)
        m_oCloseConn = oCloseConn
    End Sub

    Public ReadOnly Property FieldCount As Integer
        Get
            Return Names.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal nIndex As Integer) As Object
        Get
            If m_nRow < 0 OrElse m_nRow >= Rows.Count Then Throw New InvalidOperationException("No row to read.")
            Return Rows(m_nRow)(nIndex)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal sName As String) As Object
        Get
            Dim nIndex = Names.FindIndex(Function(s) String.Equals(s, sName, StringComparison.OrdinalIgnoreCase))
            If nIndex < 0 Then Throw New IndexOutOfRangeException("No column " & sName)
            Return Item(nIndex)
        End Get
    End Property

    Public Function Read() As Boolean
        m_nRow += 1
        Return m_nRow < Rows.Count
    End Function

    Public Sub Close()
        If m_oCloseConn IsNot Nothing Then m_oCloseConn.Close()
    End Sub
End Class
