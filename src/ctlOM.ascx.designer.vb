Partial Public Class ctlOM
End Class
