''' <summary>
''' Decides whether the product may run, either by requesting tokens from a LUM license server
''' through a COM library or by checking keys from a SmartDocCreator.lic file against machine names.
''' The constructor picks the method once. A successful LicenseCheck sets IsValid, so later calls
''' return at once. UnReleaseLUM hands back the TC9 token kept by the LUM path. LicenseCheck2 holds
''' the key arithmetic, GetNames supplies the names it checks against, and ShowLumError turns LUM
''' codes into message boxes.
''' </summary>
Public Class License

    Const STATUS_OK = 0
    Const BPA = "TC9"
    Dim LicenseMethod As String
    Public LumLicense As ISPLI0BPALUMLib.BPA_License_LUM
    Public LogInfo As String
    ''' <summary>
    ''' Caches a successful check for the lifetime of this object.
    ''' </summary>
    Public IsValid As Boolean = False

    Public Sub New()
        Try
            ' My.Application.GetEnvironmentVariable throws when the variable is undefined, so an
            ' unset SDC_LICENSE selects LUM. Any value other than exactly "LUM" selects the
            ' key-file path.
            LicenseMethod = My.Application.GetEnvironmentVariable("SDC_LICENSE")
            LogInfo = LogInfo & " License method =" & LicenseMethod
        Catch ex As Exception
            LicenseMethod = "LUM"
            LogInfo = LogInfo & " License method =" & LicenseMethod
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 (STATUS_OK) when licensed. Otherwise it returns 1 if the LUM object cannot be
    ''' created, the LUM code from the TC9 request, or -1 from the key-file path. ValidUntil
    ''' receives the expiry date of the last key examined, or stays empty.
    ''' </summary>
    Public Function LicenseCheck(ByVal ProductName As String, ByVal ProductNumber As Long, ByVal Name As String, ByRef ValidUntil As String, Optional ByVal showResult As Boolean = False) As Long
        If IsValid Then
            Return STATUS_OK
        End If

        If LicenseMethod = "LUM" Then

            Try
                LumLicense = New ISPLI0BPALUMLib.BPA_License_LUMClass

                If showResult Then
                    MsgBox("Creation of License Object succeeded")
                End If
            Catch
                MsgBox("LUM Support for BPAs not installed properly!", MsgBoxStyle.Critical, "3DSmartDocCreator")
                Return 1
            End Try

            Dim LumCode As Integer
            ' TS9 is tried first and released at once on success, so it only proves that a license
            ' is available. TC9 is requested only when TS9 fails, and it is held until
            ' UnReleaseLUM.
            LumLicense.GrantLicense("TS9", LumCode)
            If showResult Then
                MsgBox(LumCode & " - return CODE for TS9")
            End If
            LogInfo = LogInfo & "- TS9  Lumcode=" & LumCode

            If LumCode = STATUS_OK Then
                IsValid = True
                LumLicense.ReleaseLicense("TS9", LumCode)
                Return STATUS_OK
            Else

                LumLicense.GrantLicense(BPA, LumCode)

                If showResult Then
                    MsgBox(LumCode & " - return CODE for TC9")
                End If
                LogInfo = LogInfo & "- TC9  Lumcode=" & LumCode

                If LumCode = STATUS_OK Then
                    IsValid = True
                    Return LumCode
                Else
                    ' The message box is shown before the failing code is returned.
                    ShowLumError(LumCode)
                    Return LumCode
                End If
            End If

        Else
            ' The file holds semicolon-separated keys. Each key is tried in turn against up to
            ' four name forms.
            Dim FileName As String = My.Application.Info.DirectoryPath() & "\SmartDocCreator.lic"
            Dim LicFile As New cXmlDoc(FileName)
            LicFile.Load()
            Dim LicString As String = LicFile.GetLicense
            Dim tmpKey As String = ""
            Dim LanGroup As String = ""
            Dim LogonDomain As String = ""
            Dim ComputerName As String = ""
            Dim tmpArray() As String
            GetNames(LanGroup, LogonDomain, ComputerName)
            Name = LanGroup & "/" & ComputerName
            Dim res As Long
            Dim MinRes As Long = -1

            While LicString <> ""
                ' A limit of 2 splits off only the first key and keeps the rest whole, so
                ' "K1;K2;K3" gives "K1" and "K2;K3".
                tmpArray = Split(LicString, ";", 2)
                ' Seventeen asterisks pad the trimmed key so LicenseCheck2 can read positions 1 to
                ' 17 without running past the end of a short key.
                tmpKey = Trim(tmpArray(0)) & "*****************"
                If UBound(tmpArray) > 0 Then
                    LicString = tmpArray(1)
                Else
                    LicString = ""
                End If
                ValidUntil = ""
                ' Each name form is tried only while the previous one returned -1: LAN group,
                ' logon domain, then each joined with the computer name. GetNames leaves both
                ' group names empty, so the first two forms return -1 at once and the computer
                ' name alone decides.
                res = LicenseCheck2(ProductNumber, LanGroup, tmpKey, ValidUntil)
                If res = -1 Then
                    res = LicenseCheck2(ProductNumber, LogonDomain, tmpKey, ValidUntil)
                End If
                If res = -1 Then
                    res = LicenseCheck2(ProductNumber, LanGroup & ComputerName, tmpKey, ValidUntil)
                End If
                If res = -1 Then
                    res = LicenseCheck2(ProductNumber, LogonDomain & ComputerName, tmpKey, ValidUntil)
                End If
                ' A valid, unexpired key ends the search with 0. Otherwise the next key is tried,
                ' and -1 comes back once the list is used up.
                If res = 0 Then
                    Return 0
                ElseIf res > 0 AndAlso (res < MinRes Or MinRes = -1) Then
                    Return res
                End If
            End While
            Return MinRes
        End If
    End Function

    ''' <summary>
    ''' Maps LUM return codes to explanatory text in a critical message box. Codes not listed show
    ''' "Unknown error."
    ''' </summary>
    Sub ShowLumError(ByVal errnum As Integer)
        Dim msg As String
        Select Case errnum
            Case 1000
                msg = "The format of the vendor ID was not conforming to the format of a standard UUID"
            Case 1001
                msg = "No license servers were found that have licenses for a product of the requested vendor installed. Probably the license servers that hold information for the specified vendor are not running."
            Case 1002
                msg = "The application requested a license that the server did not find in its database, or in its node locked file."
            Case 1003
                msg = "The requested license has expired."
            Case 1004
                msg = "The start dates for all licenses have not yet occurred."
            Case 1005
                msg = "All licenses have the wrong version."
            Case 1006
                msg = "The number of licenses you requested is more than the number installed."
            Case 1007
                msg = "The user file does not authorize the user to use the requested product, or there is not an authorization record for the requested license that matches the specified users id, group id, node id and password."
            Case 1008
                msg = "No licenses (or not enough licenses) are currently available."
            Case 1009
                msg = "The system date and time on the license server are too different from the system date and time on the workstation where the application is running. The difference is more than 24 hours."
            Case 1010
                msg = "The current server cannot access the remote database of another server because the version differs."
            Case 1011
                msg = "The application attempted to get a license from the license server, but was using a different key than the key of the installed license."
            Case 1012
                msg = "The product attempted to get a license from the license server, but was using a different key than the key of the installed license."
            Case 2000
                msg = "One of the parameters to this call was not correct."
            Case 501
                msg = "Invalid BPA Trigram."
            Case 502
                msg = "License not granted."
            Case 500
                msg = "Unknown error."
            Case Else
                msg = "Unknown error."
        End Select
        MsgBox(msg, MsgBoxStyle.Critical, "Error LUM License request")

    End Sub


    ''' <summary>
    ''' Checks one key against one name and product number. It returns 0 when all three check
    ''' letters match and the encoded date is today or later, and -1 otherwise. An empty name
    ''' returns -1 before any character is read.
    ''' </summary>
    Private Function LicenseCheck2(ByVal ProductNumber As Long, ByVal DomainName As String, ByVal Key As String, ByRef ValidUntilString As String) As Long
        Dim retVal As Long = -1
        Dim domainLen As Long = Len(DomainName)
        If domainLen = 0 Then
            Return retVal
        End If
        Dim ValidUntil As Date
        Dim i As Long
        Dim domainSum As Long = 0
        Dim m1 As Long
        Dim m2 As Long
        Dim halfNameLen As Long = domainLen \ 2

        'Namensergänzung
        DomainName = DomainName & "ABCDEFGHIJ"

        ' The "ABCDEFGHIJ" padding gives at least eleven characters, so fixed positions 7 and 8
        ' always exist. The sum includes the padding, while domainLen and halfNameLen still
        ' measure the unpadded name.
        For i = 1 To Len(DomainName)
            domainSum = domainSum + Asc(Mid(DomainName, i, 1))
        Next
        ' Each check letter adds chosen key and name character codes, a constant, the name sum and
        ' the product number. The total is reduced Mod 26 and offset by 65 to land on "A" to "Z".
        ' For example, 700 Mod 26 = 24, and 24 + 65 = 89, which is "Y".
        m1 = ((Asc(Mid(Key, 17, 1)) + _
        Asc(Mid(Key, 3, 1)) + _
        Asc(Mid(DomainName, domainLen, 1)) + _
        Asc(Mid(DomainName, 7, 1)) + _
        Asc(Mid(DomainName, 8, 1)) + _
        6 + domainSum + ProductNumber) Mod 26) + 65

        ' The checks are nested, so a mismatch at key position 1, 9 or 15 leaves retVal at -1 and
        ' skips the later checks.
        If m1 = Asc(Mid(Key, 1, 1)) Then
            m2 = ((Asc(Mid(Key, 14, 1)) + _
            Asc(Mid(Key, 13, 1)) + _
            Asc(Mid(DomainName, halfNameLen, 1)) + _
            Asc(Mid(DomainName, 2, 1)) + _
            Asc(Mid(DomainName, 3, 1)) + _
            34 + domainSum + ProductNumber) Mod 26) + 65

            If m2 = Asc(Mid(Key, 9, 1)) Then
                Dim m3 As Long = ((Asc(Mid(Key, 16, 1)) + _
                Asc(Mid(Key, 5, 1)) + _
                Asc(Mid(Key, 7, 1)) + _
                Asc(Mid(DomainName, 1, 1)) + _
                Asc(Mid(DomainName, 4, 1)) + _
                Asc(Mid(DomainName, 5, 1)) + _
                17 + domainSum + ProductNumber) Mod 26) + 65

                If m3 = Asc(Mid(Key, 15, 1)) Then

                    ' The date is built from six digits, each the code difference between a key
                    ' character and key position 11, some less a fixed offset. The year is "20"
                    ' plus two digits, and the month and day take two digits each. So digits
                    ' 2,7,0,3,1,5 give 2027-03-15.
                    ValidUntil = DateSerial( _
                    "20" & CStr(Asc(Mid(Key, 8, 1)) - Asc(Mid(Key, 11, 1))) _
                    & CStr(Asc(Mid(Key, 10, 1)) - Asc(Mid(Key, 11, 1)) - 5), _
                    CStr(Asc(Mid(Key, 4, 1)) - Asc(Mid(Key, 11, 1)) - 7) _
                    & CStr(Asc(Mid(Key, 6, 1)) - Asc(Mid(Key, 11, 1))), _
                    CStr(Asc(Mid(Key, 12, 1)) - Asc(Mid(Key, 11, 1)) - 4) _
                    & CStr(Asc(Mid(Key, 2, 1)) - Asc(Mid(Key, 11, 1))))
                    ' "Short Date" follows the current culture's short date pattern.
                    ValidUntilString = Format(ValidUntil, "Short Date")
                    Dim KeyTime As Date = Date.Today
                    ' A key stays valid through its expiry day. An expired key yields the same -1
                    ' as a mismatching one.
                    If Date.Compare(KeyTime, ValidUntil) > 0 Then
                        retVal = -1
                    Else
                        retVal = 0
                    End If
                End If
            End If
        End If

        Return retVal
    End Function


    ''' <summary>
    ''' Only ComputerName is filled; both group names come back empty.
    ''' </summary>
    Public Sub GetNames(ByRef LanGroup As String, ByRef LogonDomain As String, ByRef ComputerName As String)
        ComputerName = System.Windows.Forms.SystemInformation.ComputerName
        LogonDomain = ""
        LanGroup = ""
    End Sub

    ''' <summary>
    ''' Returns the TC9 token to the LUM server. Any exception is swallowed, including the one
    ''' raised when LumLicense was never created.
    ''' </summary>
    Public Sub UnReleaseLUM()
        Dim iErr As Integer
        If LicenseMethod = "LUM" Then
            Try

                LumLicense.ReleaseLicense(BPA, iErr)
            Catch ex As Exception

            End Try
        End If

    End Sub
End Class
