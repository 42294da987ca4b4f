Imports BrabeRio
Imports BrabeRio.Constantes
Imports System.ComponentModel
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Text
Imports System.IO

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

#Region "Propriedades"

    ''' <summary>
    ''' Unlike the fields below, both connections start as Nothing and must be assigned before use.
    ''' </summary>
    Private lConexaoSgp As cConexaoSgp
    Private lConexaoSgpNuvem As cConexaoSgpNuvem
    ''' <summary>
    ''' As with the other fields created with New, this object exists before the constructor body
    ''' runs, so it is ready when InitializeComponent finishes.
    ''' </summary>
    Private lEmpresa As New cEmpresa

    Private lEquipamentoECF As New cEquipamentoECF
    Private lProdutoGrupo As New cProdutoGrupo
    Private lMovimentoCupomFiscalCabecalho As New cMovimentoCupomFiscalCabecalho
    Private lMovimentoCupomFiscalItem As New cMovimentoCupomFiscalItem
    Private lSgpAliquota As New cSgpAliquota
    Private lSgpProduto As New cSgpProduto
    Private lSgpMovCupomFiscal As New cSgpMovCupomFiscal
    Private lSgpMovCupomFiscalItem As New cSgpMovCupomFiscalItem
    Private lSgpMovimentoCat52 As New cSgpMovimentoCat52
    Private lSgpConversaoProdutoDePara As New cSgpConversaoProdutoDePara
    Private lMovimentoReducaoZ As New cMovimentoReducaoZ

    ''' <summary>
    ''' Cupom header entries are kept as Integer values, while item entries at the next line are
    ''' kept as String values, so the two lists cannot be compared directly.
    ''' </summary>
    Private lListaCupomCabecalho As New List(Of Integer)
    Private lListaCupomItem As New List(Of String)
    Private lSQL As String
    ''' <summary>
    ''' The StringBuilder is created once with the form, so each SQL text built in it starts from
    ''' whatever the previous use left unless it is cleared first.
    ''' </summary>
    Private lSbSQL As New System.Text.StringBuilder
    Private lLinha As New System.Text.StringBuilder

    Private lNomeArquivo As String
    ''' <summary>
    ''' The writer is Nothing until assigned, and the Dispose override below does not touch it, so
    ''' whoever opens it must close it.
    ''' </summary>
    Private lArquivoGravacao As StreamWriter
    ''' <summary>
    ''' These defaults are date literals (month-first), so they do not depend on the current
    ''' culture's date order.
    ''' </summary>
    Private lDataInicial As Date = #7/1/2011#
    ''' <summary>
    ''' Together with lDataInicial, this sets a default range whose start and end fall in the same
    ''' month.
    ''' </summary>
    Private lDataFinal As Date = #7/31/2011#
    ''' <summary>
    ''' The grid columns are not created in InitializeComponent, so this flag starts False.
    ''' </summary>
    Private lColunaGridTabelaCriada As Boolean = False
    Private lErroGerarArquivo As Boolean = False
    Private lNovoArquivoCat52 As String = ""
    Private lNovoDiretorioCat52 As String = ""
    ''' <summary>
    ''' None of these DataSet fields is created here, so each stays Nothing until code assigns it.
    ''' </summary>
    Private lDsCupomFiscalCabecalho As DataSet
    Private lDsCupomFiscalItem As DataSet
    Private lDsReducaoZ As DataSet
    Private lDsMedicaoCombustivel As DataSet
    Private lDsAfericaoCombustivel As DataSet
    Private lDsEntradaCombustivel As DataSet
    Private lDsVendaCombustivel As DataSet
    Private lDsVendaCombustivelLMC As DataSet
    Private lDsMovNotaFiscal As DataSet

    ''' <summary>
    ''' Unlike the DataSet fields above, this one is created with the form.
    ''' </summary>
    Private dsTabela As New DataSet
    ''' <summary>
    ''' This fixed label text pairs the SGP cupom header data with its item data.
    ''' </summary>
    Private Const CUPOM_CABECALHO_ITEM_SGP = "Cupom Cabeçalho X Cupom Item"

#End Region

    ''' <summary>
    ''' Every WithEvents control field is Nothing until InitializeComponent runs, so nothing may
    ''' touch controls before this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base form dispose even if disposing the component container throws.
        Try
            ' The container stays Nothing unless the designer added a component that needs one,
            ' and it is disposed only on an explicit Dispose, not during finalization.
            If disposing AndAlso components IsNot Nothing Then
                ' Disposing the container disposes every component that was added to it.
                components.Dispose()
            End If
        Finally
            ' Passing disposing through lets the base form release its handle and child controls,
            ' or only unmanaged resources during finalization.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Ele pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnLmc = New System.Windows.Forms.Button()
        Me.txtDataFinal = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtDataInicial = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtCodigo = New System.Windows.Forms.TextBox()
        Me.lblConexao = New System.Windows.Forms.Label()
        Me.btnDesmarcar = New System.Windows.Forms.Button()
        Me.btnMarcar = New System.Windows.Forms.Button()
        Me.dtgvTabela = New System.Windows.Forms.DataGridView()
        Me.cboEmpresa = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblMensagem = New System.Windows.Forms.Label()
        Me.btnVerificarConsistencia = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.FerramentasToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CorrigeCupomCanceladoItemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Corrige3CasasDecimaisPosto55ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImportaCuponsPeloCat52ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDownloadCat52 = New System.Windows.Forms.Button()
        Me.btnDownloadMfd = New System.Windows.Forms.Button()
        Me.btnCorrigeValorCupom = New System.Windows.Forms.Button()
        Me.Panel1.SuspendLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.btnLmc)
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
        Me.Panel1.Location = New System.Drawing.Point(13, 27)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(663, 450)
        Me.Panel1.TabIndex = 13
        '
        'btnLmc
        '
        Me.btnLmc.Location = New System.Drawing.Point(536, 53)
        Me.btnLmc.Name = "btnLmc"
        Me.btnLmc.Size = New System.Drawing.Size(124, 23)
        Me.btnLmc.TabIndex = 9
        Me.btnLmc.Text = "Somente LMC"
        Me.btnLmc.UseVisualStyleBackColor = True
        '
        'txtDataFinal
        '
        Me.txtDataFinal.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDataFinal.Location = New System.Drawing.Point(409, 30)
        Me.txtDataFinal.MaxLength = 10
        Me.txtDataFinal.Name = "txtDataFinal"
        Me.txtDataFinal.Size = New System.Drawing.Size(100, 20)
        Me.txtDataFinal.TabIndex = 6
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(332, 33)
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
        Me.lblConexao.Location = New System.Drawing.Point(7, 79)
        Me.lblConexao.Name = "lblConexao"
        Me.lblConexao.Size = New System.Drawing.Size(650, 29)
        Me.lblConexao.TabIndex = 10
        Me.lblConexao.Text = "Conexão: "
        Me.lblConexao.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnDesmarcar
        '
        Me.btnDesmarcar.Location = New System.Drawing.Point(335, 53)
        Me.btnDesmarcar.Name = "btnDesmarcar"
        Me.btnDesmarcar.Size = New System.Drawing.Size(124, 23)
        Me.btnDesmarcar.TabIndex = 8
        Me.btnDesmarcar.Text = "Desmarcar Todos"
        Me.btnDesmarcar.UseVisualStyleBackColor = True
        '
        'btnMarcar
        '
        Me.btnMarcar.Location = New System.Drawing.Point(116, 53)
        Me.btnMarcar.Name = "btnMarcar"
        Me.btnMarcar.Size = New System.Drawing.Size(124, 23)
        Me.btnMarcar.TabIndex = 7
        Me.btnMarcar.Text = "Marcar Todos"
        Me.btnMarcar.UseVisualStyleBackColor = True
        '
        'dtgvTabela
        '
        Me.dtgvTabela.AllowUserToAddRows = False
        Me.dtgvTabela.AllowUserToOrderColumns = True
        Me.dtgvTabela.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or (System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right)), System.Windows.Forms.AnchorStyles)
        Me.dtgvTabela.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.DisplayedCells
        Me.dtgvTabela.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dtgvTabela.Location = New System.Drawing.Point(3, 111)
        Me.dtgvTabela.MultiSelect = False
        Me.dtgvTabela.Name = "dtgvTabela"
        Me.dtgvTabela.Size = New System.Drawing.Size(657, 336)
        Me.dtgvTabela.TabIndex = 11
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
        'lblMensagem
        '
        Me.lblMensagem.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblMensagem.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMensagem.ForeColor = System.Drawing.Color.Blue
        Me.lblMensagem.Location = New System.Drawing.Point(13, 514)
        Me.lblMensagem.Name = "lblMensagem"
        Me.lblMensagem.Size = New System.Drawing.Size(663, 39)
        Me.lblMensagem.TabIndex = 15
        Me.lblMensagem.Text = "Mensagem"
        Me.lblMensagem.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnVerificarConsistencia
        '
        Me.btnVerificarConsistencia.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnVerificarConsistencia.Location = New System.Drawing.Point(13, 488)
        Me.btnVerificarConsistencia.Name = "btnVerificarConsistencia"
        Me.btnVerificarConsistencia.Size = New System.Drawing.Size(201, 23)
        Me.btnVerificarConsistencia.TabIndex = 12
        Me.btnVerificarConsistencia.Text = "&Verificar Consistência dos Dados"
        Me.btnVerificarConsistencia.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FerramentasToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(689, 24)
        Me.MenuStrip1.TabIndex = 17
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FerramentasToolStripMenuItem
        '
        Me.FerramentasToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CorrigeCupomCanceladoItemToolStripMenuItem, Me.Corrige3CasasDecimaisPosto55ToolStripMenuItem, Me.ImportaCuponsPeloCat52ToolStripMenuItem})
        Me.FerramentasToolStripMenuItem.Name = "FerramentasToolStripMenuItem"
        Me.FerramentasToolStripMenuItem.Size = New System.Drawing.Size(84, 20)
        Me.FerramentasToolStripMenuItem.Text = "&Ferramentas"
        '
        'CorrigeCupomCanceladoItemToolStripMenuItem
        '
        Me.CorrigeCupomCanceladoItemToolStripMenuItem.Name = "CorrigeCupomCanceladoItemToolStripMenuItem"
        Me.CorrigeCupomCanceladoItemToolStripMenuItem.Size = New System.Drawing.Size(262, 22)
        Me.CorrigeCupomCanceladoItemToolStripMenuItem.Text = "Corrige Cupom Cancelado Item"
        '
        'Corrige3CasasDecimaisPosto55ToolStripMenuItem
        '
        Me.Corrige3CasasDecimaisPosto55ToolStripMenuItem.Name = "Corrige3CasasDecimaisPosto55ToolStripMenuItem"
        Me.Corrige3CasasDecimaisPosto55ToolStripMenuItem.Size = New System.Drawing.Size(262, 22)
        Me.Corrige3CasasDecimaisPosto55ToolStripMenuItem.Text = "Corrige 3 Casas Decimais (Posto 55)"
        '
        'ImportaCuponsPeloCat52ToolStripMenuItem
        '
        Me.ImportaCuponsPeloCat52ToolStripMenuItem.Name = "ImportaCuponsPeloCat52ToolStripMenuItem"
        Me.ImportaCuponsPeloCat52ToolStripMenuItem.Size = New System.Drawing.Size(262, 22)
        Me.ImportaCuponsPeloCat52ToolStripMenuItem.Text = "Importa Cupons do Cat52"
        '
        'btnDownloadCat52
        '
        Me.btnDownloadCat52.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDownloadCat52.Location = New System.Drawing.Point(390, 488)
        Me.btnDownloadCat52.Name = "btnDownloadCat52"
        Me.btnDownloadCat52.Size = New System.Drawing.Size(132, 23)
        Me.btnDownloadCat52.TabIndex = 13
        Me.btnDownloadCat52.Text = "Download &Cat52"
        Me.btnDownloadCat52.UseVisualStyleBackColor = True
        '
        'btnDownloadMfd
        '
        Me.btnDownloadMfd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnDownloadMfd.Location = New System.Drawing.Point(544, 488)
        Me.btnDownloadMfd.Name = "btnDownloadMfd"
        Me.btnDownloadMfd.Size = New System.Drawing.Size(132, 23)
        Me.btnDownloadMfd.TabIndex = 14
        Me.btnDownloadMfd.Text = "Download &MFD"
        Me.btnDownloadMfd.UseVisualStyleBackColor = True
        '
        'btnCorrigeValorCupom
        '
        Me.btnCorrigeValorCupom.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCorrigeValorCupom.Location = New System.Drawing.Point(233, 488)
        Me.btnCorrigeValorCupom.Name = "btnCorrigeValorCupom"
        Me.btnCorrigeValorCupom.Size = New System.Drawing.Size(139, 23)
        Me.btnCorrigeValorCupom.TabIndex = 18
        Me.btnCorrigeValorCupom.Text = "&Corrige Valor Cupom"
        Me.btnCorrigeValorCupom.UseVisualStyleBackColor = True
        '
        'VerificaConsistenciaDados
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(689, 562)
        Me.Controls.Add(Me.btnCorrigeValorCupom)
        Me.Controls.Add(Me.btnDownloadMfd)
        Me.Controls.Add(Me.btnDownloadCat52)
        Me.Controls.Add(Me.lblMensagem)
        Me.Controls.Add(Me.btnVerificarConsistencia)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "VerificaConsistenciaDados"
        Me.Text = "Verifica Consistencia dos Dados no Azure"
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.dtgvTabela, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' Because these are WithEvents fields, Handles clauses bind to the field itself. Assigning a
    ''' new control to the field moves those handlers to it.
    ''' </summary>
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    ''' <summary>
    ''' MaxLength caps only what the user types, here ten characters. Text assigned from code can
    ''' still be longer.
    ''' </summary>
    Friend WithEvents txtDataFinal As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtDataInicial As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    ''' <summary>
    ''' Typed input is limited to four characters.
    ''' </summary>
    Friend WithEvents txtCodigo As System.Windows.Forms.TextBox
    Friend WithEvents lblConexao As System.Windows.Forms.Label
    Friend WithEvents btnDesmarcar As System.Windows.Forms.Button
    Friend WithEvents btnMarcar As System.Windows.Forms.Button
    ''' <summary>
    ''' AllowUserToAddRows is False, so the grid shows no blank new-entry row, and its row count
    ''' equals the rows it displays from data.
    ''' </summary>
    Friend WithEvents dtgvTabela As System.Windows.Forms.DataGridView
    Friend WithEvents cboEmpresa As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lblMensagem As System.Windows.Forms.Label
    Friend WithEvents btnVerificarConsistencia As System.Windows.Forms.Button
    ''' <summary>
    ''' FileName is preset to the control's own name, so the dialog opens with that text in its name
    ''' box unless code sets FileName before showing it.
    ''' </summary>
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FerramentasToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This item, and the two that follow in the Ferramentas menu, are reachable only through that
    ''' drop-down.
    ''' </summary>
    Friend WithEvents CorrigeCupomCanceladoItemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Corrige3CasasDecimaisPosto55ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnDownloadCat52 As System.Windows.Forms.Button
    Friend WithEvents btnDownloadMfd As System.Windows.Forms.Button
    Friend WithEvents btnLmc As System.Windows.Forms.Button
    Friend WithEvents ImportaCuponsPeloCat52ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' This button is the first control added to the form's Controls, although its TabIndex, 18, is
    ''' the highest.
    ''' </summary>
    Friend WithEvents btnCorrigeValorCupom As System.Windows.Forms.Button
End Class
