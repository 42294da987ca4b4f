Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens the consistency check for the company and period chosen here: the form's Load reads them
    ''' from gString as codigo|@|dataInicial|@|dataFinal|@|.
    ''' </summary>
    Private Sub VerificaConsistenciaDosDadosToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles VerificaConsistenciaDosDadosToolStripMenuItem.Click
        Using lVerifica As New VerificaConsistenciaDados
            gString = cboEmpresa.SelectedValue & "|@|" & txtDataInicial.Text & "|@|" & txtDataFinal.Text & "|@|"
            lVerifica.ShowDialog()
        End Using
    End Sub

End Class
