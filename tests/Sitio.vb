Imports System.IO
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.Hosting
Imports System.Web.SessionState
Imports System.Web.UI
Imports Sqlite = Mono.Data.Sqlite

' A copy of the site in a new folder, with a new database made from App_Data/Cronos.sql and the
' test's own rows, run in its own ASP.NET application.
Public Class Sitio
    Public ReadOnly Pasta As String
    Public ReadOnly Anfitriao As Anfitriao

    Public Sub New(ByVal LinhasTeste As String)
        ' The site's source sits two folders above the test binaries; only top-level .aspx,
        ' .master and .config files and all of bin are copied.
        Dim Origem As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "src")

        ' A GUID-named temp folder per Sitio gives each test its own site and database file.
        Pasta = Path.Combine(Path.GetTempPath(), "cronos-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Pasta, "bin"))
        Directory.CreateDirectory(Path.Combine(Pasta, "App_Data"))
        For Each Ficheiro As String In Directory.GetFiles(Origem, "*.*")
            If Ficheiro.EndsWith(".aspx") Or Ficheiro.EndsWith(".master") Or Ficheiro.EndsWith(".config") Then
                File.Copy(Ficheiro, Path.Combine(Pasta, Path.GetFileName(Ficheiro)))
            End If
        Next
        For Each Ficheiro As String In Directory.GetFiles(Path.Combine(Origem, "bin"))
            File.Copy(Ficheiro, Path.Combine(Pasta, "bin", Path.GetFileName(Ficheiro)))
        Next
        ' Goes into the site's bin so the site's application domain can load Anfitriao.
        File.Copy(GetType(Sitio).Assembly.Location, Path.Combine(Pasta, "bin", "Tests.dll"))
        ' The schema script and the test's rows run as one script, creating App_Data/Cronos.db
        ' before the host starts, so the first request already sees them.
        Executar(File.ReadAllText(Path.Combine(Origem, "App_Data", "Cronos.sql")) & LinhasTeste)
        ' Starts an ASP.NET application rooted at the copied folder and returns an Anfitriao made
        ' in that application's domain, reached from the test by reference.
        Anfitriao = ApplicationHost.CreateApplicationHost(GetType(Anfitriao), "/", Pasta)
    End Sub

    ''' <summary>
    ''' Runs a script through Ler and drops its value.
    ''' </summary>
    Public Sub Executar(ByVal strSQL As String)
        Ler(strSQL)
    End Sub

    ''' <summary>
    ''' Opens a new connection to the site's database file on each call and returns the first column
    ''' of the first row read, or Nothing when no row comes back; a Count(*) arrives as a Long,
    ''' hence the 0L comparisons.
    ''' </summary>
    Public Function Ler(ByVal strSQL As String) As Object
        Using Ligacao As New Sqlite.SqliteConnection("Data Source=" & Path.Combine(Pasta, "App_Data", "Cronos.db"))
            Ligacao.Open()
            Using Comando As New Sqlite.SqliteCommand(strSQL, Ligacao)
                Using Leitor As Sqlite.SqliteDataReader = Comando.ExecuteReader()
                    Return If(Leitor.Read(), Leitor.GetValue(0), Nothing)
                End Using
            End Using
        End Using
    End Function
End Class

' Lives in the site's application domain: renders a page for a session that holds what the
' sign-in puts there.
Public Class Anfitriao
    Inherits MarshalByRefObject

    ''' <summary>
    ''' NovaSessao replaces the whole collection, so nothing stored during a previous session
    ''' survives it.
    ''' </summary>
    Private Itens As SessionStateItemCollection

    Public Sub NovaSessao(ByVal IDUtilizador As String, ByVal Aplicacao As String, ByVal NumeroEmpregado As String, ByVal Lingua As String)
        Itens = New SessionStateItemCollection
        Itens("IDUtilizador") = IDUtilizador
        Itens("Aplicacao") = Aplicacao
        Itens("NumeroEmpregado") = NumeroEmpregado
        Itens("Lingua") = Lingua
    End Sub

    Public Function Abrir(ByVal Pagina As String) As String
        Dim Saida As New StringWriter
        Dim Contexto As New HttpContext(New SimpleWorkerRequest(Pagina, "", Saida))

        ' Each request wraps the same Itens in a new session container, so values a page stores,
        ' such as the permission array, stay for the next page until NovaSessao.
        SessionStateUtility.AddHttpSessionStateToContext(Contexto, New HttpSessionStateContainer("teste", Itens, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        ' Set by hand because the site reads Session through HttpContext.Current, as getLogin and
        ' Traducao do.
        HttpContext.Current = Contexto
        ' The page is compiled from its virtual path and run directly, outside the HTTP pipeline
        ' and its modules.
        CType(BuildManager.CreateInstanceFromVirtualPath("~/" & Pagina, GetType(Page)), Page).ProcessRequest(Contexto)
        Contexto.Response.Flush()
        Return Saida.ToString()
    End Function

    ''' <summary>
    ''' Nothing gives the remote object an unlimited lease, so the Anfitriao held by the test stays
    ''' reachable between calls.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
