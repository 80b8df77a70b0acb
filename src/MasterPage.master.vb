' Builds the site menu once per page instance when the Menu1 control is still empty, and leaves it
' alone when the page is the help page. First it rewrites the menu definition and permission rows
' in the database. Then it loads the current user's read flags into a cached array and queries the
' menu options for the current application and language. Finally it adds one menu item per
' permitted option. The writes and the menu query share one shared lock, so concurrent requests
' build in turn. The loop that adds items works on the DataTable already in memory, and the user
' label at the end depends on getLogin having run first.
Imports System.Web
Imports System.Web.UI
Imports RVirtual.DAL.OLEDB

Partial Public Class MasterPage
    Inherits System.Web.UI.MasterPage

    ''' <summary>
    ''' Filled by getLogin("") at the start of the build. Its NumeroEmpregado and IDUtilizador are
    ''' read only at the end, to disable the password item and to show the user label.
    ''' </summary>
    Private login As New RVirtual.Classes.login
    ''' <summary>
    ''' Form of the item added at position 1, the second item added, or empty if fewer than two
    ''' items were added. It is public, so pages using this master can read it after Page_Load.
    ''' </summary>
    Public strFormEntrada As String = ""
    Public Timer As New System.Timers.Timer
    ''' <summary>
    ''' Shared, so one object serves every request in the application domain, and SyncLock on it
    ''' lets only one request at a time run the rebuild and the menu query.
    ''' </summary>
    Private Shared ReadOnly BloqueioMenus As New Object

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim Indice As Integer
        Dim IndicePermissao As Integer
        Dim id As Integer
        Dim strAux, strAuxPermissao As String
        Dim Permissoes As New RVirtual.Classes.Permissoes
        Dim Dados As New DataTable
        Dim DadosPermissoes As New DataTable
        Dim strSQL, Lingua, strAplicacao, strFormOpcao As String
        Dim VerificarPermi(0, 0) As String
        Dim BarraMenu, MenuFiltros, BarraMenuTodos, AusenciaPrevista As Integer
        Dim p As Long
        Dim n As Long
        Dim IndexLogin As Integer

        ' BarraMenu is the bar that options 418 and 421 to 427 are placed under. BarraMenuTodos is
        ' the bar for the Condominios options 500 to 510. Both values are also written into the
        ' SQL text below.
        BarraMenu = 18
        BarraMenuTodos = 19
        AusenciaPrevista = 5
        ' Parent.ToString returns the type name of the compiled page, so this matches only the
        ' help page, which gets no menu and has its user label hidden.
        If (Me.Parent.ToString = "ASP.ajuda_aspx") Then
            '11-02/2015
            RotuloUtilizadorActual.Visible = False

            '11-02/2015
        Else

            ' Items added to Menu1 are restored with the control on a postback, so a non-empty
            ' menu skips the whole rebuild, including every database write below.
            If Me.Menu1.Items.Count = 0 Then
                ' Must run before the end of the method, where login.NumeroEmpregado,
                ' login.IDUtilizador and login.Nome are read.
                login.getLogin("")

                ' Rows below are deleted and inserted again on every build. One request at a time
                ' runs them and reads the menu, so no request reads it half rebuilt.
                SyncLock BloqueioMenus
                ''Adicionar opções -Configuração, -Intervenções e -Ferramentas;
                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                        " values( 421, 'Configuração Geral', 'Configuração', 'ConfiguracaoGeral.aspx', 'Config2.png', 1, " & BarraMenu & ", 'CronosWeb', '', 0)"
                ' p takes the affected-row count. Most inserts below run on every build without
                ' looking at it, but the p > 0 tests further down depend on a repeated insert
                ' reporting zero rows rather than stopping the page.
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Each menu option needs three linked rows: text, form and icon in
                ' fixaOpcoesMenus; its bar, sub-bar, NumOrdem and Ocultar here; and a permission
                ' row whose OpcaoMenu points back to it. The menu query joins on the bar and
                ' sub-bar stored here, not on those stored in fixaOpcoesMenus.
                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenu & ", 1, 421, 15, 421, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' The Opcao value becomes the index into VerificarPermi in the final loop, so it
                ' must stay within the array bounds. When that array is built here it has indexes
                ' 0 to 250, and only Opcao values up to MenuFiltros (211) are filled in.
                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                        " Values(94, Null, " & BarraMenu & ", 421, '81', 'Configuração', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                        " values( 422, 'Intervenções', 'Intervenções', '~/Utentes/UtentesIntervencoes.aspx', 'Movimentos.png', 1, " & BarraMenu & ", 'CronosWeb', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenu & ", 1, 422, 16, 422, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                        " Values(96, 61, " & BarraMenu & ", 422, '82', 'Intervenções', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ''Alterar na tabela sisOpcoesPermissoes o campo OpcaoPai do registo Opcao=96 para 61 e o campo Ordem para 73;
                strSQL = "Update sisOpcoesPermissoes Set sisOpcoesPermissoes.OpcaoPai=61, sisOpcoesPermissoes.Ordem=73 Where sisOpcoesPermissoes.Opcao=96"
                ' Runs whether or not the insert above added a row, so a permission 96 that
                ' already existed also ends up with parent 61 and order 73.
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                        " values( 423, 'Ferramentas', 'Ferramentas', '~/Ferramentas\Requisicoes.aspx', 'Ferramentas.png', 1, " & BarraMenu & ", 'CronosWeb', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenu & ", 1, 423, 17, 423, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                        " Values(97, Null, " & BarraMenu & ", 423, '83', 'Ferramentas', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ''Adicionar clientes
                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                        " values( 424, 'Clientes', 'Clientes', '~/Clientes\Clientes.aspx', 'Clientes.png', 1, " & BarraMenu & ", 'CronosWeb', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenu & ", 1, 424, 18, 424, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                        " Values(99, Null, " & BarraMenu & ", 424, '84', 'Clientes', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                        " values( 425, 'Intervenções', 'Intervenções', '~/Clientes/ClientesIntervencoes.aspx', 'Movimentos.png', 1, " & BarraMenu & ", 'CronosWeb', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenu & ", 1, 425, 19, 425, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                        " Values(104, 99, " & BarraMenu & ", 425, '85', 'Intervenções', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Clears every placement on the Condominios bar, plus option 501 on bar 18, so the
                ' placements inserted below for bar 19 start from an empty bar.
                strSQL = "Delete From sisBarrasMenusSubOpcoes Where (BarraMenu=18 And OpcaoMenu=501) Or BarraMenu=19"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Changes only rows that still exist. The delete two statements below removes rows
                ' in the 500 to 510 range whose BarraMenu is 1, while the rows inserted afterwards
                ' carry BarraMenuTodos and so are not matched by it.
                strSQL = "Update fixaOpcoesMenus Set fixaOpcoesMenus.Aplicacao='Condominios' Where fixaOpcoesMenus.OpcaoMenu In(500,501,502,503)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Removes the bar 19 permission rows so that permissions 200 to 209 are inserted
                ' again below with their current descriptions and order.
                strSQL = "Delete From sisOpcoesPermissoes Where BarraMenu=19"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' The result of this delete goes into p but is overwritten by the next statement
                ' without being read.
                p = LigacaoFastOLEDB.FastExecNonQuery("Delete From fixaOpcoesMenus Where OpcaoMenu>=500 And OpcaoMenu<=510 And BarraMenu=1")

                ' The menu query inner-joins sisBarrasMenusSub on bar and sub-bar, so without this
                ' row for bar 19, sub-bar 1, none of the Condominios options would be listed.
                strSQL = "Insert into SisBarrasMenusSub(BarraMenu, SubBarraMenu, Descricao, CorFrom, CorTo, IconSize)" & _
                        " values( " & BarraMenuTodos & ", 1, 'Condominios', 0, 0, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                        " values( 500, 'Login', 'Login', 'LoginPage.aspx', 'Login.Png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                ' Login (500) gets no permission row. In the final loop its OpcaoPermissao is
                ' Null, and it is kept only because its short description is matched by name.
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                           " values( " & BarraMenuTodos & ", 1, 500, 1, 500, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 501, 'Movimentos', 'Movimentos', 'Condominios/Movimentos.aspx', 'Movimentos.png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 501, 2, 501, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)


                ' Permission 200 links to option 501 through OpcaoMenu. The menu query picks it up
                ' with its Top 1 subquery, and the user's Ler value for 200 then decides whether
                ' Movimentos is shown.
                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(200, Null, " & BarraMenuTodos & ", 501, '02', 'Movimentos', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 502, 'Relatórios', 'Relatórios', 'Condominios/RelatorioAnual.aspx', 'Totais2.png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 502, 3, 502, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(201, Null, " & BarraMenuTodos & ", 502, '03', 'Relatórios', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 503, 'Documentos', 'Documentos', 'Condominios/Documentos.aspx', 'Pdf.png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 503, 4, 503, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(202, Null, " & BarraMenuTodos & ", 503, '04', 'Documentos', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 504, 'Ocorrências', 'Ocorrências', 'Condominios/Ocorrencias.aspx', 'Ocorrencias.png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 504, 5, 504, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Permission 203 is granted to group 'Adm' further down, after the bar 19 rows
                ' have been deleted and inserted again.
                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(203, Null, " & BarraMenuTodos & ", 504, '05', 'Ocorrências', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 505, 'Mensagens', 'Mensagens', 'Condominios/Mensagens.aspx', 'Msg.png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 505, 6, 505, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(204, Null, " & BarraMenuTodos & ", 505, '06', 'Mensagens', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 506, 'Condóminos', 'Condóminos', 'Condominios/Condominos.aspx', 'Pessoal.Png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 506, 7, 506, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(205, Null, " & BarraMenuTodos & ", 506, '07', 'Condominios', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 507, 'Configuração Geral', 'Configuração', 'Condominios/ConfiguracaoGeral.aspx', 'Config2.png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 507, 8, 507, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(206, Null, " & BarraMenuTodos & ", 507, '08', 'Configuração', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                       " values( 510, 'Alterar palavra chave', 'Senha', 'PassWord.aspx', 'Chave.Png', " & BarraMenuTodos & ", 1, 'Condominios', '', 0)"
                ' Its form, PassWord.aspx, is matched by name in the final loop to record
                ' IndexLogin, which is the item that gets disabled for users without an employee
                ' number.
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenuTodos & ", 1, 510, 11, 510, 1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(209, Null, " & BarraMenuTodos & ", 510, '11', 'Senha', -1, -1, -1, -1, 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina)" & _
                        " values( 418, 'Obras', 'Obras', '~/Obras/Obras.aspx', 'Obras1.png', 1, " & BarraMenu & ", 'CronosWeb', 'Obras', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar)" & _
                        " values( " & BarraMenu & ", 1, 418, 3, 418, -1)"
                ' Ocultar is -1 here, unlike the 1 used for options 421 to 425 and 500 to 510. The
                ' value goes to the query's selected columns but is not read in this method.
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' A positive count means the placement of option 418 was just added, which is
                ' treated as the first setup. Only then is permission 71 moved to the top level
                ' and linked to 418, and group read and execute rights on 71 and 72 reset to 0.
                ' Later builds, where the insert adds nothing, keep any rights granted since.
                If p > 0 Then
                    strSQL = "Update sisOpcoesPermissoes Set OpcaoPai=Null, OpcaoMenu=418 where sisOpcoesPermissoes.Opcao=71"
                    p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                    strSQL = "Update sisGruposPermissoes Set Executar=0, Ler=0 Where sisGruposPermissoes.Opcao In(71,72)"
                    p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)
                End If

                ' Unlike the block above, this runs on every build, so permission 71 always stays
                ' linked to option 418 with Executar set to -1.
                strSQL = "Update sisOpcoesPermissoes Set Executar=-1, OpcaoMenu=418 where sisOpcoesPermissoes.Opcao=71"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' The query string travels with the form path into the menu item's address, so the
                ' page opens in its planned-absences mode.
                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina) values( 426, 'Ausências Prevista Dia Actual', 'Ausências', 'AusenciasDataActual.aspx?AusenciasPrevistas=-1', 'Ausencias1.png', 1, " & BarraMenu & ", 'CronosWeb', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar) values( " & BarraMenu & ", 1, 426, 1, 426, -1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(210, Null, " & BarraMenu & ", 426, '2', 'Ausências Previstas', -1, 0, 0, 0, 0)"
                ' A read-only permission: Ler is -1 and Alterar, Inserir and Apagar are 0. Only
                ' Ler decides visibility in this method.
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                'Menu de "Pedidos de Trabalho"
                strSQL = "Insert into fixaOpcoesMenus(OpcaoMenu, Descricao, DescricaoCurta,  Form, Icon, BarraMenu, SubBarraMenu,  Aplicacao, Modulo, LinhasPagina) values( 427, 'Pedidos de Trabalho', 'Pedidos Trab.', '~/Manutencao/PedidosTrabalho.aspx', 'PedidosTrabalho2.png', 1, " & BarraMenu & ", 'CronosWeb', '', 0)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into SisBarrasMenusSubOpcoes(BarraMenu, SubBarraMenu, OpcaoMenu, NumOrdem, sisOpcoesOpcao, Ocultar) values( " & BarraMenu & ", 1, 427, 2, 427, -1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                strSQL = "Insert into sisOpcoesPermissoes(Opcao, OpcaoPai, BarraMenu, OpcaoMenu, Ordem, Descricao, Executar, Ler, Alterar, Inserir, Apagar, Pessoal)" & _
                       " Values(211, Null, " & BarraMenu & ", 427, '2', 'Pedidos de Trabalho', -1, -1, -1, -1, -1, -1)"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Same first-setup pattern as for option 418: the group rights on 211 are reset
                ' only when the permission insert reports an added row.
                If p > 0 Then
                    strSQL = "Update sisGruposPermissoes Set Executar=0, Ler=0 Where sisGruposPermissoes.Opcao=211"
                    p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)
                End If

                'Usado em Condominios, para limitar o acesso apenas às primeiras X opções permissão 
                MenuFiltros = 211

                ' The address written here is compared literally in the final loop to open the
                ' item in a new window, so both strings must change together.
                strSQL = "Update fixaOpcoesMenus Set fixaOpcoesMenus.Form='https://ajuda.example/Cronos/Ajuda.aspx' Where fixaOpcoesMenus.OpcaoMenu=416"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Its result is not kept. The statement runs on every build, so the grant is
                ' attempted again each time.
                strSQL = "Insert Into sisGruposPermissoes(IdGrupo, Opcao, Executar, Ler) Values('Adm', 203, -1, -1)"
                LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                ' Rewrites every option pointing at the old export form so that it opens the new
                ' one.
                strSQL = "Update fixaOpcoesMenus Set fixaOpcoesMenus.Form='ExportacaoDados.aspx' Where fixaOpcoesMenus.Form='ExportacaoVenc.aspx'"
                p = LigacaoFastOLEDB.FastExecNonQuery(strSQL)

                Permissoes.VerificaPermissao(52, "")

                ' The session value picks both filters. "Web Obras" hides option 407. "Web
                ' Condominios" lists the Condominios rows, and any other value, including a
                ' missing one, lists the default application rows.
                strAplicacao = System.Web.HttpContext.Current.Session("Aplicacao")
                If strAplicacao = "Web Obras" Then
                    'web2 - 27/09/2016 - menu de Pontos nas Obras
                    strAuxPermissao = " And FixaOpcoesMenus.OpcaoMenu <> 407"
                Else
                    strAuxPermissao = ""
                End If

                If strAplicacao = "Web Condominios" Then
                    strAux = "FixaOpcoesMenus.Aplicacao='Condominios'"
                Else
                    strAux = "FixaOpcoesMenus.Aplicacao='CronosWeb'"
                End If

                ' A non-Nothing result is reused as is, so the database read below runs only until
                ' an array has been stored through DefinirArrOpcoesPermissoes.
                VerificarPermi = RVirtual.Variaveis.LerArrOpcoesPermissoes()
                If VerificarPermi Is Nothing Then
                    'Guarda no array as opções a que o utilizador tem permissão de ler
                    strSQL = "SELECT sisUtilizadoresGrupos.IdUtilizador, sisGruposPermissoes.Opcao, sisGruposPermissoes.Ler FROM " & _
                             "sisUtilizadoresGrupos INNER JOIN sisGruposPermissoes ON sisUtilizadoresGrupos.IdGrupo = sisGruposPermissoes.IdGrupo " & _
                             "WHERE IdUtilizador='" & Replace(System.Web.HttpContext.Current.Session("IDUtilizador") & "", "'", "''") & "'"
                    Dados = LigacaoFastOLEDB.FastExecReader(strSQL)

                    ' Column 1 holds the Ler flag at the index equal to the permission Opcao, and
                    ' column 0 is not filled here. If the user's groups return the same Opcao
                    ' twice, the row read last wins.
                    ReDim VerificarPermi(250, 1)
                    For IndicePermissao = 0 To Dados.Rows.Count - 1
                        ' Rows with Opcao above MenuFiltros are ignored. For example, 211 is
                        ' stored and 212 is not. A Null Ler is stored as 0, so it counts as denied
                        ' in the final loop.
                        If Dados.Rows(IndicePermissao).Item("Opcao") <= MenuFiltros Then
                            VerificarPermi(Dados.Rows(IndicePermissao).Item("Opcao"), 1) = IIf(Not IsDBNull(Dados.Rows(IndicePermissao).Item("Ler")), Dados.Rows(IndicePermissao).Item("Ler"), 0)
                        End If
                    Next
                    ' Empties the table before it is reused for the menu query below.
                    Dados.Clear()

                    RVirtual.Variaveis.DefinirArrOpcoesPermissoes(VerificarPermi)
                End If

                'Lingua do utilizador para ler os menus correspondentes
                Lingua = RVirtual.Traducao.getLingua() & ""
                ' The language name is appended to a column name. With "Portugues", the query
                ' reads DescricaoCurtaPortugues and falls back to DescricaoCurta where that column
                ' is Null, so a column must exist for each language returned.
                If Lingua = "" Then Lingua = "Portugues"
                ' Rows come out ordered by sub-bar and then NumOrdem, which is the order the items
                ' are added. The subquery takes the first permission whose OpcaoMenu matches the
                ' option, and options with no Form are left out.
                strSQL = "SELECT FixaOpcoesMenus.OpcaoMenu, sisBarrasMenusSub.SubBarraMenu, sisBarrasMenusSub.CorFrom, sisBarrasMenusSub.CorTo, sisBarrasMenusSub.IconSize, " & _
                         "FixaOpcoesMenus.Descricao, Case When FixaOpcoesMenus.DescricaoCurta" & Lingua & " Is Null Then FixaOpcoesMenus.DescricaoCurta Else DescricaoCurta" & Lingua & " End As DescricaoCurta, " & _
                         "FixaOpcoesMenus.Form, FixaOpcoesMenus.Icon, sisBarrasMenusSubOpcoes.NumOrdem, sisBarrasMenusSubOpcoes.Ocultar, " & _
                         "(Select Top 1 sisOpcoesPermissoes.Opcao From sisOpcoesPermissoes Where sisOpcoesPermissoes.OpcaoMenu=FixaOpcoesMenus.OpcaoMenu) As OpcaoPermissao " & _
                         "FROM sisBarrasMenusSub INNER JOIN (FixaOpcoesMenus INNER JOIN sisBarrasMenusSubOpcoes ON FixaOpcoesMenus.OpcaoMenu = sisBarrasMenusSubOpcoes.OpcaoMenu) ON (sisBarrasMenusSub.SubBarraMenu = sisBarrasMenusSubOpcoes.SubBarraMenu) AND (sisBarrasMenusSub.BarraMenu = sisBarrasMenusSubOpcoes.BarraMenu) " & _
                         "WHERE " & strAux & " And Not FixaOpcoesMenus.Form Is Null" & strAuxPermissao & " Order By sisBarrasMenusSub.SubBarraMenu, sisBarrasMenusSubOpcoes.NumOrdem"
                ' After this the lock is released. The loop below uses only the rows already read,
                ' apart from the two scalar lookups for ControloExtrasAnual.
                Dados = LigacaoFastOLEDB.FastExecReader(strSQL)
                End SyncLock

                'adicionar menus a Me.Menu1.Items
                Indice = 0
                ' n runs from 1 to the row count, so rows are read at n - 1. Indice counts only
                ' the items actually added, and because Menu1 was empty at the start,
                ' Menu1.Items(Indice) is always the item just added.
                For n = 1 To Dados.Rows.Count
                    Dim OpcaoPermissao As Integer

                    ' A Null permission becomes 0, which skips the read check in the test below.
                    If Not IsDBNull(Dados.Rows(n - 1).Item("OpcaoPermissao")) Then
                        OpcaoPermissao = Dados.Rows(n - 1).Item("OpcaoPermissao")
                    Else
                        OpcaoPermissao = 0
                    End If

                    '20/02/2017
                    If Dados.Rows(n - 1).Item("DescricaoCurta") = "_Ajuda" Or Dados.Rows(n - 1).Item("DescricaoCurta") = "Materiais" Then
                        ' Compared with the untranslated short description, so these two are
                        ' dropped in every language.
                        Continue For
                    End If
                    '20/02/2017

                    If OpcaoPermissao <> 0 And VerificarPermi(OpcaoPermissao, 1) = 0 Then
                        ' The user's Ler flag for this permission is 0, so no item is added. For
                        ' example, Movimentos (permission 200) with Ler 0 is hidden.
                        id = Dados.Rows(n - 1).Item("OpcaoMenu")
                    ElseIf (Not IsDBNull(Dados.Rows(n - 1).Item("OpcaoPermissao"))) Or (Dados.Rows(n - 1).Item("DescricaoCurta") = "Login" Or Dados.Rows(n - 1).Item("DescricaoCurta") = "Ajuda") Then

                        'TRATAMENTOS ESPECIAIS
                        strFormOpcao = Dados.Rows(n - 1).Item("Form")
                        ' Reached when the option has a permission that is not denied, or is Login
                        ' or Ajuda. Login, with a Null permission, comes here by name, while an
                        ' option with no permission row and another name is left out entirely.
                        If strFormOpcao = "ControloCentroCustoCategoria.aspx" Then 'centros de custo por categoria
                            strFormOpcao = "Controlo2CentroCustoCategoria.aspx"
                        End If

                        If strFormOpcao = "Pessoal.aspx" And strAplicacao = "Web Condominios" Then
                            strFormOpcao = "Condominios/Condominos.aspx"
                        End If

                        If strFormOpcao = "PontoObras.aspx" Then
                            strFormOpcao = "Obras/PontoObras.aspx"
                        End If

                        ' Looks up a form under option 51 stored for this employee, then one
                        ' stored for employee 0. Appending "" turns a Null result into an empty
                        ' string, which triggers the fallback and can leave the item with no
                        ' address.
                        If strFormOpcao = "ControloExtrasAnual.aspx" And System.Web.HttpContext.Current.Session("NumeroEmpregado") <> Nothing Then
                            strFormOpcao = LigacaoFastOLEDB.FastExecScalar("SELECT Top 1 OpcoesFiltrosLinhasValores.Form FROM OpcoesFiltrosLinhasValores INNER JOIN OpcoesFiltrosLinhas ON (OpcoesFiltrosLinhasValores.Contador = OpcoesFiltrosLinhas.Contador) AND (OpcoesFiltrosLinhasValores.Filtro = OpcoesFiltrosLinhas.Filtro) WHERE OpcoesFiltrosLinhas.Opcao = 51 And Not OpcoesFiltrosLinhasValores.Form Is Null And OpcoesFiltrosLinhasValores.NumeroEmpregado=" & System.Web.HttpContext.Current.Session("NumeroEmpregado")) & ""
                            If strFormOpcao = "" Then
                                strFormOpcao = LigacaoFastOLEDB.FastExecScalar("SELECT Top 1 OpcoesFiltrosLinhasValores.Form FROM OpcoesFiltrosLinhasValores INNER JOIN OpcoesFiltrosLinhas ON (OpcoesFiltrosLinhasValores.Contador = OpcoesFiltrosLinhas.Contador) AND (OpcoesFiltrosLinhasValores.Filtro = OpcoesFiltrosLinhas.Filtro) WHERE OpcoesFiltrosLinhas.Opcao = 51 And Not OpcoesFiltrosLinhasValores.Form Is Null And OpcoesFiltrosLinhasValores.NumeroEmpregado=0") & ""
                            End If
                        End If
                        ' The arguments are text, value, image URL and navigate URL. Every item
                        ' gets the value "1", and the text is the translated short description
                        ' preceded by a space.
                        Me.Menu1.Items.Add(New System.Web.UI.WebControls.MenuItem(" " & RVirtual.Traducao.MensagemStr(Dados.Rows(n - 1).Item("DescricaoCurta")), "1", "~/Imagens/" & Dados.Rows(n - 1).Item("Icon"), strFormOpcao))

                        'CronosOnLine - 28/02/2017
                        If strFormOpcao = "https://ajuda.example/Cronos/Ajuda.aspx" Then
                            Me.Menu1.Items(Indice).Target = "_blank"
                        End If

                        ' The tooltip uses the long description, translated in the same way as the
                        ' item text.
                        Me.Menu1.Items(Indice).ToolTip = RVirtual.Traducao.MensagemStr(Dados.Rows(n - 1).Item("Descricao"))

                        If strFormOpcao = "PassWord.aspx" Then
                            ' Stays 0 when there is no password item, so position 0 can never be
                            ' disabled by the check after the loop.
                            IndexLogin = Indice
                        End If

                        ' Position 1 is the second item added. If Login and Movimentos are the
                        ' first two rows and both are shown, strFormEntrada becomes
                        ' "Condominios/Movimentos.aspx".
                        If Indice = 1 Then
                            strFormEntrada = strFormOpcao
                        End If
                        Indice = Indice + 1
                    End If
                Next

                Dados.Clear()

                ' A login with no employee number keeps the password item visible but cannot use
                ' it.
                If login.NumeroEmpregado = 0 And Me.Menu1.Items.Count > 0 And IndexLogin > 0 Then
                    Me.Menu1.Items(IndexLogin).Enabled = False
                End If

                ' The label is filled only when the id loaded by getLogin matches the session's
                ' user id, so a mismatch leaves it as it was.
                If login.IDUtilizador <> "" And login.IDUtilizador = System.Web.HttpContext.Current.Session("IDUtilizador") Then
                    txtUtilizadorActual.Text = login.IDUtilizador & " - " & login.Nome
                End If
            End If
        End If
    End Sub
End Class
