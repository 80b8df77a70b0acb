' Stand-in for the product's sign-in page (LoginPage.aspx), registered in Web.config at that path:
' it signs in whoever the request names, with no password, and opens Default.aspx.
Imports System.Web
Imports System.Web.SessionState

Public Class PaginaLogin
    Implements IHttpHandler, IRequiresSessionState

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Session.Clear()
        For Each Nome As String In New String() {"IDUtilizador", "Aplicacao", "NumeroEmpregado", "Lingua"}
            context.Session(Nome) = context.Request(Nome)
        Next
        context.Response.Redirect("Default.aspx")
    End Sub
End Class
