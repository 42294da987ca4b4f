<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ExportaImportaDados
    Inherits System.Windows.Forms.Form

    'Form overrides Dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents grpbTabela As System.Windows.Forms.GroupBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents cboTabela As System.Windows.Forms.ComboBox
    Public WithEvents btnSair As System.Windows.Forms.Button
    Friend WithEvents dtgDados As System.Windows.Forms.DataGrid
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents cboOperador As System.Windows.Forms.ComboBox
    Public WithEvents txtCondicao As System.Windows.Forms.TextBox
    Public WithEvents cboCampo As System.Windows.Forms.ComboBox
    Public WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Public WithEvents cboUnidade As System.Windows.Forms.ComboBox
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents btnExporta As System.Windows.Forms.Button
    Public WithEvents btnImporta As System.Windows.Forms.Button
    Public WithEvents txtEmpresa As System.Windows.Forms.TextBox
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents txtCondicao2 As System.Windows.Forms.TextBox
    Public WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblConexao As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ExportaImportaDados))
        Me.grpbTabela = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboTabela = New System.Windows.Forms.ComboBox()
        Me.btnSair = New System.Windows.Forms.Button()
        Me.dtgDados = New System.Windows.Forms.DataGrid()
        Me.Frame1 = New System.Windows.Forms.GroupBox()
        Me.txtCondicao2 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtEmpresa = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboOperador = New System.Windows.Forms.ComboBox()
        Me.txtCondicao = New System.Windows.Forms.TextBox()
        Me.cboCampo = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cboUnidade = New System.Windows.Forms.ComboBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btnExporta = New System.Windows.Forms.Button()
        Me.btnImporta = New System.Windows.Forms.Button()
        Me.lblConexao = New System.Windows.Forms.Label()
        Me.grpbTabela.SuspendLayout()
        CType(Me.dtgDados, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Frame1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpbTabela
        '
        Me.grpbTabela.Controls.Add(Me.Label1)
        Me.grpbTabela.Controls.Add(Me.cboTabela)
        Me.grpbTabela.Location = New System.Drawing.Point(4, 4)
        Me.grpbTabela.Name = "grpbTabela"
        Me.grpbTabela.Size = New System.Drawing.Size(456, 40)
        Me.grpbTabela.TabIndex = 18
        Me.grpbTabela.TabStop = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(45, 17)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "&Tabelas"
        '
        'cboTabela
        '
        Me.cboTabela.BackColor = System.Drawing.SystemColors.Window
        Me.cboTabela.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboTabela.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTabela.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboTabela.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboTabela.Location = New System.Drawing.Point(64, 12)
        Me.cboTabela.Name = "cboTabela"
        Me.cboTabela.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboTabela.Size = New System.Drawing.Size(385, 22)
        Me.cboTabela.TabIndex = 3
        '
        'btnSair
        '
        Me.btnSair.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSair.BackColor = System.Drawing.SystemColors.Control
        Me.btnSair.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSair.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnSair.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnSair.Image = CType(resources.GetObject("btnSair.Image"), System.Drawing.Image)
        Me.btnSair.Location = New System.Drawing.Point(548, 4)
        Me.btnSair.Name = "btnSair"
        Me.btnSair.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSair.Size = New System.Drawing.Size(53, 57)
        Me.btnSair.TabIndex = 23
        Me.btnSair.Text = "&Sair"
        Me.btnSair.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnSair.UseVisualStyleBackColor = False
        '
        'dtgDados
        '
        Me.dtgDados.AlternatingBackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.dtgDados.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dtgDados.CaptionVisible = False
        Me.dtgDados.DataMember = ""
        Me.dtgDados.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.dtgDados.Location = New System.Drawing.Point(4, 208)
        Me.dtgDados.Name = "dtgDados"
        Me.dtgDados.ReadOnly = True
        Me.dtgDados.Size = New System.Drawing.Size(700, 276)
        Me.dtgDados.TabIndex = 24
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.txtCondicao2)
        Me.Frame1.Controls.Add(Me.Label7)
        Me.Frame1.Controls.Add(Me.txtEmpresa)
        Me.Frame1.Controls.Add(Me.Label6)
        Me.Frame1.Controls.Add(Me.cboOperador)
        Me.Frame1.Controls.Add(Me.txtCondicao)
        Me.Frame1.Controls.Add(Me.cboCampo)
        Me.Frame1.Controls.Add(Me.Label4)
        Me.Frame1.Controls.Add(Me.Label3)
        Me.Frame1.Controls.Add(Me.Label2)
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(4, 48)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(457, 124)
        Me.Frame1.TabIndex = 25
        Me.Frame1.TabStop = False
        Me.Frame1.Text = "Selecionar por..."
        '
        'txtCondicao2
        '
        Me.txtCondicao2.AcceptsReturn = True
        Me.txtCondicao2.BackColor = System.Drawing.SystemColors.Window
        Me.txtCondicao2.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCondicao2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCondicao2.Location = New System.Drawing.Point(80, 100)
        Me.txtCondicao2.MaxLength = 0
        Me.txtCondicao2.Name = "txtCondicao2"
        Me.txtCondicao2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCondicao2.Size = New System.Drawing.Size(368, 19)
        Me.txtCondicao2.TabIndex = 10
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.SystemColors.Control
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(8, 100)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(68, 17)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "Condição &2"
        '
        'txtEmpresa
        '
        Me.txtEmpresa.AcceptsReturn = True
        Me.txtEmpresa.BackColor = System.Drawing.SystemColors.Window
        Me.txtEmpresa.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtEmpresa.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtEmpresa.Location = New System.Drawing.Point(208, 72)
        Me.txtEmpresa.MaxLength = 0
        Me.txtEmpresa.Name = "txtEmpresa"
        Me.txtEmpresa.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtEmpresa.Size = New System.Drawing.Size(24, 19)
        Me.txtEmpresa.TabIndex = 8
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.SystemColors.Control
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(8, 76)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(196, 17)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "Empresa deve ser igual ao código"
        '
        'cboOperador
        '
        Me.cboOperador.BackColor = System.Drawing.SystemColors.Window
        Me.cboOperador.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboOperador.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOperador.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboOperador.Location = New System.Drawing.Point(64, 48)
        Me.cboOperador.Name = "cboOperador"
        Me.cboOperador.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboOperador.Size = New System.Drawing.Size(73, 21)
        Me.cboOperador.TabIndex = 4
        '
        'txtCondicao
        '
        Me.txtCondicao.AcceptsReturn = True
        Me.txtCondicao.BackColor = System.Drawing.SystemColors.Window
        Me.txtCondicao.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtCondicao.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtCondicao.Location = New System.Drawing.Point(208, 48)
        Me.txtCondicao.MaxLength = 0
        Me.txtCondicao.Name = "txtCondicao"
        Me.txtCondicao.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtCondicao.Size = New System.Drawing.Size(241, 19)
        Me.txtCondicao.TabIndex = 6
        '
        'cboCampo
        '
        Me.cboCampo.BackColor = System.Drawing.SystemColors.Window
        Me.cboCampo.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboCampo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCampo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboCampo.Location = New System.Drawing.Point(64, 20)
        Me.cboCampo.Name = "cboCampo"
        Me.cboCampo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboCampo.Size = New System.Drawing.Size(385, 21)
        Me.cboCampo.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.SystemColors.Control
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(8, 52)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(49, 17)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "O&perador"
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.SystemColors.Control
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(156, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(53, 17)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Co&ndição"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(8, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(45, 17)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "&Campo"
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.BackColor = System.Drawing.SystemColors.Control
        Me.btnOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOk.Image = CType(resources.GetObject("btnOk.Image"), System.Drawing.Image)
        Me.btnOk.Location = New System.Drawing.Point(488, 4)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOk.Size = New System.Drawing.Size(49, 57)
        Me.btnOk.TabIndex = 26
        Me.btnOk.Text = "&Ok"
        Me.btnOk.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnOk.UseVisualStyleBackColor = False
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.cboUnidade)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Location = New System.Drawing.Point(468, 84)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(232, 44)
        Me.GroupBox1.TabIndex = 27
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Unidade Secundária"
        '
        'cboUnidade
        '
        Me.cboUnidade.BackColor = System.Drawing.SystemColors.Window
        Me.cboUnidade.Cursor = System.Windows.Forms.Cursors.Default
        Me.cboUnidade.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboUnidade.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboUnidade.Location = New System.Drawing.Point(64, 15)
        Me.cboUnidade.Name = "cboUnidade"
        Me.cboUnidade.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cboUnidade.Size = New System.Drawing.Size(160, 21)
        Me.cboUnidade.TabIndex = 6
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.SystemColors.Control
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(8, 19)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(49, 17)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "&Unidade"
        '
        'btnExporta
        '
        Me.btnExporta.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExporta.BackColor = System.Drawing.SystemColors.Control
        Me.btnExporta.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnExporta.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnExporta.Image = CType(resources.GetObject("btnExporta.Image"), System.Drawing.Image)
        Me.btnExporta.Location = New System.Drawing.Point(624, 48)
        Me.btnExporta.Name = "btnExporta"
        Me.btnExporta.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnExporta.Size = New System.Drawing.Size(76, 40)
        Me.btnExporta.TabIndex = 28
        Me.btnExporta.Text = "&Exporta"
        Me.btnExporta.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnExporta.UseVisualStyleBackColor = False
        '
        'btnImporta
        '
        Me.btnImporta.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImporta.BackColor = System.Drawing.SystemColors.Control
        Me.btnImporta.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnImporta.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnImporta.Image = CType(resources.GetObject("btnImporta.Image"), System.Drawing.Image)
        Me.btnImporta.Location = New System.Drawing.Point(624, 4)
        Me.btnImporta.Name = "btnImporta"
        Me.btnImporta.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnImporta.Size = New System.Drawing.Size(76, 40)
        Me.btnImporta.TabIndex = 29
        Me.btnImporta.Text = "&Importa"
        Me.btnImporta.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.btnImporta.UseVisualStyleBackColor = False
        '
        'lblConexao
        '
        Me.lblConexao.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblConexao.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.lblConexao.ForeColor = System.Drawing.Color.Black
        Me.lblConexao.Location = New System.Drawing.Point(12, 176)
        Me.lblConexao.Name = "lblConexao"
        Me.lblConexao.Size = New System.Drawing.Size(650, 29)
        Me.lblConexao.TabIndex = 30
        Me.lblConexao.Text = "Conexão: "
        Me.lblConexao.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ExportaImportaDados
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(708, 490)
        Me.Controls.Add(Me.lblConexao)
        Me.Controls.Add(Me.btnImporta)
        Me.Controls.Add(Me.btnExporta)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.Frame1)
        Me.Controls.Add(Me.dtgDados)
        Me.Controls.Add(Me.btnSair)
        Me.Controls.Add(Me.grpbTabela)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ExportaImportaDados"
        Me.Text = "Exporta / Importa Dados"
        Me.grpbTabela.ResumeLayout(False)
        CType(Me.dtgDados, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Frame1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
