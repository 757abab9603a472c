Option Strict On
Option Explicit On


Partial Public Class Setting_

    '''<summary>
    '''OMHeader control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OMHeader As Global.LiveSupport.ctlHeader

    '''<summary>
    '''SupportScript control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents SupportScript As Global.System.Web.UI.HtmlControls.HtmlTextArea

    '''<summary>
    '''OMPoweredby control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OMPoweredby As Global.LiveSupport.ctlPoweredby

    '''<summary>
    '''ctlOMLabel control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ctlOMLabel As Global.LiveSupport.ctlOM
End Class
