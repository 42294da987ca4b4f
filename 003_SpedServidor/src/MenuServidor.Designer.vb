Partial Class MenuServidor
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.VerificaConsistenciaDosDadosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ProcessamentoEspecialToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        RecalculaCSTIcmsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        BILHARImportaMesaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RelatóriosToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MovimentoDeUploadXDownloadDoSpedToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CriticaDoLMCDoAzureToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ManuteçãoDoBDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.btnImportaTabelaSelecionada = New System.Windows.Forms.Button
        Me.btnIntegracaoAutomatica = New System.Windows.Forms.Button
        Me.lblMensagem = New System.Windows.Forms.Label
        Me.cboEmpresa = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.txtParcial = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.chkbMostraMensagem = New System.Windows.Forms.CheckBox
        Me.txtDataFinal = New System.Windows.Forms.TextBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtDataInicial = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.txtCodigo = New System.Windows.Forms.TextBox
        Me.lblConexao = New System.Windows.Forms.Label
        Me.btnDesmarcar = New System.Windows.Forms.Button
        Me.btnMarcar = New System.Windows.Forms.Button
        Me.dtgvTabela = New System.Windows.Forms.DataGridView
        Me.MenuStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.VerificaConsistenciaDosDadosToolStripMenuItem, Me.ProcessamentoEspecialToolStripMenuItem, Me.RelatóriosToolStripMenuItem, Me.ManuteçãoDoBDToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(687, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'VerificaConsistenciaDosDadosToolStripMenuItem
        '
        Me.VerificaConsistenciaDosDadosToolStripMenuItem.Name = "VerificaConsistenciaDosDadosToolStripMenuItem"
        Me.VerificaConsistenciaDosDadosToolStripMenuItem.Size = New System.Drawing.Size(186, 20)
        Me.VerificaConsistenciaDosDadosToolStripMenuItem.Text = "Verifica Consistência dos Dados"
        '
        'ProcessamentoEspecialToolStripMenuItem
        '
        Me.ProcessamentoEspecialToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem, CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem, RecalculaCSTIcmsToolStripMenuItem, BILHARImportaMesaToolStripMenuItem})
        Me.ProcessamentoEspecialToolStripMenuItem.Name = "ProcessamentoEspecialToolStripMenuItem"
        Me.ProcessamentoEspecialToolStripMenuItem.Size = New System.Drawing.Size(155, 20)
        Me.ProcessamentoEspecialToolStripMenuItem.Text = "Processamentos Especiais"
        '
        'AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem
        '
        Me.AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem.Name = "AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem"
        Me.AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem.Size = New System.Drawing.Size(347, 22)
        Me.AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem.Text = "Altera Grupo de Ítem do Cupom Fiscal (Azure)"
        '
        'CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem
        '
        Me.CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem.Name = "CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem"
        Me.CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem.Size = New System.Drawing.Size(347, 22)
        Me.CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem.Text = "Cria Desconto/Acrescio no Cupom Fiscal (cliente)"
        '
        'RecalculaCSTIcmsToolStripMenuItem
        '
        Me.RecalculaCSTIcmsToolStripMenuItem.Name = "RecalculaCSTIcmsToolStripMenuItem"
        Me.RecalculaCSTIcmsToolStripMenuItem.Size = New System.Drawing.Size(347, 22)
        Me.RecalculaCSTIcmsToolStripMenuItem.Text = "Recalcula (Cupom Item) CST Icms Conforme Grupo"
        '
        'BILHARImportaMesaToolStripMenuItem
        '
        Me.BILHARImportaMesaToolStripMenuItem.Name = "BILHARImportaMesaToolStripMenuItem"
        Me.BILHARImportaMesaToolStripMenuItem.Size = New System.Drawing.Size(347, 22)
        Me.BILHARImportaMesaToolStripMenuItem.Text = "BILHAR - Importa Dados para Azure"
        '
        'RelatóriosToolStripMenuItem
        '
        Me.RelatóriosToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MovimentoDeUploadXDownloadDoSpedToolStripMenuItem, Me.CriticaDoLMCDoAzureToolStripMenuItem})
        Me.RelatóriosToolStripMenuItem.Name = "RelatóriosToolStripMenuItem"
        Me.RelatóriosToolStripMenuItem.Size = New System.Drawing.Size(71, 20)
        Me.RelatóriosToolStripMenuItem.Text = "Relatórios"
        '
        'MovimentoDeUploadXDownloadDoSpedToolStripMenuItem
        '
        Me.MovimentoDeUploadXDownloadDoSpedToolStripMenuItem.Name = "MovimentoDeUploadXDownloadDoSpedToolStripMenuItem"
        Me.MovimentoDeUploadXDownloadDoSpedToolStripMenuItem.Size = New System.Drawing.Size(304, 22)
        Me.MovimentoDeUploadXDownloadDoSpedToolStripMenuItem.Text = "Movimento de Upload x Download do Sped"
        '
        'CriticaDoLMCDoAzureToolStripMenuItem
        '
        Me.CriticaDoLMCDoAzureToolStripMenuItem.Name = "CriticaDoLMCDoAzureToolStripMenuItem"
        Me.CriticaDoLMCDoAzureToolStripMenuItem.Size = New System.Drawing.Size(304, 22)
        Me.CriticaDoLMCDoAzureToolStripMenuItem.Text = "Critica do LMC do Azure"
        '
        'ManuteçãoDoBDToolStripMenuItem
        '
        Me.ManuteçãoDoBDToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem})
        Me.ManuteçãoDoBDToolStripMenuItem.Name = "ManuteçãoDoBDToolStripMenuItem"
        Me.ManuteçãoDoBDToolStripMenuItem.Size = New System.Drawing.Size(114, 20)
        Me.ManuteçãoDoBDToolStripMenuItem.Text = "Manuteção do BD"
        '
        'ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem
        '
        Me.ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem.Name = "ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem"
        Me.ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem.Size = New System.Drawing.Size(310, 22)
        Me.ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem.Text = "Importa dados da Núvem para BD do Cliente"
        '
        'btnImportaTabelaSelecionada
        '
        Me.btnImportaTabelaSelecionada.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnImportaTabelaSelecionada.Location = New System.Drawing.Point(12, 737)
        Me.btnImportaTabelaSelecionada.Name = "btnImportaTabelaSelecionada"
        Me.btnImportaTabelaSelecionada.Size = New System.Drawing.Size(301, 23)
        Me.btnImportaTabelaSelecionada.TabIndex = 14
        Me.btnImportaTabelaSelecionada.Text = "Importação das &Tabelas Selecionadas"
        Me.btnImportaTabelaSelecionada.UseVisualStyleBackColor = True
        '
        'btnIntegracaoAutomatica
        '
        Me.btnIntegracaoAutomatica.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnIntegracaoAutomatica.Location = New System.Drawing.Point(403, 737)
        Me.btnIntegracaoAutomatica.Name = "btnIntegracaoAutomatica"
        Me.btnIntegracaoAutomatica.Size = New System.Drawing.Size(272, 23)
        Me.btnIntegracaoAutomatica.TabIndex = 15
        Me.btnIntegracaoAutomatica.Text = "Integração Automática (IntegracaoNuvem)"
        Me.btnIntegracaoAutomatica.UseVisualStyleBackColor = True
        Me.btnIntegracaoAutomatica.Visible = False
        '
        'lblMensagem
        '
        Me.lblMensagem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMensagem.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMensagem.ForeColor = System.Drawing.Color.Blue
        Me.lblMensagem.Location = New System.Drawing.Point(12, 763)
        Me.lblMensagem.Name = "lblMensagem"
        Me.lblMensagem.Size = New System.Drawing.Size(663, 39)
        Me.lblMensagem.TabIndex = 16
        Me.lblMensagem.Text = "Mensagem"
        Me.lblMensagem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cboEmpresa
        '
        Me.cboEmpresa.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboEmpresa.FormattingEnabled = True
        Me.cboEmpresa.Location = New System.Drawing.Point(176, 3)
        Me.cboEmpresa.Name = "cboEmpresa"
        Me.cboEmpresa.Size = New System.Drawing.Size(484, 21)
        Me.cboEmpresa.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(7, 6)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 13)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "&Empresa"
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.txtParcial)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.chkbMostraMensagem)
        Me.Panel1.Controls.Add(Me.txtDataFinal)
        Me.Panel1.Controls.Add(Me.Label3)
        Me.Panel1.Controls.Add(Me.txtDataInicial)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.txtCodigo)
        Me.Panel1.Controls.Add(Me.lblConexao)
        Me.Panel1.Controls.Add(Me.btnDesmarcar)
        Me.Panel1.Controls.Add(Me.btnMarcar)
        Me.Panel1.Controls.Add(Me.dtgvTabela)
        Me.Panel1.Controls.Add(Me.cboEmpresa)
        Me.Panel1.Controls.Add(Me.Label4)
        Me.Panel1.Location = New System.Drawing.Point(12, 27)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(663, 704)
        Me.Panel1.TabIndex = 12
        '
        'txtParcial
        '
        Me.txtParcial.Location = New System.Drawing.Point(116, 78)
        Me.txtParcial.MaxLength = 0
        Me.txtParcial.Name = "txtParcial"
        Me.txtParcial.Size = New System.Drawing.Size(544, 20)
        Me.txtParcial.TabIndex = 11
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 81)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(76, 13)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "N.COO Parcial"
        '
        'chkbMostraMensagem
        '
        Me.chkbMostraMensagem.AutoSize = True
        Me.chkbMostraMensagem.Location = New System.Drawing.Point(474, 32)
        Me.chkbMostraMensagem.Name = "chkbMostraMensagem"
        Me.chkbMostraMensagem.Size = New System.Drawing.Size(113, 17)
        Me.chkbMostraMensagem.TabIndex = 7
        Me.chkbMostraMensagem.Text = "Mostra Mensagem"
        Me.chkbMostraMensagem.UseVisualStyleBackColor = True
        '
        'txtDataFinal
        '
        Me.txtDataFinal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDataFinal.Location = New System.Drawing.Point(347, 30)
        Me.txtDataFinal.MaxLength = 10
        Me.txtDataFinal.Name = "txtDataFinal"
        Me.txtDataFinal.Size = New System.Drawing.Size(100, 20)
        Me.txtDataFinal.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(270, 33)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Data &Final"
        '
        'txtDataInicial
        '
        Me.txtDataInicial.Location = New System.Drawing.Point(116, 30)
        Me.txtDataInicial.MaxLength = 10
        Me.txtDataInicial.Name = "txtDataInicial"
        Me.txtDataInicial.Size = New System.Drawing.Size(100, 20)
        Me.txtDataInicial.TabIndex = 4
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(7, 33)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Data &Inicial"
        '
        'txtCodigo
        '
        Me.txtCodigo.Location = New System.Drawing.Point(116, 4)
        Me.txtCodigo.MaxLength = 4
        Me.txtCodigo.Name = "txtCodigo"
        Me.txtCodigo.Size = New System.Drawing.Size(54, 20)
        Me.txtCodigo.TabIndex = 1
        '
        'lblConexao
        '
        Me.lblConexao.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblConexao.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblConexao.ForeColor = System.Drawing.Color.Black
        Me.lblConexao.Location = New System.Drawing.Point(7, 97)
        Me.lblConexao.Name = "lblConexao"
        Me.lblConexao.Size = New System.Drawing.Size(650, 29)
        Me.lblConexao.TabIndex = 12
        Me.lblConexao.Text = "Conexão: "
        Me.lblConexao.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnDesmarcar
        '
        Me.btnDesmarcar.Location = New System.Drawing.Point(347, 53)
        Me.btnDesmarcar.Name = "btnDesmarcar"
        Me.btnDesmarcar.Size = New System.Drawing.Size(124, 23)
        Me.btnDesmarcar.TabIndex = 9
        Me.btnDesmarcar.Text = "Desmarcar Todos"
        Me.btnDesmarcar.UseVisualStyleBackColor = True
        '
        'btnMarcar
        '
        Me.btnMarcar.Location = New System.Drawing.Point(116, 53)
        Me.btnMarcar.Name = "btnMarcar"
        Me.btnMarcar.Size = New System.Drawing.Size(124, 23)
        Me.btnMarcar.TabIndex = 8
        Me.btnMarcar.Text = "Marcar Todos"
        Me.btnMarcar.UseVisualStyleBackColor = True
        '
        'dtgvTabela
        '
        Me.dtgvTabela.AllowUserToAddRows = False
        Me.dtgvTabela.AllowUserToOrderColumns = True
        Me.dtgvTabela.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtgvTabela.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
        Me.dtgvTabela.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dtgvTabela.Location = New System.Drawing.Point(3, 129)
        Me.dtgvTabela.MultiSelect = False
        Me.dtgvTabela.Name = "dtgvTabela"
        Me.dtgvTabela.Size = New System.Drawing.Size(657, 572)
        Me.dtgvTabela.TabIndex = 13
        '
        'MenuServidor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(687, 811)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblMensagem)
        Me.Controls.Add(Me.btnIntegracaoAutomatica)
        Me.Controls.Add(Me.btnImportaTabelaSelecionada)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MenuServidor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Menu Sped Fiscal (Servidor)"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents btnImportaTabelaSelecionada As System.Windows.Forms.Button
    Friend WithEvents btnIntegracaoAutomatica As System.Windows.Forms.Button
    Friend WithEvents lblMensagem As System.Windows.Forms.Label
    Friend WithEvents cboEmpresa As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents dtgvTabela As System.Windows.Forms.DataGridView
    Friend WithEvents btnDesmarcar As System.Windows.Forms.Button
    Friend WithEvents btnMarcar As System.Windows.Forms.Button
    Friend WithEvents lblConexao As System.Windows.Forms.Label
    Friend WithEvents txtCodigo As System.Windows.Forms.TextBox
    Friend WithEvents txtDataFinal As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDataInicial As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents VerificaConsistenciaDosDadosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents chkbMostraMensagem As System.Windows.Forms.CheckBox
    Friend WithEvents txtParcial As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
