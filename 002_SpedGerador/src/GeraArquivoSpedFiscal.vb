' Holds the state of a generator that writes a SPED Fiscal text file, declared as one part of the
' partial class GeraArquivoSpedFiscal. Its fields cover the output target (a shared directory
' path, a file name and a StreamWriter), reusable StringBuilders for the current line and for SQL
' text, running tax totals kept as Decimal, per-state substitution arrays, zero-based line
' counters grouped by block, helper object instances, and DataSets or DataViews that start as
' Nothing. Every field except the directory path belongs to the instance, so separate generator
' objects keep separate counters and totals. The constructor only calls InitializeComponent.
Imports System.Data.SqlClient
Imports System.Data
Imports System.IO
Imports System.Text
Imports BrabeRio


Partial Public Class GeraArquivoSpedFiscal

    ''' <summary>
    ''' Shared and not ReadOnly, so one value serves every instance and an assignment anywhere
    ''' changes it for all of them; it is a fixed absolute path on drive C.
    ''' </summary>
    Private Shared NOME_DIRETORIO As String = "c:\Arquivos_SpedCerrado"

    Private lNomeArquivo As String
    Private lErroGerarArquivo As Boolean
    ''' <summary>
    ''' Stays Nothing until a writer is assigned, so any write through it before then throws
    ''' NullReferenceException.
    ''' </summary>
    Private lArquivoGravacao As System.IO.StreamWriter
    ''' <summary>
    ''' Created once with the object and reused, so its text carries over between uses unless it is
    ''' cleared, for example with Clear or by setting Length to 0.
    ''' </summary>
    Private lLinha As New System.Text.StringBuilder

    Private lSQL As String
    Private lSbSQL As New System.Text.StringBuilder
    ''' <summary>
    ''' Both lists start empty, and List(Of Integer) accepts repeated values, so an id added twice
    ''' appears twice unless the caller checks Contains first.
    ''' </summary>
    Private lListaParticipante As New List(Of Integer)
    Private lListaProduto As New List(Of Integer)
    Private lDataInventario As Date
    Private lHoraInicial As DateTime
    Private lVendeuEmCartao As Boolean = False

    ''' <summary>
    ''' Until assigned, both dates hold the Date default of midnight on 1 January of year 1, which
    ''' compares as earlier than any real date.
    ''' </summary>
    Private lDataExtemporaneaInicial As Date
    Private lDataExtemporaneaFinal As Date
    Private lExisteRegistroBlocoC As Boolean = False
    Private lExisteRegistroBlocoD As Boolean = False
    ''' <summary>
    ''' These money totals use Decimal, so a sum like 0.1 + 0.2 stays exactly 0.3, which Double
    ''' would not give; all start at 0 for each new instance.
    ''' </summary>
    Private lVlAjDebitos As Decimal = 0
    Private lVlTotDebitos As Decimal = 0
    Private lVlTotCreditos As Decimal = 0
    Private lVlSldCredorAnt As Decimal = 0
    Private lVlTotDed As Decimal = 0
    Private lVlIcmsNotaFiscalItem As Decimal = 0
    Private lVlrPisCupomFiscal As Decimal = 0
    Private lVlrCofinsCupomFiscal As Decimal = 0
    Private lVlrOpr As Decimal = 0

    Private lIndiceUfLocal As Short = 0

    '------------------------------------------------------------------------------------------------
    'Variaveis de Substituição Tributária

    Private lVlDevolST(27) As Decimal '  Variável que Armazena o Valor de Devoluçãoes por Uf
    ''' <summary>
    ''' Like the returns array above, this array and the next two are declared with upper bound 27.
    ''' Each therefore has 28 slots, indexes 0 through 27, all starting at 0. Index 28 would throw
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private lVlRessarcST(27) As Decimal '  Variável que Armazena o Valor de Ressarcimentos por Uf
    Private lVlOutCredST(27) As Decimal '  Variável que Armazena o Valor de Outros Créditos de ST por Uf
    Private lVlRetencaoST(27) As Decimal '  Variável que Armazena o Valor de Retenção de ST por Uf

    Private lVlSldDevAntST As Decimal = 0 '  Variável que Armazena o Saldo Devedor Antecipado de ST
    Private lVlSldCredStTran As Decimal = 0 ' Variável que Armazena o Saldo Credor Transportado de ST

    '------------------------------------------------------------------------------------------------
    Private lValorTotalEstoque As Decimal = 0

    'Contador linhas bloco 0
    Private lTotalBloco0 As Integer = 0
    ''' <summary>
    ''' Each counter is an instance field initialized to 0, so a fresh generator object starts every
    ''' block and register count at zero.
    ''' </summary>
    Private lTotal0000 As Integer = 0
    Private lTotal0001 As Integer = 0
    Private lTotal0005 As Integer = 0
    Private lTotal0100 As Integer = 0
    Private lTotal0150 As Integer = 0
    Private lTotal0190 As Integer = 0
    Private lTotal0200 As Integer = 0
    Private lTotal0206 As Integer = 0
    Private lTotal0450 As Integer = 0
    Private lTotal0460 As Integer = 0
    Private lTotal0990 As Integer = 0

    'Contador linhas bloco C
    Private lTotalBlocoC As Integer = 0
    Private lTotalC001 As Integer = 0
    Private lTotalC100 As Integer = 0
    Private lTotalC105 As Integer = 0
    Private lTotalC110 As Integer = 0
    Private lTotalC170 As Integer = 0
    Private lTotalC171 As Integer = 0
    Private lTotalC190 As Integer = 0
    Private lTotalC195 As Integer = 0
    Private lTotalC197 As Integer = 0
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
    Private lTotalC490 As Integer = 0
    Private lTotalC500 As Integer = 0
    Private lTotalC590 As Integer = 0
    Private lTotalC990 As Integer = 0

    'Contador linhas bloco D
    Private lTotalBlocoD As Integer = 0
    Private lTotalD001 As Integer = 0
    Private lTotalD100 As Integer = 0
    Private lTotalD190 As Integer = 0
    Private lTotalD500 As Integer = 0
    Private lTotalD590 As Integer = 0
    Private lTotalD990 As Integer = 0

    'Contador linhas bloco E
    Private lTotalBlocoE As Integer = 0
    Private lTotalE001 As Integer = 0
    Private lTotalE100 As Integer = 0
    Private lTotalE110 As Integer = 0
    Private lTotalE116 As Integer = 0
    Private lTotalE200 As Integer = 0
    Private lTotalE210 As Integer = 0
    Private lTotalE990 As Integer = 0

    'Contador linhas bloco G
    Private lTotalBlocoG As Integer = 0
    Private lTotalG001 As Integer = 0
    Private lTotalG990 As Integer = 0

    'Contador linhas bloco H
    Private lTotalBlocoH As Integer = 0
    Private lTotalH001 As Integer = 0
    Private lTotalH005 As Integer = 0
    Private lTotalH010 As Integer = 0
    Private lTotalH990 As Integer = 0

    'Contador linhas bloco K
    Private lTotalBlocoK As Integer = 0
    Private lTotalK001 As Integer = 0
    Private lTotalK990 As Integer = 0

    'Contador linhas bloco 1
    Private lTotalBloco1 As Integer = 0
    Private lTotal1001 As Integer = 0
    Private lTotal1010 As Integer = 0
    Private lTotal1300 As Integer = 0
    Private lTotal1310 As Integer = 0
    Private lTotal1320 As Integer = 0
    Private lTotal1350 As Integer = 0
    Private lTotal1360 As Integer = 0
    Private lTotal1370 As Integer = 0
    Private lTotal1600 As Integer = 0
    Private lTotal1990 As Integer = 0

    'Contador linhas bloco 9
    Private lTotalBloco9 As Integer = 0
    Private lTotal9001 As Integer = 0
    Private lTotal9900 As Integer = 0

    ' Instancialização classes
    Private lCidadeIBGE As New cCidadeIbge
    Private lCliente As New cCliente
    Private lContabilista As New cContabilista
    Private lEmpresa As New cEmpresa
    Private lEntradaCombustivel As New cEntradaCombustivel
    Private lFornecedor As New cFornecedor
    Private lIntervencaoBico As New cIntervencaoBico
    Private lProduto As New cProduto
    Private lMedicaoCombustivel As New cMedicaoCombustivel
    Private lMovimentoApuracaoICMS As New cMovimentoApuracaoICMS
    Private lMovimentoBico As New cMovimentoBico
    Private lMovimentoCupomFiscalItem As New cMovimentoCupomFiscalItem
    Private lUnidadeFederacao As New cUnidadeFederacao
    Private lUnidadeMedida As New cUnidadeMedida
    Private lMovimentoUpload As New cMovimentoUpload

    ' Dataview responsável pelas quebras de registro
    ' Estes devem estar orndenado e filtrado, para usar a função Next do data view
    ' e pegar os próximos registros, ja validando suas quebras
    Private lDvCupomFiscalItem As DataView
    ''' <summary>
    ''' The DataSets and the energy DataView below are declared without New, so each is Nothing
    ''' until assigned and must be filled before its tables are read.
    ''' </summary>
    Private lDsCupomFiscalCabecalho As DataSet
    Private lDsCupomFiscalItem As DataSet
    Private lDsCupomFiscalResumoC410 As DataSet
    Private lDsCupomFiscalResumoC460 As DataSet
    Private lDsCupomFiscalResumoC490 As DataSet
    Private lDsMovNfItem As DataSet
    Private lDsTipoCombustivel As DataSet
    Private lDsAguaEnergiaTelefone As DataSet
    Private lDsNfTransporte As DataSet
    Private lDsMovimentoBico As DataSet
    Private lDsMovimentoBicoTanque As DataSet
    Private lDsMovimentoNFeCupom As DataSet
    Private lDsVolumeSaidaDataCombustivel As DataSet
    Private lDsMedicaoCombustivelTipo As DataSet
    Private lDsMedicaoCombustivelTipoTanque As DataSet
    Private lDsVolumeRecebidoDataCombustivel As DataSet
    Private lDsVolumeRecebidoDataCombustivelTanque As DataSet
    Private lDvNotaFiscalEnergia As DataView

    ''' <summary>
    ''' Created with the object, so each generator holds its own cIntegracaoAzure instance.
    ''' </summary>
    Private IntegracaoAzure As New cIntegracaoAzure

    ''' <summary>
    ''' VB runs the field initializers above before the constructor body, so the lists,
    ''' StringBuilders and helper objects already exist when InitializeComponent is called.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
