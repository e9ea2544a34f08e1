Option Strict Off
Option Explicit On

Partial Public Class OnSendBefore
End Class
