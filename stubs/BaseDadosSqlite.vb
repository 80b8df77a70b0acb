' Stand-in for the product's SQL Server database: a DbProviderFactory, registered in Web.config,
' that hands the program's SQL on to SQLite through Mono.Data.Sqlite. It rewrites only the T-SQL
' forms that SQLite lacks: "Select Top n ..." becomes "Select ... Limit n", and the columns of
' "Update ... Set Tabela.Coluna=" lose their table name.
Imports System.Data
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Sqlite = Mono.Data.Sqlite

Public NotInheritable Class FabricaSqlite
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New FabricaSqlite

    Public Overrides Function CreateConnection() As DbConnection
        Return New Sqlite.SqliteConnection
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New ComandoSqlite
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        Return New Sqlite.SqliteParameter
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New Sqlite.SqliteDataAdapter
    End Function
End Class

' SqliteCommand is sealed: this command wraps one and rewrites its text.
Public NotInheritable Class ComandoSqlite
    Inherits DbCommand

    Private ReadOnly Interno As New Sqlite.SqliteCommand

    Public Shared Function Reescrever(ByVal strSQL As String) As String
        Dim Anterior As String = Nothing
        ' Select Top n entre parênteses, do mais interior para fora, e depois o da instrução.
        Do While Anterior <> strSQL
            Anterior = strSQL
            strSQL = Regex.Replace(strSQL, "\(\s*Select\s+Top\s+(\d+)\s+([^()]*)\)", "(Select $2 Limit $1)", RegexOptions.IgnoreCase)
        Loop
        strSQL = Regex.Replace(strSQL, "^\s*Select\s+Top\s+(\d+)\s+(.*)$", "Select $2 Limit $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Regex.IsMatch(strSQL, "^\s*Update\s", RegexOptions.IgnoreCase) Then
            strSQL = Regex.Replace(strSQL, "(\sSet\s+|,\s*)\w+\.(\w+\s*=)", "$1$2", RegexOptions.IgnoreCase)
        End If
        Return strSQL
    End Function

    Public Overrides Property CommandText As String
    Public Overrides Property CommandTimeout As Integer
        Get
            Return Interno.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            Interno.CommandTimeout = value
        End Set
    End Property
    Public Overrides Property CommandType As CommandType
        Get
            Return Interno.CommandType
        End Get
        Set(ByVal value As CommandType)
            Interno.CommandType = value
        End Set
    End Property
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource
    Protected Overrides Property DbConnection As DbConnection
        Get
            Return Interno.Connection
        End Get
        Set(ByVal value As DbConnection)
            Interno.Connection = value
        End Set
    End Property
    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Interno.Parameters
        End Get
    End Property
    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return Interno.Transaction
        End Get
        Set(ByVal value As DbTransaction)
            Interno.Transaction = value
        End Set
    End Property

    Private Function Preparado() As Sqlite.SqliteCommand
        ' The rewrite happens at each Prepare or execution, not when CommandText is set, so
        ' CommandText reads back the T-SQL the caller wrote while SQLite receives the rewritten
        ' text.
        Interno.CommandText = Reescrever(CommandText)
        Return Interno
    End Function

    Public Overrides Sub Cancel()
        Interno.Cancel()
    End Sub
    Public Overrides Sub Prepare()
        Preparado().Prepare()
    End Sub
    Protected Overrides Function CreateDbParameter() As DbParameter
        Return Interno.CreateParameter()
    End Function
    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Return Preparado().ExecuteReader(behavior)
    End Function
    Public Overrides Function ExecuteNonQuery() As Integer
        Return Preparado().ExecuteNonQuery()
    End Function
    Public Overrides Function ExecuteScalar() As Object
        Return Preparado().ExecuteScalar()
    End Function
End Class
