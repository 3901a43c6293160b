Namespace My

    ''' <summary>
    ''' The paths of the four databases. A relative path is taken from the folder the program is
    ''' started in; Spesometro2014.exe.config can point each one elsewhere.
    ''' </summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Spesometro2014.db")>  _
        Public Property DatabaseSpesometro2014() As String
            Get
                Return CType(Me("DatabaseSpesometro2014"), String)
            End Get
            Set
                Me("DatabaseSpesometro2014") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("AbacoEnterprise.db")>  _
        Public Property DatabaseAbaco() As String
            Get
                Return CType(Me("DatabaseAbaco"), String)
            End Get
            Set
                Me("DatabaseAbaco") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("MondoAbacoFatturazione.db")>  _
        Public Property DatabaseMondoAbacoFatturazione() As String
            Get
                Return CType(Me("DatabaseMondoAbacoFatturazione"), String)
            End Get
            Set
                Me("DatabaseMondoAbacoFatturazione") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("MondoAbacoParcellazione.db")>  _
        Public Property DatabaseMondoAbacoParcellazione() As String
            Get
                Return CType(Me("DatabaseMondoAbacoParcellazione"), String)
            End Get
            Set
                Me("DatabaseMondoAbacoParcellazione") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.Spesometro2014.My.MySettings
            Get
                Return Global.Spesometro2014.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
