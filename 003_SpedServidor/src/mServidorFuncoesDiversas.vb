Imports System.Text
Imports BrabeRio

Public Module mServidorFuncoesDiversas

    ''' <summary>
    ''' Holds the reference that mRnFuncoesDiversas exposes, read once when this module is first
    ''' used, so server code and the business layer work through the same helpers.
    ''' </summary>
    Public ReadOnly gFuncoesDiversas As cFuncoesDiversas = mRnFuncoesDiversas.gFuncoesDiversas
    Public ReadOnly gBdFuncoesDiversas As cBdFuncoesDiversas = mRnFuncoesDiversas.gBdFuncoesDiversas
    ''' <summary>
    ''' StringBuilder is a reference type, so this is the very builder mRnFuncoesDiversas fills, and
    ''' text left in it by one caller is seen by the next.
    ''' </summary>
    Public ReadOnly sbSQL As StringBuilder = mRnFuncoesDiversas.sbSQL
    ''' <summary>
    ''' A connection object of this module's own, separate from any connection held by
    ''' mRnFuncoesDiversas.
    ''' </summary>
    Public ReadOnly gConexaoAzure As New cConexaoAzure
    Public gString As String = ""

    ''' <summary>
    ''' As linhas de cartão que o SgpImportaMovimentoCartao de MenuServidor e o de ImportaNuvemParaCliente
    ''' leem do SGP; IncluiMovimentoCartao grava a linha pI no Azure.
    ''' </summary>
    Public lDvMovimentoCartao As DataView
    ''' <summary>
    ''' One instance is reused for every call, so a property this method does not assign keeps
    ''' whatever the previous row left in it.
    ''' </summary>
    Private lMovimentoCartao As New cMovimentoCartao

    ''' <summary>
    ''' Copies row pI of lDvMovimentoCartao (0-based, so the view must be filled first) into
    ''' lMovimentoCartao, stamps it with gEmpresaAzure, pCodigoADM and pCredito, and returns what
    ''' Incluir returns; any exception (index out of range, view still Nothing, DBNull in a column
    ''' copied without a check) shows a message box, logs pI and yields False.
    ''' </summary>
    Public Function IncluiMovimentoCartao(ByVal pI As Integer, ByVal pCodigoADM As Integer, ByVal pCredito As Boolean) As Boolean
        ' Set first so that the Catch path, which never assigns the result, returns False.
        IncluiMovimentoCartao = False
        Try
            With lDvMovimentoCartao.Item(pI)
                lMovimentoCartao.Empresa = gFuncoesDiversas.gEmpresaAzure
                lMovimentoCartao.DataEmissao = .Item("Data de Emissao")
                lMovimentoCartao.NumeroIlha = .Item("Numero da Ilha")
                ' ToString turns a DBNull into an empty string instead of failing, which is why
                ' the text columns go through it.
                lMovimentoCartao.Periodo = .Item("Periodo").ToString
                lMovimentoCartao.NumeroLancamento = .Item("Numero do Lancamento")
                ' Uma data nula fica sem valor, e cMovimentoCartao a grava como Null.
                lMovimentoCartao.DataVencimento = If(IsDBNull(.Item("Data do Vencimento")), Nothing, .Item("Data do Vencimento"))
                lMovimentoCartao.Valor = .Item("Valor")
                lMovimentoCartao.TipoMovimento = .Item("Tipo do Movimento").ToString
                lMovimentoCartao.CodigoADM = pCodigoADM
                lMovimentoCartao.TaxaAdministrativa = .Item("Taxa Administrativa")
                ' Só os 4 últimos dígitos do cartão cabem em [Numero Parcial do Cartao] (smallint).
                lMovimentoCartao.NumeroParcialCartao = Val(Right(.Item("Numero do Cartao").ToString, 4))
                lMovimentoCartao.Observacao = .Item("Nome").ToString
                lMovimentoCartao.NumeroMovimentoCaixa = .Item("Numero do Movimento do Caixa")
                lMovimentoCartao.Autorizacao = .Item("Autorizacao").ToString
                lMovimentoCartao.NSU = .Item("NSU").ToString
                lMovimentoCartao.DataBaixa = If(IsDBNull(.Item("Data da Baixa")), Nothing, .Item("Data da Baixa"))
                lMovimentoCartao.ValorAdministrativo = .Item("Valor Administrativo")
                lMovimentoCartao.NumeroMovimentoCaixaBaixa = .Item("Numero do Movimento do Caixa Baixa")
                lMovimentoCartao.Credito = pCredito
            End With
            ' Only reached when every column above was read and converted, so a False here comes
            ' from Incluir itself.
            IncluiMovimentoCartao = lMovimentoCartao.Incluir

        Catch ex As Exception
            ' Inside the Catch, Err.Description carries the message of ex; the box waits for the
            ' user before the log is written.
            MessageBox.Show("mServidorFuncoesDiversas.IncluiMovimentoCartao Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' pI goes into the log so the failing row of the view can be found again.
            gFuncoesDiversas.CriaLog("mServidorFuncoesDiversas.IncluiMovimentoCartao Erro desconhecido.", Err.Description, "pI=" & pI.ToString)
        End Try
    End Function

End Module
