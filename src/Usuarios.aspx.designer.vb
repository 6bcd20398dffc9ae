Option Strict On
Option Explicit On

Partial Public Class Usuarios

    '''<summary>
    '''Control Head1.
    '''</summary>
    '''<remarks>
    '''The control declaration is generated from the designer file. If you make changes here, they will be overwritten the next time you save the page.
    '''</remarks>
    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead

    '''<summary>
    '''Control form1.
    '''</summary>
    '''<remarks>
    '''The control declaration is generated from the designer file. If you make changes here, they will be overwritten the next time you save the page.
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
