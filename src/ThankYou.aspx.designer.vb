Option Strict On
Option Explicit On


Partial Public Class ThankYou

    '''<summary>
    '''OMPoweredby control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents OMPoweredby As Global.LiveSupport.ctlPoweredby
End Class
