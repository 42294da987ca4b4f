Namespace My

    ''' <summary>
    ''' The attribute lets callers write My.Settings without naming the module.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.SpedServidor.My.MySettings
            Get
                ' Each read returns MySettings.Default, so all callers get whatever object that
                ' shared property gives.
                Return Global.SpedServidor.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
