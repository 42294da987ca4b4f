Imports BrabeRio

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ImportaNuvemParaCliente
    Inherits System.Windows.Forms.Form

    'Variável de SQL
    Private lSQL As String
    'Varivel StringBuilder
    Private lSbSQL As New System.Text.StringBuilder
    'Conexão com SGP
    Private lConexaoSgp As cConexaoSgp
    'Conexão Postgree
    Private lConexaoPostgre As cConexaoPostgre
    'Conexão SGP na Nuvem - Fonte
    Private lConexaoSgpNuvem As cConexaoSgpNuvem

    'Objeto de Configuração Diversa (Auxiliar)
    Private lConfiguracaoDiversa As New cConfiguracaoDiversa
    'Objeto de Cliente
    Private lCliente As New cCliente
    'Objeto de Fornecedor
    Private lFornecedor As New cFornecedor
    'Objeto de Empresa
    Private lEmpresa As New cEmpresa
    'Objeto de Entrada Combustivel
    Private lEntradaCombustivel As New cEntradaCombustivel
    'Objeto de Medicao de Combustivel
    Private lMedicaoCombustivel As New cMedicaoCombustivel
    'Objeto de MovimentoBico
    Private lMovimentoBico As New cMovimentoBico
    'Objeto de Movimento de Cartao
    Private lMovimentoCartao As New cMovimentoCartao
    'Objeto de MovimentoNotafiscalAguaEnergia
    Private lMovimentoNotaFiscalAguaEnergia As New cMovimentoNotaFiscalAguaEnergia
    'Objeto de MovimentoCupomFiscalCabecalho
    Private lMovimentoCupomFiscalCabecalho As New cMovimentoCupomFiscalCabecalho
    'Objeto de MovimentoCupomFiscalItem
    Private lMovimentoCupomFiscalItem As New cMovimentoCupomFiscalItem
    'Objeto de MovimentoNotaFiscalCabecalho
    Private lMovimentoNotaFiscalCabecalho As New cMovimentoNotaFiscalCabecalho
    'Objeto de MovimentoNotaFiscalItem
    Private lMovimentoNotaFiscalItem As New cMovimentoNotaFiscalItem
    'Objeto de MovimentoReducaoZ
    Private lMovimentoReducaoZ As New cMovimentoReducaoZ
    'Objeoto de Produto
    Private lProduto As New cProduto
    'Objeto de Produto Grupo
    Private lProdutoGrupo As New cProdutoGrupo
    'Objeto de Produto Inventario
    Private lProdutoInventario As New cProdutoInventario

    ''' <summary>
    ''' Created along with the other business objects when the form is constructed, so it is never
    ''' Nothing while the form exists.
    ''' </summary>
    Private lIntegracaoNuvem As New cIntegracaoNuvem

    ''' <summary>
    ''' Date is a value type, so these three hold Date.MinValue, not Nothing, until code assigns
    ''' them.
    ''' </summary>
    Private lDataInicial As Date
    Private lDataFinal As Date
    Private lDataInventario As Date

    'Verificando se as colunas da GridView foram criadas
    Private lColunaGridTabelaCriada As Boolean = False

    ''' <summary>
    ''' These views are declared without New, so each stays Nothing until a DataView is assigned,
    ''' and any member access before that throws NullReferenceException.
    ''' </summary>
    Private lDvAuxiliar As DataView
    Private lDvCliente As DataView
    Private lDvCupomFiscal As DataView
    Private lDvProduto As DataView
    Private lDvEntradaCab As DataView
    Private lDvReducaoZ As DataView
    Private lDvFornecedor As DataView

    ''' <summary>
    ''' Starts as an empty DataSet with no tables; tables must be added before any lookup by name or
    ''' index.
    ''' </summary>
    Private dsTabela As New DataSet

    ''' <summary>
    ''' InitializeComponent must run before any control is used. The field initializers with New
    ''' have already run by then.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure MyBase.Dispose runs even if disposing the components
        ' throws, so the form's own handle and resources are still released.
        Try
            ' This InitializeComponent never assigns components, so it stays Nothing and this
            ' check skips the call.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Control disposal also disposes child controls, so this call releases Panel1 and
            ' everything inside it, including the grid and the text boxes.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnImportaTabelaSelecionada = New System.Windows.Forms.Button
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
        Me.Panel1.SuspendLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnImportaTabelaSelecionada
        '
        Me.btnImportaTabelaSelecionada.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnImportaTabelaSelecionada.Location = New System.Drawing.Point(12, 659)
        Me.btnImportaTabelaSelecionada.Name = "btnImportaTabelaSelecionada"
        Me.btnImportaTabelaSelecionada.Size = New System.Drawing.Size(301, 23)
        Me.btnImportaTabelaSelecionada.TabIndex = 14
        Me.btnImportaTabelaSelecionada.Text = "Importação das &Tabelas Selecionadas"
        Me.btnImportaTabelaSelecionada.UseVisualStyleBackColor = True
        '
        'lblMensagem
        '
        Me.lblMensagem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMensagem.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMensagem.ForeColor = System.Drawing.Color.Blue
        Me.lblMensagem.Location = New System.Drawing.Point(12, 685)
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
        Me.Panel1.Location = New System.Drawing.Point(12, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(663, 641)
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
        Me.dtgvTabela.Size = New System.Drawing.Size(657, 509)
        Me.dtgvTabela.TabIndex = 13
        '
        'ImportaNuvemParaCliente
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(687, 733)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.lblMensagem)
        Me.Controls.Add(Me.btnImportaTabelaSelecionada)
        Me.Name = "ImportaNuvemParaCliente"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Importa Dados da Núvem para BD do Cliente"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' These fields are WithEvents so that Handles clauses can bind to them. Assigning a new
    ''' control to one of them moves its handlers to the new control.
    ''' </summary>
    Friend WithEvents btnImportaTabelaSelecionada As System.Windows.Forms.Button
    ''' <summary>
    ''' Anchored to the bottom, left and right, so it keeps its place below the panel and widens
    ''' with the form. It starts with the text "Mensagem" in bold blue.
    ''' </summary>
    Friend WithEvents lblMensagem As System.Windows.Forms.Label
    Friend WithEvents cboEmpresa As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' The ampersand in "&amp;Empresa" makes Alt+E move focus to the next control in tab order.
    ''' With TabIndex 0, that control is txtCodigo at TabIndex 1, not the combo box.
    ''' </summary>
    Friend WithEvents Label4 As System.Windows.Forms.Label
    ''' <summary>
    ''' Anchored on all four sides, so it grows with the form. It holds every input except the
    ''' import button and the message label, which sit below it.
    ''' </summary>
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    ''' <summary>
    ''' AllowUserToAddRows is False, so there is no trailing blank new row, and MultiSelect is
    ''' False, so only one row can be selected at a time.
    ''' </summary>
    Friend WithEvents dtgvTabela As System.Windows.Forms.DataGridView
    Friend WithEvents btnDesmarcar As System.Windows.Forms.Button
    Friend WithEvents btnMarcar As System.Windows.Forms.Button
    ''' <summary>
    ''' Starts with the text "Conexão: " and stretches horizontally with the panel.
    ''' </summary>
    Friend WithEvents lblConexao As System.Windows.Forms.Label
    Friend WithEvents txtCodigo As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Anchored top and right, so it moves with the right edge while txtDataInicial stays at the
    ''' left. Both accept at most 10 characters.
    ''' </summary>
    Friend WithEvents txtDataFinal As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDataInicial As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    ''' <summary>
    ''' AutoSize fits the box to its caption. It starts unchecked because Checked defaults to False.
    ''' </summary>
    Friend WithEvents chkbMostraMensagem As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' MaxLength 0 means no limit is set, unlike the date boxes, which are capped at 10 characters
    ''' and the code box at 4.
    ''' </summary>
    Friend WithEvents txtParcial As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label

    ''' <summary>
    ''' Bound through Handles Me.FormClosed. Because the body is empty, closing the form runs only
    ''' the base class behaviour and the Dispose override above.
    ''' </summary>
    Private Sub ImportaNuvemParaCliente_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    End Sub

End Class
