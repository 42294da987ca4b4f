<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MenuGerador
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.GeraArquivoDoSpedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GeraArquivoEfdIcmsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GeraArquivoEfdPisCofinsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnSpedFiscal = New System.Windows.Forms.Button()
        Me.btnSpedContribuicoes = New System.Windows.Forms.Button()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GeraArquivoDoSpedToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(619, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'GeraArquivoDoSpedToolStripMenuItem
        '
        Me.GeraArquivoDoSpedToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.GeraArquivoEfdIcmsToolStripMenuItem, Me.GeraArquivoEfdPisCofinsToolStripMenuItem})
        Me.GeraArquivoDoSpedToolStripMenuItem.Name = "GeraArquivoDoSpedToolStripMenuItem"
        Me.GeraArquivoDoSpedToolStripMenuItem.Size = New System.Drawing.Size(134, 20)
        Me.GeraArquivoDoSpedToolStripMenuItem.Text = "&Gera Arquivo do Sped"
        '
        'GeraArquivoEfdIcmsToolStripMenuItem
        '
        Me.GeraArquivoEfdIcmsToolStripMenuItem.Name = "GeraArquivoEfdIcmsToolStripMenuItem"
        Me.GeraArquivoEfdIcmsToolStripMenuItem.Size = New System.Drawing.Size(324, 22)
        Me.GeraArquivoEfdIcmsToolStripMenuItem.Text = "Gera Arquivo - EFD ICMS"
        '
        'GeraArquivoEfdPisCofinsToolStripMenuItem
        '
        Me.GeraArquivoEfdPisCofinsToolStripMenuItem.Name = "GeraArquivoEfdPisCofinsToolStripMenuItem"
        Me.GeraArquivoEfdPisCofinsToolStripMenuItem.Size = New System.Drawing.Size(324, 22)
        Me.GeraArquivoEfdPisCofinsToolStripMenuItem.Text = "Gera Arquivo - EFD Contribuições (PIS/COFINS)"
        '
        'btnSpedFiscal
        '
        Me.btnSpedFiscal.Location = New System.Drawing.Point(0, 27)
        Me.btnSpedFiscal.Name = "btnSpedFiscal"
        Me.btnSpedFiscal.Size = New System.Drawing.Size(303, 231)
        Me.btnSpedFiscal.TabIndex = 1
        Me.btnSpedFiscal.Text = "GERA ARQUIVO SPED &FISCAL"
        Me.btnSpedFiscal.UseVisualStyleBackColor = True
        '
        'btnSpedContribuicoes
        '
        Me.btnSpedContribuicoes.Location = New System.Drawing.Point(309, 27)
        Me.btnSpedContribuicoes.Name = "btnSpedContribuicoes"
        Me.btnSpedContribuicoes.Size = New System.Drawing.Size(310, 231)
        Me.btnSpedContribuicoes.TabIndex = 2
        Me.btnSpedContribuicoes.Text = "GERA ARQUIVO SPED &CONTRIBUIÇÕES"
        Me.btnSpedContribuicoes.UseVisualStyleBackColor = True
        '
        'MenuGerador
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(619, 262)
        Me.Controls.Add(Me.btnSpedContribuicoes)
        Me.Controls.Add(Me.btnSpedFiscal)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MenuGerador"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Menu Sped Fiscal (Gerador)"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents GeraArquivoDoSpedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GeraArquivoEfdIcmsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GeraArquivoEfdPisCofinsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnSpedFiscal As System.Windows.Forms.Button
    Friend WithEvents btnSpedContribuicoes As System.Windows.Forms.Button

End Class
