Option Strict On
Option Explicit On


Partial Public Class Chat

    '''<summary>
    '''OMHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OMHeader As Global.LiveSupport.ctlHeader

    '''<summary>
    '''OMPoweredby control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OMPoweredby As Global.LiveSupport.ctlPoweredby

    '''<summary>
    '''Question control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents Question As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''litScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents litScript As Global.System.Web.UI.WebControls.Literal
End Class
