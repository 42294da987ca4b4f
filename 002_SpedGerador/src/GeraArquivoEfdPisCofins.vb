' Declares the state of a Windows Forms window: input and action controls, a shared folder path,
' reusable StringBuilder buffers, integer counters named after record codes, decimal accumulators,
' integer lists, helper objects and DataSets. The Dispose override frees the designer component
' container and then always hands off to the base form. Counters and accumulators start at zero
' and the helper objects are built when the form is constructed, so all of these values belong to
' one form instance.
Imports System.Text
Imports System.IO
Imports BrabeRio

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form's Dispose run even if disposing the component
        ' container throws.
        Try
            ' When disposing is False the call comes from finalization, so the managed component
            ' container is left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind event handlers to these controls, and Friend scope lets
    ''' other code in the same assembly reach them; each field is Nothing until InitializeComponent
    ''' assigns it.
    ''' </summary>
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
    Friend WithEvents dtgvTabela As System.Windows.Forms.DataGridView
    Friend WithEvents chkbGeraZerado As System.Windows.Forms.CheckBox
    Friend WithEvents txtCodigo As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtNumeroReciboAnterior As System.Windows.Forms.TextBox
    Friend WithEvents btnRecalculaPisCofins As System.Windows.Forms.Button
    Friend WithEvents chkbGeraCupom As System.Windows.Forms.CheckBox
    Friend WithEvents btnUpload As System.Windows.Forms.Button
    Friend WithEvents chkEnviarEmail As System.Windows.Forms.CheckBox

    ''' <summary>
    ''' Being Shared and not ReadOnly, this path is one value for every instance of the form, and
    ''' any reassignment is seen by all of them.
    ''' </summary>
    Private Shared NOME_DIRETORIO As String = "c:\Arquivos_FendaNix"

    ''' <summary>
    ''' Holds Nothing until assigned, so code that reads it before assignment must allow for a null
    ''' string.
    ''' </summary>
    Private lNomeArquivo As String

    ''' <summary>
    ''' These builders are created once per form and reused, so their contents carry over between
    ''' uses unless they are cleared.
    ''' </summary>
    Private lLinha As New StringBuilder
    Private lSQL As String
    Private lSbSQL As New StringBuilder

    ''' <summary>
    ''' A List(Of Integer) keeps insertion order and accepts duplicate values; it does not filter
    ''' repeats on its own.
    ''' </summary>
    Private lListaParticipante As New List(Of Integer)

    Private lListaProduto As New List(Of Integer)

    ''' <summary>
    ''' As a DateTime field it holds DateTime.MinValue until a value is assigned.
    ''' </summary>
    Private lHoraInicial As DateTime

    ''' <summary>
    ''' Int16 tops out at 32767, and with Visual Basic's default overflow checking an increment past
    ''' that throws OverflowException instead of wrapping.
    ''' </summary>
    Private lQtdEmpresa As Int16 = 0
    Private lCodigoEmpresa As Int16 = 0
    Private lFiliais As String = ""
    Private lEmpresas As String = ""

    ''' <summary>
    ''' Both flags start False for each new form instance and change only by assignment.
    ''' </summary>
    Private lExisteRegistroBlocoC As Boolean = False
    Private lExisteRegistroBlocoD As Boolean = False

    'Registro E110
    Private lVlAjDebitos As Decimal = 0
    ''' <summary>
    ''' Each decimal accumulator starts at zero, so repeated additions on the same instance keep
    ''' growing unless the field is reset.
    ''' </summary>
    Private lVlTotDebitos As Decimal = 0
    Private lVlTotCreditos As Decimal = 0
    Private lVlSldCredorAnt As Decimal = 0
    Private lVlTotDed As Decimal = 0

    'Registro E500
    Private lVlTotDebitoPis As Decimal = 0
    Private lVlTotDebitoCofins As Decimal = 0
    Private lVlTotCreditoPis As Decimal = 0
    Private lVlTotCreditoCofins As Decimal = 0
    Private lBcDebitoPis As Decimal = 0
    Private lBcDebitoCofins As Decimal = 0
    Private lBcCreditoPis As Decimal = 0
    Private lBcCreditoCofins As Decimal = 0


    Private lIndiceUfLocal As Int16 = 0

    'Indicadores 1400
    Private lVlDevolST(27) As Decimal
    ''' <summary>
    ''' Like lVlDevolST, this array is declared with upper bound 27, so it has 28 elements indexed 0
    ''' to 27, each starting at zero; index 28 throws IndexOutOfRangeException.
    ''' </summary>
    Private lVlRessarcST(27) As Decimal
    Private lVlOutCredST(27) As Decimal
    Private lVlRetencaoST(27) As Decimal
    ''' <summary>
    ''' Unlike the arrays above, these are single running values rather than per-slot amounts.
    ''' </summary>
    Private lVlSldDevAntST As Decimal = 0
    Private lVlSldCredStTran As Decimal = 0


    Private lValorTotalEstoque As Decimal = 0

    ''' <summary>
    ''' The block totals and the per-record counters below are separate fields, so nothing in this
    ''' class keeps a block total equal to the sum of its record counters automatically.
    ''' </summary>
    Private lTotalBloco0 As Integer = 0

    ''' <summary>
    ''' Integer counters hold up to 2,147,483,647 before checked arithmetic raises
    ''' OverflowException, which is far above any realistic line count.
    ''' </summary>
    Private lTotal0000 As Integer = 0
    Private lTotal0001 As Integer = 0
    Private lTotal0005 As Integer = 0
    Private lTotal0100 As Integer = 0
    Private lTotal0110 As Integer = 0
    Private lTotal0140 As Integer = 0
    Private lTotal0150 As Integer = 0
    Private lTotal0190 As Integer = 0
    Private lTotal0200 As Integer = 0
    Private lTotal0990 As Integer = 0

    Private lTotalBlocoA As Integer = 0
    Private lTotalA001 As Integer = 0
    Private lTotalA990 As Integer = 0

    Private lTotalBlocoC As Integer = 0
    Private lTotalC001 As Integer = 0
    Private lTotalC010 As Integer = 0
    Private lTotalC100 As Integer = 0
    Private lTotalC170 As Integer = 0
    Private lTotalC171 As Integer = 0
    Private lTotalC180 As Integer = 0
    Private lTotalC181 As Integer = 0
    Private lTotalC185 As Integer = 0
    Private lTotalC190 As Integer = 0
    Private lTotalC300 As Integer = 0
    Private lTotalC310 As Integer = 0
    Private lTotalC320 As Integer = 0
    Private lTotalC321 As Integer = 0
    Private lTotalC350 As Integer = 0
    Private lTotalC370 As Integer = 0
    Private lTotalC390 As Integer = 0
    Private lTotalC400 As Integer = 0
    Private lTotalC405 As Integer = 0
    Private lTotalC410 As Integer = 0
    Private lTotalC420 As Integer = 0
    Private lTotalC425 As Integer = 0
    Private lTotalC460 As Integer = 0
    Private lTotalC470 As Integer = 0
    Private lTotalC481 As Integer = 0
    Private lTotalC485 As Integer = 0
    Private lTotalC500 As Integer = 0
    Private lTotalC501 As Integer = 0
    Private lTotalC505 As Integer = 0
    Private lTotalC590 As Integer = 0
    Private lTotalC990 As Integer = 0

    Private lTotalBlocoD As Integer = 0
    Private lTotalD001 As Integer = 0
    Private lTotalD100 As Integer = 0
    Private lTotalD190 As Integer = 0
    Private lTotalD500 As Integer = 0
    Private lTotalD590 As Integer = 0
    Private lTotalD990 As Integer = 0

    Private lTotalBlocoF As Integer = 0
    Private lTotalF001 As Integer = 0
    Private lTotalF990 As Integer = 0

    Private lTotalBlocoM As Integer = 0
    Private lTotalM001 As Integer = 0
    Private lTotalM100 As Integer = 0
    Private lTotalM105 As Integer = 0
    Private lTotalM116 As Integer = 0
    Private lTotalM200 As Integer = 0
    Private lTotalM205 As Integer = 0
    Private lTotalM210 As Integer = 0
    Private lTotalM400 As Integer = 0
    Private lTotalM410 As Integer = 0
    Private lTotalM500 As Integer = 0
    Private lTotalM505 As Integer = 0
    Private lTotalM600 As Integer = 0
    Private lTotalM605 As Integer = 0
    Private lTotalM610 As Integer = 0
    Private lTotalM800 As Integer = 0
    Private lTotalM810 As Integer = 0
    Private lTotalM990 As Integer = 0

    Private lTotalBloco1 As Integer = 0
    Private lTotal1001 As Integer = 0
    Private lTotal1300 As Integer = 0
    Private lTotal1310 As Integer = 0
    Private lTotal1320 As Integer = 0
    Private lTotal1350 As Integer = 0
    Private lTotal1360 As Integer = 0
    Private lTotal1370 As Integer = 0
    Private lTotal1600 As Integer = 0
    Private lTotal1990 As Integer = 0

    Private lTotalBloco9 As Integer = 0
    Private lTotal9001 As Integer = 0
    Private lTotal9900 As Integer = 0

    ''' <summary>
    ''' Each of these objects is created by a field initializer when the form is constructed, after
    ''' the base Form constructor and before InitializeComponent runs, so each form instance owns
    ''' its own set.
    ''' </summary>
    Private lCidadeIBGE As New BrabeRio.cCidadeIbge
    Private lCliente As New BrabeRio.cCliente
    Private lContabilista As New BrabeRio.cContabilista
    Private lEmpresa As New BrabeRio.cEmpresa
    Private lEntradaCombustivel As New cEntradaCombustivel
    Private lFornecedor As New BrabeRio.cFornecedor
    Private lIntervencaoBico As New BrabeRio.cIntervencaoBico
    Private lProduto As New BrabeRio.cProduto
    Private lProdutoGrupo As New BrabeRio.cProdutoGrupo
    Private lMedicaoCombustivel As New BrabeRio.cMedicaoCombustivel
    Private lMovimentoApuracaoICMS As New BrabeRio.cMovimentoApuracaoICMS
    Private lMovimentoBico As New BrabeRio.cMovimentoBico
    Private lMovimentoCupomFiscalItem As New BrabeRio.cMovimentoCupomFiscalItem
    Private lMovimentoCupomFiscalCabecalho As New BrabeRio.cMovimentoCupomFiscalCabecalho
    Private lUnidadeFederacao As New BrabeRio.cUnidadeFederacao
    Private lUnidadeMedida As New BrabeRio.cUnidadeMedida
    Private lMovimentoNotaFiscalItem As New BrabeRio.cMovimentoNotaFiscalItem
    Private lMovimentoNotaFiscalCabecalho As New BrabeRio.cMovimentoNotaFiscalCabecalho
    Private lMovimentoUpload As New BrabeRio.cMovimentoUpload

    'Cupom Fiscal Eletrônico
    Private lDvCupomFiscalItem As DataView
    ''' <summary>
    ''' These DataSets are declared without New and stay Nothing until assigned, so reading Tables
    ''' from one before that throws NullReferenceException.
    ''' </summary>
    Private lDsCupomFiscalCabecalho As DataSet
    Private lDsCupomFiscalItem As DataSet
    Private lDsCupomFiscalResumoC481 As DataSet
    Private lDsCupomFiscalResumoCanceladoC481 As DataSet

    'Postos
    Private lDsTipoCombustivel As DataSet
    Private lDsAguaEnergiaTelefone As DataSet
    Private lDsNfTransporte As DataSet
    Private lDsMovimentoBico As DataSet
    Private lDsMovimentoBicoTanque As DataSet
    Private lDsVolumeSaidaDataCombustivel As DataSet
    Private lDsMedicaoCombustivelTipo As DataSet
    Private lDsMedicaoCombustivelTipoTanque As DataSet
    Private lDsVolumeRecebidoDataCombustivel As DataSet
    Private lDsVolumeRecebidoDataCombustivelTanque As DataSet

    'Indústria Energia

    Private IntegracaoAzure As New BrabeRio.cIntegracaoAzure

    ''' <summary>
    ''' InitializeComponent creates and lays out the controls held in the WithEvents fields; until
    ''' it returns, those fields are Nothing and their handlers are not attached.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
