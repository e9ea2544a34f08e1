Option Strict On
Option Explicit On


Namespace My
    
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0"),  _
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property SaveAsSelectedParentClassId() As Integer
            Get
                Return CType(Me("SaveAsSelectedParentClassId"),Integer)
            End Get
            Set
                Me("SaveAsSelectedParentClassId") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property SaveAsSelectedParentObjectId() As Integer
            Get
                Return CType(Me("SaveAsSelectedParentObjectId"),Integer)
            End Get
            Set
                Me("SaveAsSelectedParentObjectId") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property SaveAsSelectedProjectClassId() As Integer
            Get
                Return CType(Me("SaveAsSelectedProjectClassId"),Integer)
            End Get
            Set
                Me("SaveAsSelectedProjectClassId") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
        Public Property SaveAsSelectedProjectObjectId() As Integer
            Get
                Return CType(Me("SaveAsSelectedProjectObjectId"),Integer)
            End Get
            Set
                Me("SaveAsSelectedProjectObjectId") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SaveAsAddToDesktop() As Boolean
            Get
                Return CType(Me("SaveAsAddToDesktop"),Boolean)
            End Get
            Set
                Me("SaveAsAddToDesktop") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SaveAsLinkToProject() As Boolean
            Get
                Return CType(Me("SaveAsLinkToProject"),Boolean)
            End Get
            Set
                Me("SaveAsLinkToProject") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SaveAsDontDisplayAgain() As Boolean
            Get
                Return CType(Me("SaveAsDontDisplayAgain"),Boolean)
            End Get
            Set
                Me("SaveAsDontDisplayAgain") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.SmartDocCreator.My.MySettings
            Get
                Return Global.SmartDocCreator.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
