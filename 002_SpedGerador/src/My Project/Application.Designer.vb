Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SpedGerador.MenuGerador
        End Sub

    End Class

End Namespace
