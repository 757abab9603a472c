Partial Public Class ctlPoweredby
End Class
