Option Strict On
Option Explicit On


Partial Public Class TaskSetting
End Class
