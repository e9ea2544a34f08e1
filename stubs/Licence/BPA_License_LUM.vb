' Stand-in for the licence manager ISPLI0BPALUMLib: no licence server can be had here, so every
' request is refused with status 1008 (licence not available) and a release does nothing.
Namespace ISPLI0BPALUMLib

    Public Class BPA_License_LUM

        Public Const NotAvailable As Integer = 1008

        Public Overridable Sub GrantLicense(ByVal Feature As String, ByRef Status As Integer)
            Status = NotAvailable
        End Sub

        Public Overridable Sub ReleaseLicense(ByVal Feature As String, ByRef Status As Integer)
        End Sub

    End Class

    ' The creatable class of the licence manager, as 005 creates it.
    Public Class BPA_License_LUMClass
        Inherits BPA_License_LUM
    End Class

End Namespace
