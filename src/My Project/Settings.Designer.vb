'------------------------------------------------------------------------------
' My.Settings of ElriRia: the URLs of the SIX Card token web service (live and UAT).
' Defaults point at the SIX Card stand-in on 127.0.0.1; a host program's .config can point them elsewhere.
'------------------------------------------------------------------------------
Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:17080/web2pay/Token.asmx")>
        Public ReadOnly Property ElriRia_com__3cint_web2pay_Token_Token() As String
            Get
                Return CType(Me("ElriRia_com__3cint_web2pay_Token_Token"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:17080/web2payuat/Token.asmx")>
        Public ReadOnly Property ElriRia_com__3cint_web2payuat_Token_Token() As String
            Get
                Return CType(Me("ElriRia_com__3cint_web2payuat_Token_Token"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ElriRia.My.MySettings
            Get
                Return Global.ElriRia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
