Namespace My
    Friend Module MySettingsProperty
        ''' <summary>
        ''' Module members need no qualifier, so callers reach this as My.Settings.
        ''' </summary>
        Friend ReadOnly Property Settings() As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
