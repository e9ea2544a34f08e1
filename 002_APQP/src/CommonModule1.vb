' Reads APQP settings and localized messages, and issues sequence IDs for a SmarTeam session. The
' GetRealName overloads either scan an XML file under ConfigurationSettings\Data\Default for the
' first element named by the key that has text, or go through ReadConfig to the session's SmarTeam
' configuration. CreateSequence derives the next ID from a named sequence in the object store.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Xml
Imports SmarTeam.Std.Foundation
Imports System.Web
Imports SmarTeam.Std.Foundation.Specialized
Module CommonModule1

    Public Const NLSLoc As String = "Ds.Bpc.NLS.Controls.APQP"

    Public Function APQPGetTranslatedMessage(ByVal APQPNLSUtility As SmarTeam.Std.Foundation.NlsUtility, ByVal key As String, ByVal defaultStr As String) As String
        ' The lookup always uses the NLSLoc location, with defaultStr passed to NlsUtility as the
        ' fallback text.
        Return NlsUtility.GetTranslatedMessage(NLSLoc, key, defaultStr)
    End Function

    Public Function GetRealName(ByVal Key As String) As String
        Dim BaseDir As String = HttpContext.Current.Server.MapPath("/WebEditor/")
        ' Cuts the mapped path just before "\WebEditor", so "C:\site\WebEditor\" becomes
        ' "C:\site", the base for the config file path.
        BaseDir = Microsoft.VisualBasic.Left(BaseDir, InStr(BaseDir, "\WebEditor", CompareMethod.Binary) - 1)
        Dim xt As New XmlTextReader(BaseDir & "\ConfigurationSettings\Data\Default\smarteam.std.APQP.config.xml")
        Do While xt.Read()
            ' ReadString gives text only for elements with text content, so empty results skip
            ' container and other nodes. Name matching is case-sensitive.
            Dim Value As String = xt.ReadString
            If Value.Length > 0 Then
                If xt.Name = Key Then
                    GetRealName = Value
                    xt.Close()
                    Exit Function
                End If
            End If
        Loop
        xt.Close()
        xt = Nothing
        Return ""
    End Function

    Public Function GetRealName(ByVal SmSession As ISmSession, ByVal Key As String) As String
        GetRealName = ReadConfig(SmSession, "Ds.Dsk.APQP.config", Key)
    End Function

    Public Function GetRealName(ByVal Dir As String, ByVal Key As String) As String
        Dim xt As New XmlTextReader(Dir & "\ConfigurationSettings\Data\Default\smarteam.std.SmartProject.config.xml")
        ' Returns Nothing, not an empty string, when no element matches.
        GetRealName = Nothing
        Do While xt.Read()
            Dim Value As String = xt.ReadString
            If Value.Length > 0 Then
                If xt.Name = Key Then
                    GetRealName = Value
                    Exit Do
                End If
            End If
        Loop
        xt.Close()
        xt = Nothing
    End Function
    Public Function ReadConfig(ByRef session As ISmSession, ByVal ConfigurationSetUri As String, ByVal Key As String) As String
        Return Configuration.GetInstance(session.USID).Item(ConfigurationSetUri, Key)
    End Function
    Public Function CreateSequence(ByVal SmSession As SmSession, ByVal SequenceName As String) As String
        Dim Seq1 As ISmSequence = Nothing
        Seq1 = SmSession.ObjectStore.Sequences.ItemByName(SequenceName)
        Dim NextID As String = Seq1.GetCurrentValue()
        ' The value incremented from the current one is returned as the new ID.
        NextID = Seq1.IncrementValue(NextID, True)
        Return NextID
    End Function
End Module
