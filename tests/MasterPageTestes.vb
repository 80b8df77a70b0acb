Imports Xunit

Public Class MasterPageTestes
    ''' <summary>
    ''' Two users in group 'G': '7' (Ana, employee 12) and '8' (Rui, employee 0); each test adds
    ''' group G's permission rows and menu rows on top of these.
    ''' </summary>
    Private Const Utilizadores As String = "Insert Into sisUtilizadores Values ('7', 'Ana', 12), ('8', 'Rui', 0);" & _
                                           "Insert Into sisUtilizadoresGrupos Values ('7', 'G'), ('8', 'G');"

    <Fact>
    Public Sub MenuMostraAsOpcoesQueOUtilizadorPodeLer()
        ' Option 201 has both flags at 0, so going by VerificaPermissao, which counts only rows
        ' with Ler<>0, G cannot read it, while it can read 200 and 209.
        Dim Site As New Sitio(Utilizadores & "Insert Into sisGruposPermissoes Values ('G', 200, -1, -1), ('G', 201, 0, 0), ('G', 209, -1, -1);")
        Dim Html As String

        ' Arguments are user, application, employee number and language, as the sign-in stores
        ' them in the session.
        Site.Anfitriao.NovaSessao("7", "Web Condominios", "12", Nothing)
        Html = Site.Anfitriao.Abrir("Default.aspx")
        Assert.Contains("href=""LoginPage.aspx""", Html)
        Assert.Contains("href=""Condominios/Movimentos.aspx""", Html)
        Assert.DoesNotContain("Condominios/RelatorioAnual.aspx", Html)
        ' The user label joins IDUtilizador and Nome from sisUtilizadores, here "7 - Ana".
        Assert.Contains(">7 - Ana</span>", Html)
        Assert.Contains("href=""PassWord.aspx""", Html)

        ' Páginas abertas ao mesmo tempo: nenhuma lê o menu enquanto outra o apaga e volta a inserir.
        Dim Paginas As New Concurrent.ConcurrentBag(Of String)
        ' Four threads each open the page 100 times on the same session, 400 pages in all; every
        ' page must still list Movimentos, so no request may read the menu while another clears
        ' and refills it.
        Dim Pedidos = Enumerable.Range(1, 4).Select(Function(i) New Threading.Thread(
            Sub()
                For j = 1 To 100
                    Paginas.Add(Site.Anfitriao.Abrir("Default.aspx"))
                Next
            End Sub)).ToList()
        Pedidos.ForEach(Sub(Pedido) Pedido.Start())
        Pedidos.ForEach(Sub(Pedido) Pedido.Join())
        Assert.All(Paginas, Sub(Pagina) Assert.Contains("href=""Condominios/Movimentos.aspx""", Pagina))

        ' User 8 has employee number 0: the change-password button is still rendered, but
        ' disabled, and no link to PassWord.aspx appears.
        Site.Anfitriao.NovaSessao("8", "Web Condominios", "0", Nothing)
        Html = Site.Anfitriao.Abrir("Default.aspx")
        Assert.Matches("title=""Alterar palavra chave""[^>]*disabled", Html)
        Assert.DoesNotContain("href=""PassWord.aspx""", Html)
    End Sub

    <Fact>
    Public Sub AjudaNaoMostraUtilizadorNemMenu()
        Dim Site As New Sitio(Utilizadores & "Insert Into sisGruposPermissoes Values ('G', 200, -1, -1);")
        Dim Html As String

        Site.Anfitriao.NovaSessao("7", "Web Condominios", "12", Nothing)
        Html = Site.Anfitriao.Abrir("ajuda.aspx")
        Assert.DoesNotContain("Utilizador:", Html)
        Assert.DoesNotContain("7 - Ana", Html)
        Assert.DoesNotContain("<li>", Html)
        ' The help page leaves fixaOpcoesMenus empty, so opening it never builds the menu.
        Assert.Equal(0L, Site.Ler("Select Count(*) From fixaOpcoesMenus"))
    End Sub

    <Fact>
    Public Sub AlteracoesUnicasEPermissoesGuardadasNaSessao()
        Dim Site As New Sitio(Utilizadores & "Insert Into sisGruposPermissoes Values ('G', 71, -1, -1), ('G', 72, -1, -1), ('G', 211, -1, -1), ('G', 200, -1, -1);")

        Site.Anfitriao.NovaSessao("7", "Web Condominios", "12", Nothing)
        Site.Anfitriao.Abrir("Default.aspx")
        ' The test inserted options 71, 72 and 211 with both flags at -1; after the first page
        ' they are 0, so building the menu rewrites these rows.
        Assert.Equal(0L, Site.Ler("Select Count(*) From sisGruposPermissoes Where Opcao In (71, 72, 211) And (Executar<>0 Or Ler<>0)"))

        ' Direitos dados depois da primeira construção do menu.
        Site.Executar("Update sisGruposPermissoes Set Ler=-1 Where Opcao In (71, 211); Insert Into sisGruposPermissoes Values ('G', 202, -1, -1);")
        ' The menu stays as first built for this session, so rights granted since do not show
        ' until a new session.
        Assert.DoesNotContain("Condominios/Documentos.aspx", Site.Anfitriao.Abrir("Default.aspx"))
        Site.Anfitriao.NovaSessao("7", "Web Condominios", "12", Nothing)
        Assert.Contains("Condominios/Documentos.aspx", Site.Anfitriao.Abrir("Default.aspx"))
        ' In the new session Documentos appears, and 71 and 211 keep Ler=-1, so the rows are not
        ' reset a second time.
        Assert.Equal(2L, Site.Ler("Select Count(*) From sisGruposPermissoes Where Opcao In (71, 211) And Ler=-1"))
    End Sub

    <Fact>
    Public Sub RegrasDaAplicacaoEDosForms()
        Dim Site As New Sitio(Utilizadores & _
            "Insert Into fixaOpcoesMenus (OpcaoMenu, Descricao, DescricaoCurta, Form, Icon, Aplicacao) Values (407, 'Pontos', 'Pontos', 'Pontos.aspx', 'Obras1.png', 'CronosWeb'), " & _
            "(430, 'Pessoal', 'Pessoal', 'Pessoal.aspx', 'Pessoal.Png', 'Condominios'), (431, 'Extras', 'Extras', 'ControloExtrasAnual.aspx', 'Totais2.png', 'CronosWeb'), " & _
            "(416, 'Ajuda', 'Ajuda', 'Ajuda.aspx', 'Login.Png', 'CronosWeb');" & _
            "Insert Into sisBarrasMenusSubOpcoes Values (18, 1, 407, 20, 407, 1), (18, 1, 430, 21, 430, 1), (18, 1, 431, 22, 431, 1), (18, 1, 416, 23, 416, 1);" & _
            "Insert Into sisOpcoesPermissoes (Opcao, BarraMenu, OpcaoMenu) Values (150, 18, 407), (151, 18, 430), (152, 18, 431);" & _
            "Insert Into sisGruposPermissoes Values ('G', 150, -1, -1), ('G', 151, -1, -1), ('G', 152, -1, -1), ('G', 94, -1, -1);" & _
            "Insert Into OpcoesFiltrosLinhas Values (1, 1, 51);" & _
            "Insert Into OpcoesFiltrosLinhasValores Values (1, 1, 12, 'ExtrasAna.aspx'), (1, 1, 0, 'ExtrasTodos.aspx');")
        Dim Html As String

        ' With no application in the session the general menu is served: ConfiguracaoGeral and the
        ' CronosWeb option Pontos, but no Condominios pages.
        Site.Anfitriao.NovaSessao("7", Nothing, "12", Nothing)
        Html = Site.Anfitriao.Abrir("Default.aspx")
        Assert.Contains("href=""ConfiguracaoGeral.aspx""", Html)
        Assert.Contains("href=""Pontos.aspx""", Html)
        ' Option 431's link comes from OpcoesFiltrosLinhasValores: employee 12 gets
        ' ExtrasAna.aspx, while the row keyed 0, ExtrasTodos.aspx, serves user 8 with employee 5.
        Assert.Contains("href=""ExtrasAna.aspx""", Html)
        ' The help option opens the external help site in a new tab; the pattern accepts target
        ' before or after href.
        Assert.Matches("<a [^>]*(target=""_blank""[^>]*href=""https://ajuda.example/Cronos/Ajuda.aspx""|href=""https://ajuda.example/Cronos/Ajuda.aspx""[^>]*target=""_blank"")", Html)
        Assert.DoesNotContain("Condominios/", Html)

        Site.Anfitriao.NovaSessao("8", "Web Obras", "5", Nothing)
        Html = Site.Anfitriao.Abrir("Default.aspx")
        ' Under Web Obras, Pontos is not offered, although group G, shared by both users, can read
        ' option 150.
        Assert.DoesNotContain("Pontos.aspx", Html)
        Assert.Contains("href=""ExtrasTodos.aspx""", Html)

        Site.Anfitriao.NovaSessao("7", "Web Condominios", "12", Nothing)
        Assert.Contains("href=""Condominios/Condominos.aspx""", Site.Anfitriao.Abrir("Default.aspx"))
    End Sub

    <Fact>
    Public Sub LinguaDoUtilizador()
        Dim Site As New Sitio(Utilizadores & _
            "Insert Into fixaOpcoesMenus (OpcaoMenu, Descricao, DescricaoCurta, DescricaoCurtaIngles, Form, Icon, Aplicacao) Values (432, 'Mapas', 'Mapas', 'Maps', 'Mapas.aspx', 'Pdf.png', 'CronosWeb');" & _
            "Insert Into sisBarrasMenusSubOpcoes Values (18, 1, 432, 20, 432, 1);" & _
            "Insert Into sisOpcoesPermissoes (Opcao, BarraMenu, OpcaoMenu) Values (153, 18, 432);" & _
            "Insert Into sisGruposPermissoes Values ('G', 153, -1, -1), ('G', 94, -1, -1);" & _
            "Insert Into sisTraducoes Values ('Configuração', 'Settings');")
        Dim Html As String

        Site.Anfitriao.NovaSessao("7", Nothing, "12", "Ingles")
        Html = Site.Anfitriao.Abrir("Default.aspx")
        Assert.Contains(" Maps</a>", Html)
        Assert.Contains(" Settings</a>", Html)

        ' User 99 has no row in sisUtilizadores, so getLogin leaves IDUtilizador and Nome as ""
        ' and the label is rendered empty.
        Site.Anfitriao.NovaSessao("99", Nothing, "12", "Ingles")
        Assert.Contains("<span id=""ctl00_txtUtilizadorActual""></span>", Site.Anfitriao.Abrir("Default.aspx"))
    End Sub
End Class
