<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnSair As System.Windows.Forms.Button
    Friend WithEvents grpbDados As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rbtArquivoSubstituto As System.Windows.Forms.RadioButton
    Friend WithEvents rbtArquivoOriginal As System.Windows.Forms.RadioButton
    Friend WithEvents txtDataFinal As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDataInicial As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboEmpresa As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblMensagem As System.Windows.Forms.Label
    Friend WithEvents dtgvTabela As System.Windows.Forms.DataGridView
    Friend WithEvents chkbGeraLMC As System.Windows.Forms.CheckBox
    Friend WithEvents chkbGeraCupom As System.Windows.Forms.CheckBox
    Friend WithEvents chkbGeraInventario As System.Windows.Forms.CheckBox
    Friend WithEvents txtCodigo As System.Windows.Forms.TextBox
    Friend WithEvents btnUpload As System.Windows.Forms.Button
    Friend WithEvents chkEnviarEmail As System.Windows.Forms.CheckBox
    Friend WithEvents chkbGeraLmcZerado As System.Windows.Forms.CheckBox
    Friend WithEvents txtDataInventario As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
