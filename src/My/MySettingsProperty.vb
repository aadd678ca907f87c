Namespace My

    ''' <summary>
    ''' My.Settings: the settings instance that MySettings.Designer.vb saves on shutdown.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeyword("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.EmfBoxControl.My.MySettings
            Get
                Return Global.EmfBoxControl.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
