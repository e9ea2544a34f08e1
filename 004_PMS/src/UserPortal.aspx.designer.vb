Option Strict On
Option Explicit On


Partial Public Class UserPortal
End Class
