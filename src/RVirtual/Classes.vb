Imports System.Web
Imports RVirtual.DAL.OLEDB

Namespace RVirtual.Classes
    ' O utilizador da base de dados (tabela sisUtilizadores).
    Public Class login
        Public IDUtilizador As String = ""
        Public Nome As String = ""
        Public NumeroEmpregado As Long = 0

        ' Carrega o utilizador indicado, ou o da sessão quando IDUtilizador é "".
        Public Sub getLogin(ByVal IDUtilizador As String)
            Dim Dados As DataTable

            If IDUtilizador = "" Then IDUtilizador = HttpContext.Current.Session("IDUtilizador") & ""
            Dados = LigacaoFastOLEDB.FastExecReader("Select IdUtilizador, Nome, NumeroEmpregado From sisUtilizadores Where IdUtilizador=?", IDUtilizador)
            Me.IDUtilizador = ""
            Nome = ""
            NumeroEmpregado = 0
            If Dados.Rows.Count > 0 Then
                Me.IDUtilizador = Dados.Rows(0).Item("IdUtilizador") & ""
                Nome = Dados.Rows(0).Item("Nome") & ""
                NumeroEmpregado = Val(Dados.Rows(0).Item("NumeroEmpregado") & "")
            End If
        End Sub
    End Class

    Public Class Permissoes
        ' Verdadeiro quando um dos grupos do utilizador (o da sessão quando "") pode ler a opção.
        Public Function VerificaPermissao(ByVal Opcao As Integer, ByVal IDUtilizador As String) As Boolean
            If IDUtilizador = "" Then IDUtilizador = HttpContext.Current.Session("IDUtilizador") & ""
            Return LigacaoFastOLEDB.FastExecScalar("Select Count(*) From sisUtilizadoresGrupos INNER JOIN sisGruposPermissoes ON sisUtilizadoresGrupos.IdGrupo = sisGruposPermissoes.IdGrupo " & _
                                                   "Where sisUtilizadoresGrupos.IdUtilizador=? And sisGruposPermissoes.Opcao=? And sisGruposPermissoes.Ler<>0", IDUtilizador, Opcao) > 0
        End Function
    End Class
End Namespace
