Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("False")> _
        Public Property IniciarAutomatico() As Boolean
            Get
                Return CType(Me("IniciarAutomatico"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("IniciarAutomatico") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("100,100")> _
        Public Property Position() As String
            Get
                Return CType(Me("Position"), String)
            End Get
            Set(ByVal value As String)
                Me("Position") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("542,314")> _
        Public Property Size() As String
            Get
                Return CType(Me("Size"), String)
            End Get
            Set(ByVal value As String)
                Me("Size") = value
            End Set
        End Property
    End Class

    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.DescarOC.My.MySettings
            Get
                Return Global.DescarOC.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
