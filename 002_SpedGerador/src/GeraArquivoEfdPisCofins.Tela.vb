Option Explicit On

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnSair = New System.Windows.Forms.Button()
        Me.grpbDados = New System.Windows.Forms.GroupBox()
        Me.chkbGeraCupom = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtNumeroReciboAnterior = New System.Windows.Forms.TextBox()
        Me.txtCodigo = New System.Windows.Forms.TextBox()
        Me.chkbGeraZerado = New System.Windows.Forms.CheckBox()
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
        Me.btnRecalculaPisCofins = New System.Windows.Forms.Button()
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
        Me.grpbDados.Controls.Add(Me.chkbGeraCupom)
        Me.grpbDados.Controls.Add(Me.Label5)
        Me.grpbDados.Controls.Add(Me.txtNumeroReciboAnterior)
        Me.grpbDados.Controls.Add(Me.txtCodigo)
        Me.grpbDados.Controls.Add(Me.chkbGeraZerado)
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
        'chkbGeraCupom
        '
        Me.chkbGeraCupom.AutoSize = True
        Me.chkbGeraCupom.Checked = True
        Me.chkbGeraCupom.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkbGeraCupom.Location = New System.Drawing.Point(472, 47)
        Me.chkbGeraCupom.Name = "chkbGeraCupom"
        Me.chkbGeraCupom.Size = New System.Drawing.Size(115, 17)
        Me.chkbGeraCupom.TabIndex = 17
        Me.chkbGeraCupom.Text = "Gera &Cupom Fiscal"
        Me.chkbGeraCupom.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 108)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(77, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "N.Rec.Anterior"
        '
        'txtNumeroReciboAnterior
        '
        Me.txtNumeroReciboAnterior.Location = New System.Drawing.Point(237, 105)
        Me.txtNumeroReciboAnterior.MaxLength = 60
        Me.txtNumeroReciboAnterior.Name = "txtNumeroReciboAnterior"
        Me.txtNumeroReciboAnterior.Size = New System.Drawing.Size(418, 20)
        Me.txtNumeroReciboAnterior.TabIndex = 15
        '
        'txtCodigo
        '
        Me.txtCodigo.Location = New System.Drawing.Point(177, 19)
        Me.txtCodigo.MaxLength = 4
        Me.txtCodigo.Name = "txtCodigo"
        Me.txtCodigo.Size = New System.Drawing.Size(54, 20)
        Me.txtCodigo.TabIndex = 14
        '
        'chkbGeraZerado
        '
        Me.chkbGeraZerado.AutoSize = True
        Me.chkbGeraZerado.Location = New System.Drawing.Point(607, 47)
        Me.chkbGeraZerado.Name = "chkbGeraZerado"
        Me.chkbGeraZerado.Size = New System.Drawing.Size(86, 17)
        Me.chkbGeraZerado.TabIndex = 12
        Me.chkbGeraZerado.Text = "Gera &Zerado"
        Me.chkbGeraZerado.UseVisualStyleBackColor = True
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
        Me.dtgvTabela.Location = New System.Drawing.Point(6, 131)
        Me.dtgvTabela.MultiSelect = False
        Me.dtgvTabela.Name = "dtgvTabela"
        Me.dtgvTabela.Size = New System.Drawing.Size(747, 233)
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
        Me.txtDataFinal.Location = New System.Drawing.Point(653, 79)
        Me.txtDataFinal.MaxLength = 10
        Me.txtDataFinal.Name = "txtDataFinal"
        Me.txtDataFinal.Size = New System.Drawing.Size(100, 20)
        Me.txtDataFinal.TabIndex = 7
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(559, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Data &Final"
        '
        'txtDataInicial
        '
        Me.txtDataInicial.Location = New System.Drawing.Point(237, 79)
        Me.txtDataInicial.MaxLength = 10
        Me.txtDataInicial.Name = "txtDataInicial"
        Me.txtDataInicial.Size = New System.Drawing.Size(100, 20)
        Me.txtDataInicial.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 82)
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
        Me.rbtArquivoSubstituto.Location = New System.Drawing.Point(325, 47)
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
        Me.rbtArquivoOriginal.Location = New System.Drawing.Point(237, 47)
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
        'btnRecalculaPisCofins
        '
        Me.btnRecalculaPisCofins.Location = New System.Drawing.Point(291, 388)
        Me.btnRecalculaPisCofins.Name = "btnRecalculaPisCofins"
        Me.btnRecalculaPisCofins.Size = New System.Drawing.Size(199, 23)
        Me.btnRecalculaPisCofins.TabIndex = 5
        Me.btnRecalculaPisCofins.Text = "Recalcula Pis/Cofins"
        Me.btnRecalculaPisCofins.UseVisualStyleBackColor = True
        '
        'btnUpload
        '
        Me.btnUpload.Location = New System.Drawing.Point(551, 388)
        Me.btnUpload.Name = "btnUpload"
        Me.btnUpload.Size = New System.Drawing.Size(75, 64)
        Me.btnUpload.TabIndex = 6
        Me.btnUpload.Text = "Upload"
        Me.btnUpload.UseVisualStyleBackColor = True
        '
        'chkEnviarEmail
        '
        Me.chkEnviarEmail.AutoSize = True
        Me.chkEnviarEmail.Checked = True
        Me.chkEnviarEmail.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnviarEmail.Location = New System.Drawing.Point(291, 435)
        Me.chkEnviarEmail.Name = "chkEnviarEmail"
        Me.chkEnviarEmail.Size = New System.Drawing.Size(169, 17)
        Me.chkEnviarEmail.TabIndex = 7
        Me.chkEnviarEmail.Text = "Enviar Email Automaticamente"
        Me.chkEnviarEmail.UseVisualStyleBackColor = True
        '
        'GeraArquivoEfdPisCofins
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 509)
        Me.Controls.Add(Me.chkEnviarEmail)
        Me.Controls.Add(Me.btnUpload)
        Me.Controls.Add(Me.btnRecalculaPisCofins)
        Me.Controls.Add(Me.lblMensagem)
        Me.Controls.Add(Me.grpbDados)
        Me.Controls.Add(Me.btnSair)
        Me.Controls.Add(Me.btnOk)
        Me.Name = "GeraArquivoEfdPisCofins"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Gera Arquivo EFD Contribuições (PIS/COFINS)"
        Me.grpbDados.ResumeLayout(False)
        Me.grpbDados.PerformLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    ''' <summary>
    ''' Runs when the form first loads: it clears the shared company values, fills the company combo
    ''' from the Azure database and puts focus on the code box.
    ''' </summary>
    Private Sub GeraArquivoEfdPisCofins_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        PreparaData()

        ' The global company is reset to a neutral value on every load, so a company chosen in an
        ' earlier session is not reused until DefineEmpresa sets it again.
        gFuncoesDiversas.gEmpresaAzure = 0
        gFuncoesDiversas.gEmpresaBD = 0
        gFuncoesDiversas.gEmpresaRazaoSocial = "Nao Identificada"

        If gConexaoAzure.AbreConexao Then

            ' The display text joins the two name columns, so "ABC Ltda" and "ABC" become "ABC
            ' Ltda (ABC)"; under the default T-SQL setting, a NULL in either column makes the
            ' whole Nome NULL.
            lSQL = "SELECT Codigo, [Razao Social] + ' (' + [Nome Fantasia] + ')' AS Nome"

            lSQL = lSQL & " FROM Empresa"

            ' Companies flagged as either fuel station or convenience store are listed; the
            ' boolean literal is formatted for the Azure database.
            lSQL = lSQL & " WHERE [Tipo de Empresa Posto] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)
            lSQL = lSQL & " OR [Tipo de Empresa Conveniencia] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)

            ' The ORDER BY uses the alias Nome, which T-SQL allows, so the list is sorted by the
            ' combined text and not by Razao Social alone.
            lSQL = lSQL & " ORDER BY Nome"

            cboEmpresa.DisplayMember = "Nome"
            cboEmpresa.ValueMember = "Codigo"

            ' DisplayMember and ValueMember are set before DataSource so that SelectedValue
            ' returns Codigo as soon as the list is bound.
            cboEmpresa.DataSource = (gConexaoAzure.MontaDS(lSQL, "Cliente").Tables(0).DefaultView)

            ' The connection is closed right after binding, so it stays open only for this one
            ' query.
            gConexaoAzure.FechaConexao()

        Else
            ' A failed connection ends the whole application with End right after logging, so
            ' nothing below runs and the form never opens without its company list.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)

            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".Menu_Load Erro ao conectar com o Azure.", "", "")
            End
        End If

        ' Typing starts in the four-character code box, not in the combo.
        Me.ActiveControl = txtCodigo

    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        ' The start time is recorded only on the OK path; the recalculation button does not set
        ' it.
        lHoraInicial = TimeOfDay

        ' The OK path passes True to ValidaCampos and the recalculation path passes False, so the
        ' two buttons do not validate the same way.
        If ValidaCampos(True) = True Then
            ' DefineEmpresa runs only after validation passes, and processing starts only if it
            ' also returns True; if either fails, the click does nothing more.
            If DefineEmpresa() = True Then
                ProcessaArquivoSpedFiscal()
            End If
        End If


    End Sub

    Private Sub btnRecalculaPisCofins_Click(sender As Object, e As EventArgs) Handles btnRecalculaPisCofins.Click

        If ValidaCampos(False) = True Then
            If DefineEmpresa() = True Then
                ' This uses the same two-step check as OK, but with the other validation mode
                ' before the recalculation loop.
                LoopRecalculaPisCofins()

            End If
        End If
    End Sub

    Private Sub btnSair_Click(sender As Object, e As EventArgs) Handles btnSair.Click

        Me.Close()
    End Sub

    Private Sub txtDataInicial_GotFocus(sender As Object, e As EventArgs) Handles txtDataInicial.GotFocus
        ' Unmasking on entry and masking again on LostFocus means the text is shown bare only
        ' while the box has focus.
        txtDataInicial.Text = gFuncoesDiversas.DesmascaraData(txtDataInicial.Text)
        ' The unmasked text is shown while editing, and the first four characters are selected so
        ' the user types over them; LostFocus puts the mask back.
        txtDataInicial.Select(0, 4)
    End Sub

    Private Sub txtDataInicial_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtDataInicial.KeyPress
        Dim lKeyAscii As Short

        ' Captura o valor associado à tecla pressionada e armazena em lKeyAscii
        lKeyAscii = Asc(e.KeyChar)

        ' Caso seja pressionado a tecla ENTER (código 13), anula essa tecla e move o foco para o próximo campo
        If lKeyAscii = 13 Then
            ' Setting the code to zero marks Enter for suppression further down, after
            ' ValidaInteiro has also seen the value.
            lKeyAscii = 0
            ' Focus moves on before the key is suppressed, so Enter works like Tab here.
            txtDataFinal.Focus()
        End If

        ' Se o caractere digitado é um inteiro, incluir em lKeyAscii o valor ASCII do caractere digitado
        gFuncoesDiversas.ValidaInteiro(lKeyAscii)

        ' lKeyAscii is never copied back to e.KeyChar, so an accepted key goes in unchanged; only
        ' a value of zero suppresses it.
        If lKeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtDataInicial_LostFocus(sender As Object, e As EventArgs) Handles txtDataInicial.LostFocus

        txtDataInicial.Text = gFuncoesDiversas.MascaraData(txtDataInicial.Text)

    End Sub

    Private Sub txtDataFinal_GotFocus(sender As Object, e As EventArgs) Handles txtDataFinal.GotFocus
        txtDataFinal.Text = gFuncoesDiversas.DesmascaraData(txtDataFinal.Text)
        ' This selects the same first four characters as the initial date box, so typing replaces
        ' them.
        txtDataFinal.Select(0, 4)
    End Sub

    ''' <summary>
    ''' This mirrors the initial date handler, except that Enter goes to the OK button instead of
    ''' the next text box.
    ''' </summary>
    Private Sub txtDataFinal_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtDataFinal.KeyPress

        Dim lKeyAscii As Short

        ' Captura o valor associado à tecla pressionada e armazena em lKeyAscii
        lKeyAscii = Asc(e.KeyChar)

        ' Caso seja pressionado a tecla ENTER (código 13), anula essa tecla e move o foco para o botão OK
        If lKeyAscii = 13 Then
            lKeyAscii = 0
            ' Focusing OK does not click it; the user has to press Enter again on the focused
            ' button to start processing.
            btnOk.Focus()
        End If

        ' Se o caractere digitado é um inteiro, incluir em lKeyAscii o valor ASCII do caractere digitado
        gFuncoesDiversas.ValidaInteiro(lKeyAscii)

        ' As in the initial date box, a key left at zero is swallowed, and any other key is passed
        ' through unchanged.
        If lKeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub


End Class
