Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        ''' <summary>
        ''' Created once per application domain; Synchronized wraps it so reads and writes from
        ''' several threads are serialized.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' User-scoped, so each user keeps their own value; "False" applies until a value has been
        ''' saved.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property RetainDate() As Boolean
            Get
                ' The indexer returns an Object from the settings store, so CType converts it to
                ' Boolean.
                Return CType(Me("RetainDate"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                ' Changes only the in-memory value; it persists to later runs only after Save is
                ' called.
                Me("RetainDate") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Xrefs.My.MySettings
            Get
                ' Lets callers reach the shared instance as My.Settings.
                Return Global.Xrefs.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
