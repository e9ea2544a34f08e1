''' <summary>
''' Looks up localized message text in an XML file next to the executable and shows error boxes
''' built from that text. Errbox calls GetNLSText twice, once for the message and once for the
''' title, so the file is reloaded for each lookup. An empty result or any exception falls back to
''' the caller's default text.
''' </summary>
Module GlobalNLS

    Public TheLicense As License = New License

    Public Function GetNLSText(ByVal Language As String, ByVal ID As String, ByVal defText As String) As String
        Try
            Dim XmlFileName As String = My.Application.Info.DirectoryPath
            XmlFileName = XmlFileName & "\SmartDocCreatorNLS.xml"
            Dim retVal As String
            Dim xmlDocument As New cXmlDoc(XmlFileName)
            xmlDocument.Load()
            retVal = xmlDocument.GetNLSString(Language, ID)
            ' An empty string from the lookup counts as not found.
            If retVal = "" Then
                Return defText
            Else
                Return retVal
            End If
        Catch ex As Exception
            Return defText
        End Try
    End Function

    Public Sub Errbox(ByVal Language As String, ByVal ID As String, ByVal defText As String, Optional ByVal ex As Exception = Nothing, Optional ByVal Mode As MsgBoxStyle = MsgBoxStyle.Critical, Optional ByVal AddText As String = "")
        Dim txt As String = ""
        ' The exception message follows a dash, so "Save failed" with "Access denied" reads "Save
        ' failed-Access denied", then AddText.
        If Not ex Is Nothing Then
            txt = txt & "-" & ex.Message
        End If
        txt = GetNLSText(Language, ID, defText) & txt
        MsgBox(txt & AddText, Mode, GetNLSText(Language, "ErrorTitle", "Problem found in 3DSmartDocCreator Client"))
    End Sub

End Module
