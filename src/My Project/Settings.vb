Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' Mono's settings provider writes a setting that still has its default value as an empty value, which
        ''' reads back empty; each value is set again before saving, so that all are written as they are.
        ''' </summary>
        Public Overrides Sub Save()
            For Each p As Global.System.Configuration.SettingsProperty In Me.Properties
                Me(p.Name) = Me(p.Name)
            Next
            MyBase.Save()
        End Sub
    End Class
End Namespace
