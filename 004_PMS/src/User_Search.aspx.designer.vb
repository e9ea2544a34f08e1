Option Strict On
Option Explicit On


Partial Public Class User_Search
End Class
