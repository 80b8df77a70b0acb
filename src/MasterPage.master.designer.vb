Option Strict On
Option Explicit On

Partial Public Class MasterPage

    '''<summary>
    '''Controle Menu1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Menu1 As Global.System.Web.UI.WebControls.Menu

    '''<summary>
    '''Controle ContentPlaceHolder1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents ContentPlaceHolder1 As Global.System.Web.UI.WebControls.ContentPlaceHolder

    '''<summary>
    '''Controle RotuloUtilizadorActual.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents RotuloUtilizadorActual As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle txtUtilizadorActual.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents txtUtilizadorActual As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle Label3.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle Label2.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Controle pnlCronos.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents pnlCronos As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''Controle form1.
    '''</summary>
    '''<remarks>
    '''Campo gerado automaticamente.
    '''Modificar a declaração do campo movendo a declaração do designer de arquivo de código para o arquivo code-behind.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''Propriedade de Profile forçada.
    '''</summary>
    '''<remarks>
    '''A tipagem forte da classe Profile é fornecida pela propriedade de Profile gerada automaticamente.
    '''</remarks>
    Protected Shadows ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''Propriedade de ApplicationInstance forçada.
    '''</summary>
    '''<remarks>
    '''A convenção de tipagem forte de ApplicationInstance é fornecida pela propriedade de ApplicationInstance gerada automaticamente.
    '''</remarks>
    Protected Shadows ReadOnly Property ApplicationInstance() As Global.System.Web.HttpApplication
        Get
            Return CType(Me.Context.ApplicationInstance, Global.System.Web.HttpApplication)
        End Get
    End Property
End Class
