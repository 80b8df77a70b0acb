Imports System.Web
Imports RVirtual.DAL.OLEDB

Namespace RVirtual
    ' O array das permissões do utilizador, guardado na sua sessão.
    Public Class Variaveis
        ''' <summary>
        ''' Nothing until DefinirArrOpcoesPermissoes has stored an array in the current session.
        ''' </summary>
        Public Shared Function LerArrOpcoesPermissoes() As String(,)
            Return HttpContext.Current.Session("ArrOpcoesPermissoes")
        End Function

        Public Shared Sub DefinirArrOpcoesPermissoes(ByVal arr As String(,))
            HttpContext.Current.Session("ArrOpcoesPermissoes") = arr
        End Sub
    End Class

    ' A língua da sessão e as traduções da tabela sisTraducoes (uma coluna por língua).
    Public Class Traducao
        Public Shared Function getLingua() As String
            Return HttpContext.Current.Session("Lingua")
        End Function

        Public Shared Function MensagemStr(ByVal Texto As String) As String
            Dim Lingua As String = getLingua() & ""
            Dim Dados As DataTable

            ' Portuguese is the source text, so with no language no query runs; otherwise the
            ' column named by the language, in the row whose Portugues equals the text, replaces
            ' it, e.g. "Ingles" turns "Configuração" into "Settings"; a missing row, column or
            ' empty value keeps the text.
            If Lingua = "" Or Lingua = "Portugues" Then Return Texto
            Dados = LigacaoFastOLEDB.FastExecReader("Select * From sisTraducoes Where Portugues=?", Texto)
            If Dados.Rows.Count > 0 AndAlso Dados.Columns.Contains(Lingua) AndAlso Dados.Rows(0).Item(Lingua) & "" <> "" Then
                Return Dados.Rows(0).Item(Lingua)
            End If
            Return Texto
        End Function
    End Class
End Namespace
