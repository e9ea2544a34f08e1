Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Module LicenseModule

    '**************************************************************************************
    ' Purpose:  APQP's licence check, after PMS's IsItOK: asks the licence manager for the
    '           licence and returns "iTiSoK" only when it is granted, else the refusal's status.
    ' Caller:   every APQP page before it loads its data
    '**************************************************************************************
    Function IsItOK2(ByRef SmSession As ISmSession, ByVal ID As String) As String
        Dim GrantStatus As Integer
        Dim LumLic As New ISPLI0BPALUMLib.BPA_License_LUM()
        LumLic.GrantLicense("SP9", GrantStatus)
        If Not GrantStatus = 0 Then Return CStr(GrantStatus)
        LumLic.ReleaseLicense("SP9", GrantStatus)
        Return "iTiSoK"
    End Function

End Module
