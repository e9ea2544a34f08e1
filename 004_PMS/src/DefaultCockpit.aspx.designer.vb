Partial Public Class DefaultCockpit
End Class
