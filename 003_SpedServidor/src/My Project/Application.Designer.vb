Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.SpedServidor.MenuServidor
        End Sub

    End Class

End Namespace
