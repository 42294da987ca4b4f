' Declares part of a Windows Forms menu form: its menu items, a set of private fields that every
' method of the form shares, and its construction and disposal. The menu items are declared
' WithEvents, so methods with Handles clauses receive their events. The constructor must run
' InitializeComponent before any control is used.
Imports System.Data
Imports BrabeRio
Imports System.Text


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these fields are WithEvents, assigning a new item to one moves its Handles-bound
    ''' event handlers to that item.
    ''' </summary>
    Friend WithEvents ProcessamentoEspecialToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RecalculaCSTIcmsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RelatóriosToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MovimentoDeUploadXDownloadDoSpedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ManuteçãoDoBDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BILHARImportaMesaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CriticaDoLMCDoAzureToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

	Private lSQL As String
	Private lSbSQL As New StringBuilder
	''' <summary>
	''' These three fields have no New, so they stay Nothing until assigned, and using one earlier
	''' throws NullReferenceException.
	''' </summary>
	Private lConexaoSgp As cConexaoSgp
	Private lConexaoPostgre As cConexaoPostgre
	Private lConexaoSgpNuvem As cConexaoSgpNuvem
	''' <summary>
	''' Each New here runs once per form instance, so every menu action works on the same objects
	''' and any state they keep.
	''' </summary>
	Private lConfiguracaoDiversa As New cConfiguracaoDiversa
	Private lCliente As New cCliente
	Private lFornecedor As New cFornecedor
	Private lEmpresa As New cEmpresa
	Private lEntradaCombustivel As New cEntradaCombustivel
	Private lMedicaoCombustivel As New cMedicaoCombustivel
	Private lMovimentoBico As New cMovimentoBico
	Private lMovimentoCartao As New cMovimentoCartao
	Private lMovimentoNfeCupom As New cMovimentoNfeCupom
	Private lMovimentoNotaFiscalAguaEnergia As New cMovimentoNotaFiscalAguaEnergia
	Private lMovimentoCupomFiscalCabecalho As New cMovimentoCupomFiscalCabecalho
	Private lMovimentoCupomFiscalItem As New cMovimentoCupomFiscalItem
	Private lMovimentoNotaFiscalCabecalho As New cMovimentoNotaFiscalCabecalho
	Private lMovimentoNotaFiscalItem As New cMovimentoNotaFiscalItem
	Private lMovimentoReducaoZ As New cMovimentoReducaoZ
	Private lProduto As New cProduto
	Private lProdutoGrupo As New cProdutoGrupo
	Private lProdutoInventario As New cProdutoInventario
	Private lIntegracaoNuvem As New cIntegracaoNuvem
	''' <summary>
	''' These start at Date.MinValue until some code sets them.
	''' </summary>
	Private lDataInicial As Date
	Private lDataFinal As Date
	Private lDataInventario As Date
	Private lColunaGridTabelaCriada As Boolean = False
	''' <summary>
	''' The DataViews start as Nothing until they are assigned.
	''' </summary>
	Private lDvAuxiliar As DataView
	Private lDvCliente As DataView
	Private lDvCupomFiscal As DataView
	Private lDvProduto As DataView
	Private lDvEntradaCab As DataView
	Private lDvReducaoZ As DataView
	Private lDvFornecedor As DataView
	Private lDvMovimentoNFeCupom As DataView

	Private dsTabela As New DataSet

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' When disposing is False, the call comes from the finalizer, so managed components
            ' are left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Finally ensures the base form is disposed even if components.Dispose throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
