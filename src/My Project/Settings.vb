Namespace My

    Partial Friend NotInheritable Class MySettings

        ' Mono writes a setting that still holds its default as an empty value, and BackupZeit
        ' then reads back as "". Assigning each value to itself makes Save write the default.
        Public Overrides Sub Save()
            For Each Wert As Global.System.Configuration.SettingsPropertyValue In PropertyValues
                Wert.PropertyValue = Wert.PropertyValue
            Next
            MyBase.Save()
        End Sub
    End Class
End Namespace
