''' <summary>
''' A participant's role in a project; GetUserRole gives the lookup's unique name, and SetParticipants
''' passes the values 0, 1 and 2.
''' </summary>
Public Enum UserRole
    ProjectManager = 0
    ProjectLeader = 1
    PMSEngineer = 2
End Enum

''' <summary>
''' The classes GetClassName names.
''' </summary>
Public Enum Classes
    Project
    ProjectGroup
    ProjectLeaf
    Users
    Document
    PMS
    Schedule
    Task
    EBOM
    FlowProcess
    PMSProjectRel
    UsersProject
    PMSDocument
    DocumentProject
End Enum

''' <summary>
''' An object a copy made: the copy's class and id, and the id of the object it was copied from.
''' </summary>
Public Class STObject
    Public ClassID As Short
    Public ObjectID As Integer
    Public OrgObjectID As Integer

    Public Sub New(ByVal ClassID As Short, ByVal ObjectID As Integer, ByVal OrgObjectID As Integer)
        Me.ClassID = ClassID
        Me.ObjectID = ObjectID
        Me.OrgObjectID = OrgObjectID
    End Sub
End Class
