Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.GalviTec.Frm_Sicherungsdienst
        End Sub
    End Class
End Namespace
