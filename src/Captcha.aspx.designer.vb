Option Strict On
Option Explicit On


Partial Public Class Captcha

    '''<summary>
    '''JpegImage control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents JpegImage As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
