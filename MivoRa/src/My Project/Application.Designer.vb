Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.MivoRa.BannerSettings
        End Sub

    End Class

End Namespace
