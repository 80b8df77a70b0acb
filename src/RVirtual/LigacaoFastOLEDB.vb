Imports System.Data.Common
Imports System.Configuration

Namespace RVirtual.DAL.OLEDB
    ' Ligação rápida à base de dados: o connection string "Cronos" do Web.config e o seu providerName
    ' dizem que DbProviderFactory a serve. Os valores passam como parâmetros posicionais "?".
    Public Class LigacaoFastOLEDB

        ''' <summary>
        ''' Resolved again on every call from the providerName of the "Cronos" connection string, so
        ''' Web.config alone chooses the provider behind every connection, command and adapter here.
        ''' </summary>
        Private Shared Function Fabrica() As DbProviderFactory
            Return DbProviderFactories.GetFactory(ConfigurationManager.ConnectionStrings("Cronos").ProviderName)
        End Function

        ''' <summary>
        ''' Builds the command on a new connection and adds one unnamed parameter per value, in
        ''' order, so the values must follow the order of the "?" marks in the text; the connection
        ''' comes back open and each caller closes it in Finally.
        ''' </summary>
        Private Shared Function CriarComando(ByVal strSQL As String, ByVal Valores() As Object) As DbCommand
            Dim Ligacao As DbConnection = Fabrica.CreateConnection()
            Dim Comando As DbCommand = Fabrica.CreateCommand()
            Dim Parametro As DbParameter

            Ligacao.ConnectionString = ConfigurationManager.ConnectionStrings("Cronos").ConnectionString
            Comando.Connection = Ligacao
            Comando.CommandText = strSQL
            For Each Valor As Object In Valores
                Parametro = Comando.CreateParameter()
                Parametro.Value = Valor
                Comando.Parameters.Add(Parametro)
            Next
            Ligacao.Open()
            Return Comando
        End Function

        ' Devolve as linhas afectadas, ou 0 quando a instrução falha (um registo que já existe).
        Public Shared Function FastExecNonQuery(ByVal strSQL As String, ByVal ParamArray Valores() As Object) As Long
            ' Stays Nothing until CriarComando returns, so Finally closes only a connection that
            ' exists; any DbException, whether on opening or on executing, gives 0, the same as a
            ' statement that touches no rows.
            Dim Comando As DbCommand = Nothing
            Try
                Comando = CriarComando(strSQL, Valores)
                Return Comando.ExecuteNonQuery()
            Catch ex As DbException
                Return 0
            Finally
                If Comando IsNot Nothing Then Comando.Connection.Close()
            End Try
        End Function

        Public Shared Function FastExecReader(ByVal strSQL As String, ByVal ParamArray Valores() As Object) As DataTable
            Dim Dados As New DataTable
            Dim Adaptador As DbDataAdapter = Fabrica.CreateDataAdapter()
            Adaptador.SelectCommand = CriarComando(strSQL, Valores)
            Try
                ' The connection is already open, so Fill leaves it open (a DbDataAdapter closes
                ' only connections it opened itself) and Finally closes it, even when Fill throws;
                ' no matching rows gives an empty table, not Nothing.
                Adaptador.Fill(Dados)
            Finally
                Adaptador.SelectCommand.Connection.Close()
            End Try
            Return Dados
        End Function

        Public Shared Function FastExecScalar(ByVal strSQL As String, ByVal ParamArray Valores() As Object) As Object
            Dim Comando As DbCommand = CriarComando(strSQL, Valores)
            Try
                ' Nothing when the query returns no row; a Count(*) always returns one.
                Return Comando.ExecuteScalar()
            Finally
                Comando.Connection.Close()
            End Try
        End Function
    End Class
End Namespace
