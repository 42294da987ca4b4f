Imports System.Data.SqlClient

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    'NOTA: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnSair = New System.Windows.Forms.Button()
        Me.grpbDados = New System.Windows.Forms.GroupBox()
        Me.txtDataInventario = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.chkbGeraLmcZerado = New System.Windows.Forms.CheckBox()
        Me.txtCodigo = New System.Windows.Forms.TextBox()
        Me.chkbGeraInventario = New System.Windows.Forms.CheckBox()
        Me.chkbGeraCupom = New System.Windows.Forms.CheckBox()
        Me.chkbGeraLMC = New System.Windows.Forms.CheckBox()
        Me.dtgvTabela = New System.Windows.Forms.DataGridView()
        Me.cboEmpresa = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtDataFinal = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDataInicial = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.rbtArquivoSubstituto = New System.Windows.Forms.RadioButton()
        Me.rbtArquivoOriginal = New System.Windows.Forms.RadioButton()
        Me.lblMensagem = New System.Windows.Forms.Label()
        Me.btnUpload = New System.Windows.Forms.Button()
        Me.chkEnviarEmail = New System.Windows.Forms.CheckBox()
        Me.grpbDados.SuspendLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(29, 388)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(75, 64)
        Me.btnOk.TabIndex = 0
        Me.btnOk.Text = "&OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnSair
        '
        Me.btnSair.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSair.Location = New System.Drawing.Point(675, 388)
        Me.btnSair.Name = "btnSair"
        Me.btnSair.Size = New System.Drawing.Size(75, 64)
        Me.btnSair.TabIndex = 1
        Me.btnSair.Text = "&Sair"
        Me.btnSair.UseVisualStyleBackColor = True
        '
        'grpbDados
        '
        Me.grpbDados.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpbDados.Controls.Add(Me.txtDataInventario)
        Me.grpbDados.Controls.Add(Me.Label5)
        Me.grpbDados.Controls.Add(Me.chkbGeraLmcZerado)
        Me.grpbDados.Controls.Add(Me.txtCodigo)
        Me.grpbDados.Controls.Add(Me.chkbGeraInventario)
        Me.grpbDados.Controls.Add(Me.chkbGeraCupom)
        Me.grpbDados.Controls.Add(Me.chkbGeraLMC)
        Me.grpbDados.Controls.Add(Me.dtgvTabela)
        Me.grpbDados.Controls.Add(Me.cboEmpresa)
        Me.grpbDados.Controls.Add(Me.Label4)
        Me.grpbDados.Controls.Add(Me.txtDataFinal)
        Me.grpbDados.Controls.Add(Me.Label3)
        Me.grpbDados.Controls.Add(Me.txtDataInicial)
        Me.grpbDados.Controls.Add(Me.Label2)
        Me.grpbDados.Controls.Add(Me.Label1)
        Me.grpbDados.Controls.Add(Me.rbtArquivoSubstituto)
        Me.grpbDados.Controls.Add(Me.rbtArquivoOriginal)
        Me.grpbDados.Location = New System.Drawing.Point(12, 12)
        Me.grpbDados.Name = "grpbDados"
        Me.grpbDados.Size = New System.Drawing.Size(759, 370)
        Me.grpbDados.TabIndex = 2
        Me.grpbDados.TabStop = False
        '
        'txtDataInventario
        '
        Me.txtDataInventario.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDataInventario.Location = New System.Drawing.Point(638, 116)
        Me.txtDataInventario.MaxLength = 10
        Me.txtDataInventario.Name = "txtDataInventario"
        Me.txtDataInventario.Size = New System.Drawing.Size(100, 20)
        Me.txtDataInventario.TabIndex = 17
        '
        'Label5
        '
        Me.Label5.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(540, 119)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "Data &Inventario"
        '
        'chkbGeraLmcZerado
        '
        Me.chkbGeraLmcZerado.AutoSize = True
        Me.chkbGeraLmcZerado.Location = New System.Drawing.Point(494, 46)
        Me.chkbGeraLmcZerado.Name = "chkbGeraLmcZerado"
        Me.chkbGeraLmcZerado.Size = New System.Drawing.Size(111, 17)
        Me.chkbGeraLmcZerado.TabIndex = 15
        Me.chkbGeraLmcZerado.Text = "Gera LMC Zerado"
        Me.chkbGeraLmcZerado.UseVisualStyleBackColor = True
        '
        'txtCodigo
        '
        Me.txtCodigo.Location = New System.Drawing.Point(177, 19)
        Me.txtCodigo.MaxLength = 4
        Me.txtCodigo.Name = "txtCodigo"
        Me.txtCodigo.Size = New System.Drawing.Size(54, 20)
        Me.txtCodigo.TabIndex = 14
        '
        'chkbGeraInventario
        '
        Me.chkbGeraInventario.AutoSize = True
        Me.chkbGeraInventario.Location = New System.Drawing.Point(360, 114)
        Me.chkbGeraInventario.Name = "chkbGeraInventario"
        Me.chkbGeraInventario.Size = New System.Drawing.Size(99, 17)
        Me.chkbGeraInventario.TabIndex = 13
        Me.chkbGeraInventario.Text = "Gera Inven&tario"
        Me.chkbGeraInventario.UseVisualStyleBackColor = True
        '
        'chkbGeraCupom
        '
        Me.chkbGeraCupom.AutoSize = True
        Me.chkbGeraCupom.Checked = True
        Me.chkbGeraCupom.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbGeraCupom.Location = New System.Drawing.Point(638, 46)
        Me.chkbGeraCupom.Name = "chkbGeraCupom"
        Me.chkbGeraCupom.Size = New System.Drawing.Size(115, 17)
        Me.chkbGeraCupom.TabIndex = 12
        Me.chkbGeraCupom.Text = "Gera &Cupom Fiscal"
        Me.chkbGeraCupom.UseVisualStyleBackColor = True
        '
        'chkbGeraLMC
        '
        Me.chkbGeraLMC.AutoSize = True
        Me.chkbGeraLMC.Checked = True
        Me.chkbGeraLMC.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbGeraLMC.Location = New System.Drawing.Point(357, 46)
        Me.chkbGeraLMC.Name = "chkbGeraLMC"
        Me.chkbGeraLMC.Size = New System.Drawing.Size(131, 17)
        Me.chkbGeraLMC.TabIndex = 11
        Me.chkbGeraLMC.Text = "Gera Registro do &LMC"
        Me.chkbGeraLMC.UseVisualStyleBackColor = True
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
        Me.dtgvTabela.Location = New System.Drawing.Point(6, 142)
        Me.dtgvTabela.MultiSelect = False
        Me.dtgvTabela.Name = "dtgvTabela"
        Me.dtgvTabela.Size = New System.Drawing.Size(747, 222)
        Me.dtgvTabela.TabIndex = 10
        '
        'cboEmpresa
        '
        Me.cboEmpresa.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboEmpresa.FormattingEnabled = True
        Me.cboEmpresa.Location = New System.Drawing.Point(237, 19)
        Me.cboEmpresa.Name = "cboEmpresa"
        Me.cboEmpresa.Size = New System.Drawing.Size(516, 21)
        Me.cboEmpresa.TabIndex = 9
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 13)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "&Empresa"
        '
        'txtDataFinal
        '
        Me.txtDataFinal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDataFinal.Location = New System.Drawing.Point(431, 79)
        Me.txtDataFinal.MaxLength = 10
        Me.txtDataFinal.Name = "txtDataFinal"
        Me.txtDataFinal.Size = New System.Drawing.Size(100, 20)
        Me.txtDataFinal.TabIndex = 7
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(354, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Data &Final"
        '
        'txtDataInicial
        '
        Me.txtDataInicial.Location = New System.Drawing.Point(177, 79)
        Me.txtDataInicial.MaxLength = 10
        Me.txtDataInicial.Name = "txtDataInicial"
        Me.txtDataInicial.Size = New System.Drawing.Size(100, 20)
        Me.txtDataInicial.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 82)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(60, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Data &Inicial"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 47)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(171, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Finalidade do Arquivo de Remessa"
        '
        'rbtArquivoSubstituto
        '
        Me.rbtArquivoSubstituto.AutoSize = True
        Me.rbtArquivoSubstituto.Location = New System.Drawing.Point(265, 47)
        Me.rbtArquivoSubstituto.Name = "rbtArquivoSubstituto"
        Me.rbtArquivoSubstituto.Size = New System.Drawing.Size(72, 17)
        Me.rbtArquivoSubstituto.TabIndex = 2
        Me.rbtArquivoSubstituto.Text = "S&ubstituto"
        Me.rbtArquivoSubstituto.UseVisualStyleBackColor = True
        '
        'rbtArquivoOriginal
        '
        Me.rbtArquivoOriginal.AutoSize = True
        Me.rbtArquivoOriginal.Checked = True
        Me.rbtArquivoOriginal.Location = New System.Drawing.Point(189, 47)
        Me.rbtArquivoOriginal.Name = "rbtArquivoOriginal"
        Me.rbtArquivoOriginal.Size = New System.Drawing.Size(60, 17)
        Me.rbtArquivoOriginal.TabIndex = 0
        Me.rbtArquivoOriginal.TabStop = True
        Me.rbtArquivoOriginal.Text = "O&riginal"
        Me.rbtArquivoOriginal.UseVisualStyleBackColor = True
        '
        'lblMensagem
        '
        Me.lblMensagem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMensagem.Location = New System.Drawing.Point(31, 462)
        Me.lblMensagem.Name = "lblMensagem"
        Me.lblMensagem.Size = New System.Drawing.Size(719, 39)
        Me.lblMensagem.TabIndex = 4
        Me.lblMensagem.Text = "Mensagem"
        '
        'btnUpload
        '
        Me.btnUpload.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnUpload.Location = New System.Drawing.Point(347, 388)
        Me.btnUpload.Name = "btnUpload"
        Me.btnUpload.Size = New System.Drawing.Size(75, 64)
        Me.btnUpload.TabIndex = 5
        Me.btnUpload.Text = "Upload"
        Me.btnUpload.UseVisualStyleBackColor = True
        '
        'chkEnviarEmail
        '
        Me.chkEnviarEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkEnviarEmail.AutoSize = True
        Me.chkEnviarEmail.Checked = True
        Me.chkEnviarEmail.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnviarEmail.Location = New System.Drawing.Point(429, 411)
        Me.chkEnviarEmail.Name = "chkEnviarEmail"
        Me.chkEnviarEmail.Size = New System.Drawing.Size(169, 17)
        Me.chkEnviarEmail.TabIndex = 6
        Me.chkEnviarEmail.Text = "Enviar Email Automaticamente"
        Me.chkEnviarEmail.UseVisualStyleBackColor = True
        '
        'GeraArquivoSpedFiscal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 509)
        Me.Controls.Add(Me.chkEnviarEmail)
        Me.Controls.Add(Me.btnUpload)
        Me.Controls.Add(Me.lblMensagem)
        Me.Controls.Add(Me.grpbDados)
        Me.Controls.Add(Me.btnSair)
        Me.Controls.Add(Me.btnOk)
        Me.Name = "GeraArquivoSpedFiscal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Gera Arquivo do Sped Fiscal"
        Me.grpbDados.ResumeLayout(False)
        Me.grpbDados.PerformLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Private Sub GeraArquivoSpedFiscal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        btnUpload.Enabled = False
        PreparaData()

        ' Company globals are reset before any company is chosen.
        gFuncoesDiversas.gEmpresaAzure = 0
        gFuncoesDiversas.gEmpresaBD = 0
        gFuncoesDiversas.gEmpresaRazaoSocial = "Nao Identificada"

        If gConexaoAzure.AbreConexao() Then
            ' A null trade name or company name is treated as empty, so Nome is never null.
            lSQL = "SELECT Codigo, ISNULL([Razao Social], '') + ' (' + ISNULL([Nome Fantasia], '') + ')' AS Nome"
            lSQL &= " FROM Empresa"
            ' The boolean literal is formatted for the Azure database type.
            lSQL &= " WHERE [Tipo de Empresa Posto] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)
            ' With OR, a company is listed if it has either flag set; one with both flags still
            ' gives a single row.
            lSQL &= " OR [Tipo de Empresa Conveniencia] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)
            ' ORDER BY can use the Nome alias from the SELECT list, so companies sort by the
            ' combined "Razao Social (Nome Fantasia)" text, e.g. "Posto Alfa (Alfa)" before "Posto
            ' Beta (Beta)".
            lSQL &= " ORDER BY Nome"

            ' Display and value members are set before DataSource, so the list binds once with the
            ' right columns instead of rebinding when they change.
            cboEmpresa.DisplayMember = "Nome"
            cboEmpresa.ValueMember = "Codigo"
            ' Only the first table of the returned DataSet is bound, through its DefaultView.
            cboEmpresa.DataSource = gConexaoAzure.MontaDS(lSQL, "Cliente").Tables(0).DefaultView

            ' The list keeps the filled DataView, so the connection can close here.
            gConexaoAzure.FechaConexao()
        Else
            ' The form cannot work without the company list, so a failed connection logs the error
            ' and ends the whole application, not just this form.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".Menu_Load Erro ao conectar com o Azure.", "", "")
            End
        End If

        ' Focus starts on the company code field, which takes at most four characters.
        ActiveControl = txtCodigo

    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        ' The start time is taken at the click, before validation and company lookup, so it marks
        ' when the user asked for the file, not when generation began.
        lHoraInicial = TimeOfDay

        ' The company is resolved only after the fields are valid, and the file is generated only
        ' if both succeed.
        If ValidaCampos() Then
            ' DefineEmpresa runs only after ValidaCampos returns True, and
            ' ProcessaArquivoSpedFiscal only after DefineEmpresa also returns True; a False from
            ' either ends the click with nothing generated.
            If DefineEmpresa() Then
                ProcessaArquivoSpedFiscal()
            End If
        End If

    End Sub

End Class
