' Exposes a COM-visible class that holds a Composer application reference and a SmarTeam engine
' and session pair. InitIntegration stores the Composer object. Connect builds a FunctionPool and
' passes the Engine and Session fields, the credentials and a fixed False flag to StartSmarTeam,
' returning its result. DisConnect reports success only when Session is set at the time of the
' call, then clears both references. The remaining functions return fixed values without using
' their parameters or the stored state.
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic
Imports CATIA = DS3DVIAComposer
Imports System.Windows.Forms
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

'*************************************************************************************************************
'  Description	: Link between Catia and Smarteam
'*************************************************************************************************************
<ComClass(Application.ClassId, Application.InterfaceId, Application.EventsId)> _
Public Class Application

    ''' <summary>
    ''' These three GUIDs are the class, interface and events identities given to the ComClass
    ''' attribute, so COM clients find this class through them and they must stay unchanged once
    ''' registered.
    ''' </summary>
    Public Const ClassId As String = "ebff7906-5a79-4110-80b4-da65abaf7d3b"
    Public Const InterfaceId As String = "3cd38d18-1c7a-4b62-b969-a2816628baf7"
    Public Const EventsId As String = "213c1297-5d38-4343-abe6-ed79aeab2340"

    ''' <summary>
    ''' Only InitIntegration assigns this reference.
    ''' </summary>
    Private Composer As CATIA.Application
    Private Session As SmSession
    Private Engine As SmEngine

    Private Const debugMsg As Boolean = FALSE


    ' Init Link between smartdoccreator and CATIA
    '*******************************************************************************************************************************
    Function InitIntegration(ByVal Comp As CATIA.Application) As Boolean

        ' The reference is stored as given, with no Nothing check, and the function returns True
        ' in every case.
        Composer = Comp
        InitIntegration = TRUE

    End Function

    ' Connect to SmarTeam
    '*******************************************************************************************************************************
    Function Connect(Optional ByVal User As String = "", Optional ByVal Pwd As String = "") As Boolean

        ' Each call builds a new FunctionPool, and empty strings are passed on when no user or
        ' password is supplied.
        Dim Fct As New FunctionPool
        Connect = Fct.StartSmarTeam(Engine, Session, User, Pwd, False)

    End Function

    ' DisConnect from SmarTeam
    '*******************************************************************************************************************************
    Function DisConnect() As Boolean

        ' With no session, for example before any connection or after an earlier DisConnect, the
        ' call returns False and changes nothing.
        If Session Is Nothing Then
            DisConnect = FALSE
            Exit Function
        End If

        ' Both the session and the engine references are dropped.
        Session = Nothing 'try to release SmSession object
        Engine = Nothing

        DisConnect = TRUE


    End Function

    Function Open() As Boolean
        Open = TRUE
    End Function

    Function Search() As Integer
        Search = 0
    End Function

    Function SearchByAttr() As Integer
        SearchByAttr = 0
    End Function
    Function SearchByExample() As Integer
        SearchByExample = 0
    End Function
    Function Save(ByVal Projectname As String) As Integer
        Save = 1
    End Function
    Function SaveAs(ByVal Projectname As String) As Integer
        SaveAs = 1
    End Function
    Function ShowProfileCard(ByVal Projectname As String) As Integer
        ShowProfileCard = 0
    End Function
    Function SwitchToSmarTeam() As Integer
        SwitchToSmarTeam = 0
    End Function

    Function InsertComponent() As String
        InsertComponent = ""
    End Function
    Function ReplaceComponent() As String
        ReplaceComponent = ""
    End Function

    Function RefreshGeometries(ByVal Projectname As String) As Integer
        RefreshGeometries = 0
    End Function

    Function LFCheckIn(ByVal Projectname As String) As Integer
        LFCheckIn = 1
    End Function

    Function LFRelease(ByVal Projectname As String) As Integer
        LFRelease = 1
    End Function

    Function LFObsolete(ByVal Projectname As String) As Integer
        LFObsolete = 1
    End Function

    ''' <summary>
    ''' VB picks between this overload and the next by argument count, so a call with one string
    ''' reaches the version without Ident.
    ''' </summary>
    Function PropRefreshNode(ByVal Projectname As String, ByVal Ident As String) As Integer
        PropRefreshNode = 1
    End Function
    Function PropRefreshNode(ByVal Projectname As String) As Integer
        PropRefreshNode = 1
    End Function

End Class
