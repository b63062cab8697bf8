Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' The user settings of the plug-in: the last imported IFC file and the file last chosen in the
    ''' dialogs for other programs. Both are empty at first and kept by Save for the next run.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property IFCFile() As String
            Get
                Return CType(Me("IFCFile"), String)
            End Get
            Set
                Me("IFCFile") = Value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property IFCFileSelectedPreviously() As String
            Get
                Return CType(Me("IFCFileSelectedPreviously"), String)
            End Get
            Set
                Me("IFCFileSelectedPreviously") = Value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.CYSALIN.My.MySettings
            Get
                Return Global.CYSALIN.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
