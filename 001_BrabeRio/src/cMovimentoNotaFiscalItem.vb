' Maps rows of the MovimentoNotaFiscalItem table to an object with one property per column, and
' provides insert, update, delete, single-row lookup and CFOP-based totals over the items of one
' fiscal note. Every method builds its SQL text in the shared sbSQL builder, clearing it first,
' and hands it to gBdFuncoesDiversas to run on the Azure connection. Reads go through Localizar,
' which either copies the current row of the shared reader gDrTabelaAzure into the properties via
' AtribuiValor, or leaves that reader open for the caller to loop over and then close. Errors are
' caught and logged with CriaLog together with the SQL text, then turned into a False, zero or
' empty result instead of being rethrown.
Option Strict Off
Imports System.Data.SqlClient
Imports BANCO

Public Class cMovimentoNotaFiscalItem
    ''' <summary>
    ''' Each property mirrors one column of MovimentoNotaFiscalItem. The column list in Incluir, the
    ''' SET list in Alterar, the reads in AtribuiValor and the SELECT in PreparaSbSQL all name the
    ''' same 47 columns in the same order, so adding a column means changing all four places.
    ''' Empresa, DataEmissao, CodigoModelo, Serie, Numero, CodigoParticipante and Ordem are the
    ''' seven values that Alterar, ExcluirOrdem and LocalizarCodigo use together to pick out one
    ''' item.
    ''' </summary>
    Public Property Empresa() As Short
    Public Property DataEmissao() As DateTime
    Public Property CodigoModelo() As String
    Public Property Serie() As String
    Public Property Numero() As String
    Public Property CodigoParticipante() As Integer
    Public Property Ordem() As Short
    Public Property Entrada() As Boolean
    Public Property Saida() As Boolean
    Public Property MovimentacaoFisica() As Boolean
    Public Property CFOP() As String
    Public Property CodigoNaturezaOperacao() As String
    Public Property CodigoContaAnaliticaContabil() As String
    Public Property CodigoProduto() As Short
    Public Property ValorUnitario() As Decimal
    Public Property Quantidade() As Decimal
    Public Property ValorTotal() As Decimal
    Public Property ValorDesconto() As Decimal
    Public Property CSTICMS() As Short
    Public Property ValorBCICMS() As Decimal
    Public Property AliquotaICMS() As Decimal
    Public Property ValorICMS() As Decimal
    Public Property ValorBCICMSST() As Decimal
    Public Property AliquotaICMSST() As Decimal
    Public Property ValorICMSST() As Decimal
    Public Property ApuracaoIPIMensal() As Boolean
    Public Property CodigoEnquadramentoIPI() As String
    Public Property CSTIPI() As String
    Public Property ValorBCIPI() As Decimal
    Public Property AliquotaIPI() As Decimal
    Public Property ValorIPI() As Decimal
    Public Property CSTPIS() As Short
    Public Property ValorBCPIS() As Decimal
    Public Property AliquotaPIS() As Decimal
    Public Property QuantidadeBCPIS() As Decimal
    Public Property ValorAliquotaPIS() As Decimal
    Public Property ValorPIS() As Decimal
    Public Property CSTCOFINS() As Short
    Public Property ValorBCCOFINS() As Decimal
    Public Property AliquotaCOFINS() As Decimal
    Public Property QuantidadeBCCOFINS() As Decimal
    Public Property ValorAliquotaCOFINS() As Decimal
    Public Property ValorCOFINS() As Decimal
    Public Property NumeroTanque() As Short
    Public Property Cancelada() As Boolean
    Public Property ValorNaoTributadoReducaoBCICMS() As Decimal
    Public Property DataEntrada() As DateTime
    ''' <summary>
    ''' AtribuiValor sets this flag when any column fails to convert, and Localizar reads it right
    ''' after that call to turn a found row into a False result. It holds no meaning between lookups
    ''' because AtribuiValor resets it first.
    ''' </summary>
    Private mErroAtribuiValor As Boolean

    ''' <summary>
    ''' Rewrites every column of one item. The SET list takes the current property values, including
    ''' the seven identifying ones, while the WHERE clause takes the parameters. Passing the old
    ''' identifiers together with new property values therefore moves the row to a new key. Returns
    ''' what ExecutaCmdAzure returns; an exception while building or running the text is logged and
    ''' leaves the result False.
    ''' </summary>
    Public Function Alterar(pEmpresa As Short, pDataEmissao As DateTime, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer, pOrdem As Short) As Boolean
        Alterar = False
        Try
            ' Cleared first because every method of this class builds its text in this same
            ' builder, and leftover text from an earlier call would corrupt the statement.
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoNotaFiscalItem SET ")
            ' In update mode each helper takes the column label first and the value second. Only
            ' this first label lacks the leading comma, so reordering these calls means moving
            ' that comma too.
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(BancoDados.sqlUpdate, ", [Data da Emissao] = ", Me.DataEmissao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", [Codigo do Modelo] = ", Me.CodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", Serie = ", Me.Serie, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", Numero = ", Me.Numero, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, ", [Codigo do Participante] = ", Me.CodigoParticipante.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, ", Ordem = ", Me.Ordem.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlUpdate, ", Entrada = ", Me.Entrada.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlUpdate, ", Saida = ", Me.Saida.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlUpdate, ", [Movimentacao Fisica] = ", Me.MovimentacaoFisica.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", CFOP = ", Me.CFOP, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", [Codigo da Natureza de Operacao] = ", Me.CodigoNaturezaOperacao, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", [Codigo da Conta Analitica Contabil] = ", Me.CodigoContaAnaliticaContabil, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, ", [Codigo do Produto] = ", Me.CodigoProduto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor Unitario] = ", Me.ValorUnitario.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", Quantidade = ", Me.Quantidade.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor Total] = ", Me.ValorTotal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor Desconto] = ", Me.ValorDesconto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, ", [CST do ICMS] = ", Me.CSTICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor BC ICMS] = ", Me.ValorBCICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Aliquota ICMS] = ", Me.AliquotaICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor ICMS] = ", Me.ValorICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor BC ICMS ST] = ", Me.ValorBCICMSST.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Aliquota ICMS ST] = ", Me.AliquotaICMSST.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor ICMS ST] = ", Me.ValorICMSST.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlUpdate, ", [Apuracao do IPI Mensal] = ", Me.ApuracaoIPIMensal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", [Codigo de Enquadramento do IPI] = ", Me.CodigoEnquadramentoIPI, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlUpdate, ", [CST IPI] = ", Me.CSTIPI, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor BC IPI] = ", Me.ValorBCIPI.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Aliquota IPI] = ", Me.AliquotaIPI.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor IPI] = ", Me.ValorIPI.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, ", [CST PIS] = ", Me.CSTPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor BC PIS] = ", Me.ValorBCPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Aliquota PIS] = ", Me.AliquotaPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Quantidade BC PIS] = ", Me.QuantidadeBCPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor Aliquota PIS] = ", Me.ValorAliquotaPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor PIS] = ", Me.ValorPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, ", [CST COFINS] = ", Me.CSTCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor BC COFINS] = ", Me.ValorBCCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Aliquota COFINS] = ", Me.AliquotaCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Quantidade BC COFINS] = ", Me.QuantidadeBCCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor Aliquota COFINS] = ", Me.ValorAliquotaCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor COFINS] = ", Me.ValorCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlUpdate, ", [Numero do Tanque] = ", Me.NumeroTanque.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlUpdate, ", Cancelada = ", Me.Cancelada.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlUpdate, ", [Valor Nao Tributado Reducao BC ICMS] = ", Me.ValorNaoTributadoReducaoBCICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(BancoDados.sqlUpdate, ", [Data da Entrada] = ", Me.DataEntrada.ToString, gBdFuncoesDiversas.bdEnumAzure)

            ' All seven identifiers are required here. Unlike Excluir, an empty model or series is
            ' compared as an empty value rather than dropped from the filter.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            sbSQL.Append(" AND Ordem = " & pOrdem.ToString)

            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            ' Err.Description is the VB error text of the caught exception. The SQL logged is
            ' whatever sbSQL held when the failure happened, which shows how far the statement
            ' got.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Deletes one or more items of a note. Empresa, emission date, Numero and participant always
    ''' filter; model, series and order filter only when given. Example: pCodigoModelo = "", pSerie
    ''' = "" and pOrdem = 0 remove every item with that number for that participant on that date,
    ''' whatever its model, series or order.
    ''' </summary>
    Public Function Excluir(pEmpresa As Short, pDataEmissao As DateTime, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer, pOrdem As Short) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoNotaFiscalItem")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            ' An empty model drops this condition instead of matching rows whose model is empty.
            ' Nothing behaves the same, because VB string comparison treats Nothing as equal to
            ' "".
            If pCodigoModelo <> "" Then
                sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            End If
            If pSerie <> "" Then
                sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            End If
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            ' Only a positive order narrows the delete to one line. Zero or a negative value
            ' deletes every line matching the other conditions.
            If pOrdem > 0 Then
                sbSQL.Append(" AND Ordem = " & pOrdem.ToString)
            End If

            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function
    Public Function ExcluirCombustivel(pEmpresa As Short, pDataEmissao As DateTime, pNumero As String, pCodigoParticipante As Integer, pCodigoProduto As Short) As Boolean
        ExcluirCombustivel = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoNotaFiscalItem")
            ' pEmpresa and pCodigoParticipante are concatenated without ToString; the & operator
            ' converts them to text the same way.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante)
            sbSQL.Append(" AND [Codigo do Produto] = " & pCodigoProduto.ToString)

            ExcluirCombustivel = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":ExcluirCombustivel")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ExcluirCombustivel - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Same delete as Excluir, but every identifier is mandatory, so it never widens to a whole
    ''' note. An empty model or series, or order 0, is matched literally.
    ''' </summary>
    Public Function ExcluirOrdem(pEmpresa As Short, pDataEmissao As DateTime, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer, pOrdem As Short) As Boolean
        ExcluirOrdem = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoNotaFiscalItem")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            sbSQL.Append(" AND Ordem = " & pOrdem.ToString)

            ExcluirOrdem = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":ExcluirOrdem")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ExcluirOrdem - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Inserts the current property values as a new row. The column list and the helper calls below
    ''' must stay aligned one to one, 47 columns to 47 calls, because values are matched to columns
    ''' only by position.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MovimentoNotaFiscalItem ( Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, ")
            sbSQL.Append("[Codigo do Participante], Ordem, Entrada, Saida, [Movimentacao Fisica], ")
            sbSQL.Append("CFOP, [Codigo da Natureza de Operacao], [Codigo da Conta Analitica Contabil], [Codigo do Produto], [Valor Unitario], ")
            sbSQL.Append("Quantidade, [Valor Total], [Valor Desconto], [CST do ICMS], [Valor BC ICMS], ")
            sbSQL.Append("[Aliquota ICMS], [Valor ICMS], [Valor BC ICMS ST], [Aliquota ICMS ST], [Valor ICMS ST], ")
            sbSQL.Append("[Apuracao do IPI Mensal], [Codigo de Enquadramento do IPI], [CST IPI], [Valor BC IPI], [Aliquota IPI], ")
            sbSQL.Append("[Valor IPI], [CST PIS], [Valor BC PIS], [Aliquota PIS], [Quantidade BC PIS], ")
            sbSQL.Append("[Valor Aliquota PIS], [Valor PIS], [CST COFINS], [Valor BC COFINS], [Aliquota COFINS], ")
            sbSQL.Append("[Quantidade BC COFINS], [Valor Aliquota COFINS], [Valor COFINS], [Numero do Tanque], ")
            sbSQL.Append("Cancelada, [Valor Nao Tributado Reducao BC ICMS], [Data da Entrada] ) VALUES ( ")

            ' In insert mode the helpers take the value first and the text to append after it
            ' second. Every call except the last appends a comma.
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(BancoDados.sqlInsert, Me.DataEmissao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.CodigoModelo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.Serie, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.Numero, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.CodigoParticipante.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.Ordem.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlInsert, Me.Entrada, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlInsert, Me.Saida, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlInsert, Me.MovimentacaoFisica, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.CFOP, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.CodigoNaturezaOperacao, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.CodigoContaAnaliticaContabil, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.CodigoProduto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorUnitario.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.Quantidade.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorTotal.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorDesconto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.CSTICMS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorBCICMS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.AliquotaICMS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorICMS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorBCICMSST.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.AliquotaICMSST.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorICMSST.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlInsert, Me.ApuracaoIPIMensal, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.CodigoEnquadramentoIPI, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(BancoDados.sqlInsert, Me.CSTIPI, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorBCIPI.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.AliquotaIPI.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorIPI.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.CSTPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorBCPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.AliquotaPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.QuantidadeBCPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorAliquotaPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.CSTCOFINS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorBCCOFINS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.AliquotaCOFINS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.QuantidadeBCCOFINS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorAliquotaCOFINS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorCOFINS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(BancoDados.sqlInsert, Me.NumeroTanque.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(BancoDados.sqlInsert, Me.Cancelada.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(BancoDados.sqlInsert, Me.ValorNaoTributadoReducaoBCICMS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value closes the VALUES list with " )" instead of a comma. Adding a column
            ' after DataEntrada means changing this suffix to ", " and giving " )" to the new last
            ' call.
            gBdFuncoesDiversas.sqlDataSB(BancoDados.sqlInsert, Me.DataEntrada.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            ' The result comes from ExecutaCmdAzure; an exception before or during it leaves False
            ' after the log.
            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Loads one item into this object's properties by all seven identifiers. Returns True only
    ''' when a row is found and every column converts. When no row is found the properties are
    ''' untouched. On a conversion error they may hold a mix of old and new values, because
    ''' AtribuiValor stops at the first failing column.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Short, pDataEmissao As DateTime, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer, pOrdem As Short) As Boolean
        LocalizarCodigo = False
        ' The condition is built in a local string because PreparaSbSQL clears sbSQL and places
        ' the SELECT in front of it.
        Dim sCondicao As String = " WHERE Empresa = " & pEmpresa.ToString
        sCondicao = sCondicao & " AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao = sCondicao & " AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao = sCondicao & " AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao = sCondicao & " AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao = sCondicao & " AND [Codigo do Participante] = " & pCodigoParticipante.ToString
        sCondicao = sCondicao & " AND Ordem = " & pOrdem.ToString

        ' Localizar takes no SQL text of its own, so it depends on sbSQL having just been filled
        ' here.
        PreparaSbSQL(sCondicao)
        ' The arguments ask for one record, read it, copy it into the properties and close the
        ' reader afterwards.
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Runs any SELECT text the caller supplies into a DataSet, using the shared Azure connection.
    ''' The DataSet is returned even on failure, either empty or partly filled. Callers therefore
    ''' cannot tell an error from a query with no rows except through the log.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim oRetorno As New DataSet
        Dim oAdapter As New SqlClient.SqlDataAdapter
        Try
            oAdapter = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            ' Naming the table lets callers reach the rows as Tables("MovimentoNotaFiscalItem")
            ' whatever the query selected.
            oAdapter.Fill(oRetorno, "MovimentoNotaFiscalItem")
            Return oRetorno
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return oRetorno
        End Try
    End Function
    ''' <summary>
    ''' Returns, as a percentage, the share that items whose CFOP is in pCFOPs take of the note's
    ''' net value, where each item's net is Valor Total minus Valor Desconto. Example: listed items
    ''' netting 300 and other items netting 100 give 300 * 100 / (300 + 100) = 75. The result is 0
    ''' when the listed items net nothing positive.
    ''' </summary>
    Public Function PercentualCFOPs(pEmpresa As Short, pDataEmissao As DateTime, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer, pCFOPs As String) As Decimal
        Dim xValorProdutos As Decimal = 0
        Dim xValorProdutosDifCFOPs As Decimal = 0
        PercentualCFOPs = 0
        Try
            sbSQL.Clear()
            sbSQL.Append("SELECT [Valor Total], [Valor Desconto]")
            sbSQL.Append("  FROM MovimentoNotaFiscalItem")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            ' ListaCFOPs formats each code, so pCFOPs may list the codes with or without single
            ' quotes around each one.
            sbSQL.Append(" AND CFOP IN ( " & ListaCFOPs(pCFOPs) & " )")

            ' Localizar is called with no record count, no read and no assignment, so the loop
            ' below does all the reading from the open shared reader.
            If Localizar(0, False, False, False) Then
                Do While gBdFuncoesDiversas.gDrTabelaAzure.Read
                    ' Each row adds its net value. An exception here sends control to the Catch,
                    ' and the sum reached so far is kept.
                    xValorProdutos = xValorProdutos + (gBdFuncoesDiversas.gDrTabelaAzure("Valor Total") - gBdFuncoesDiversas.gDrTabelaAzure("Valor Desconto"))
                Loop
            End If
            ' The reader is closed here and again in the Catch, so it is released on both the
            ' normal and the error path before the next query reuses it.
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":PercentualCFOPs - Erro desconhecido.", Err.Description, sbSQL.ToString)
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try
        ' When the listed CFOPs net zero or less, the second query is skipped and the result stays
        ' 0.
        If xValorProdutos > 0 Then
            Try
                sbSQL.Clear()
                sbSQL.Append("SELECT [Valor Total], [Valor Desconto]")
                sbSQL.Append("  FROM MovimentoNotaFiscalItem")
                sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
                sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
                sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
                sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
                sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
                sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
                ' Same note filter with NOT IN, summing the net of every other item of the note.
                sbSQL.Append(" AND CFOP NOT IN ( " & ListaCFOPs(pCFOPs) & " )")

                If Localizar(0, False, False, False) Then
                    Do While gBdFuncoesDiversas.gDrTabelaAzure.Read
                        xValorProdutosDifCFOPs = xValorProdutosDifCFOPs + (gBdFuncoesDiversas.gDrTabelaAzure("Valor Total") - gBdFuncoesDiversas.gDrTabelaAzure("Valor Desconto"))
                    Loop
                End If
                gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ":PercentualCFOPs - Erro desconhecido.", Err.Description, sbSQL.ToString)
                gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End Try
            ' A zero sum for the other items makes the listed ones the whole note. Returning 100
            ' directly gives the same value the formula would give.
            If xValorProdutosDifCFOPs = 0 Then
                PercentualCFOPs = 100
            Else
                PercentualCFOPs = (xValorProdutos * 100) / (xValorProdutos + xValorProdutosDifCFOPs)
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the net value (total minus discount) of the note's items whose CFOP is in pCFOPs,
    ''' computed in a single aggregate query. Example: items of 100 with discount 10 and 50 with no
    ''' discount give 150 - 10 = 140.
    ''' </summary>
    Public Function TotalCFOPs(pEmpresa As Short, pDataEmissao As DateTime, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer, pCFOPs As String) As Decimal
        TotalCFOPs = 0
        Dim xRetorno As Decimal
        Try
            sbSQL.Clear()
            sbSQL.Append("SELECT ")
            ' SUM over no rows yields NULL. The CASE turns it into 0, so a note without matching
            ' items returns 0 instead of failing on the subtraction below.
            sbSQL.Append(" CASE WHEN SUM([Valor Total]) IS NULL THEN 0")
            sbSQL.Append("      ELSE SUM([Valor Total])")
            sbSQL.Append(" END AS ValorTotal,")
            sbSQL.Append(" CASE WHEN SUM([Valor Desconto]) IS NULL THEN  0")
            sbSQL.Append("      ELSE SUM([Valor Desconto])")
            sbSQL.Append(" END AS ValorDesconto")
            sbSQL.Append("  FROM MovimentoNotaFiscalItem")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            sbSQL.Append(" AND CFOP IN ( " & ListaCFOPs(pCFOPs) & " )")

            If Localizar(0, False, False, False) Then
                ' An aggregate without GROUP BY returns exactly one row, so a single Read is
                ' enough. xRetorno starts at 0 and stays 0 if the query or the read fails.
                If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                    xRetorno = xRetorno + (gBdFuncoesDiversas.gDrTabelaAzure("ValorTotal") - gBdFuncoesDiversas.gDrTabelaAzure("ValorDesconto"))
                End If
            End If
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":TotalCFOPs - Erro desconhecido.", Err.Description, sbSQL.ToString)
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try
        ' TotalCFOPs was set to 0 above, but this Return of xRetorno decides the result.
        Return xRetorno
    End Function
    ''' <summary>
    ''' Copies the current row of the shared reader into the properties by column name. Option
    ''' Strict Off lets each Object value convert implicitly to the property's type. xLocal records
    ''' the step reached, so the log names the failing column; for example, xLocal=19 points at CST
    ''' do ICMS. Only Data da Entrada is checked for NULL. A NULL in any other column raises a
    ''' conversion exception, which sets mErroAtribuiValor and leaves the properties before it
    ''' already overwritten.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Short
        mErroAtribuiValor = False
        Try
            xLocal = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            xLocal = 2
            Me.DataEmissao = gBdFuncoesDiversas.gDrTabelaAzure("Data da Emissao")
            xLocal = 3
            Me.CodigoModelo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Modelo")
            xLocal = 4
            Me.Serie = gBdFuncoesDiversas.gDrTabelaAzure("Serie")
            xLocal = 5
            Me.Numero = gBdFuncoesDiversas.gDrTabelaAzure("Numero")
            xLocal = 6
            Me.CodigoParticipante = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Participante")
            xLocal = 7
            Me.Ordem = gBdFuncoesDiversas.gDrTabelaAzure("Ordem")
            xLocal = 8
            Me.Entrada = gBdFuncoesDiversas.gDrTabelaAzure("Entrada")
            xLocal = 9
            Me.Saida = gBdFuncoesDiversas.gDrTabelaAzure("Saida")
            xLocal = 10
            Me.MovimentacaoFisica = gBdFuncoesDiversas.gDrTabelaAzure("Movimentacao Fisica")
            xLocal = 11
            Me.CFOP = gBdFuncoesDiversas.gDrTabelaAzure("CFOP")
            xLocal = 12
            Me.CodigoNaturezaOperacao = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da Natureza de Operacao")
            xLocal = 13
            Me.CodigoContaAnaliticaContabil = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da Conta Analitica Contabil")
            xLocal = 14
            Me.CodigoProduto = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Produto")
            xLocal = 15
            Me.ValorUnitario = gBdFuncoesDiversas.gDrTabelaAzure("Valor Unitario")
            xLocal = 16
            Me.Quantidade = gBdFuncoesDiversas.gDrTabelaAzure("Quantidade")
            xLocal = 17
            Me.ValorTotal = gBdFuncoesDiversas.gDrTabelaAzure("Valor Total")
            xLocal = 18
            Me.ValorDesconto = gBdFuncoesDiversas.gDrTabelaAzure("Valor Desconto")
            xLocal = 19
            Me.CSTICMS = gBdFuncoesDiversas.gDrTabelaAzure("CST do ICMS")
            xLocal = 20
            Me.ValorBCICMS = gBdFuncoesDiversas.gDrTabelaAzure("Valor BC ICMS")
            xLocal = 21
            Me.AliquotaICMS = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota ICMS")
            xLocal = 22
            Me.ValorICMS = gBdFuncoesDiversas.gDrTabelaAzure("Valor ICMS")
            xLocal = 23
            Me.ValorBCICMSST = gBdFuncoesDiversas.gDrTabelaAzure("Valor BC ICMS ST")
            xLocal = 24
            Me.AliquotaICMSST = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota ICMS ST")
            xLocal = 25
            Me.ValorICMSST = gBdFuncoesDiversas.gDrTabelaAzure("Valor ICMS ST")
            xLocal = 26
            Me.ApuracaoIPIMensal = gBdFuncoesDiversas.gDrTabelaAzure("Apuracao do IPI Mensal")
            xLocal = 27
            Me.CodigoEnquadramentoIPI = gBdFuncoesDiversas.gDrTabelaAzure("Codigo de Enquadramento do IPI")
            xLocal = 28
            Me.CSTIPI = gBdFuncoesDiversas.gDrTabelaAzure("CST IPI")
            xLocal = 29
            Me.ValorBCIPI = gBdFuncoesDiversas.gDrTabelaAzure("Valor BC IPI")
            xLocal = 30
            Me.AliquotaIPI = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota IPI")
            xLocal = 31
            Me.ValorIPI = gBdFuncoesDiversas.gDrTabelaAzure("Valor IPI")
            xLocal = 32
            Me.CSTPIS = gBdFuncoesDiversas.gDrTabelaAzure("CST PIS")
            xLocal = 33
            Me.ValorBCPIS = gBdFuncoesDiversas.gDrTabelaAzure("Valor BC PIS")
            xLocal = 34
            Me.AliquotaPIS = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota PIS")
            xLocal = 35
            Me.QuantidadeBCPIS = gBdFuncoesDiversas.gDrTabelaAzure("Quantidade BC PIS")
            xLocal = 36
            Me.ValorAliquotaPIS = gBdFuncoesDiversas.gDrTabelaAzure("Valor Aliquota PIS")
            xLocal = 37
            Me.ValorPIS = gBdFuncoesDiversas.gDrTabelaAzure("Valor PIS")
            xLocal = 38
            Me.CSTCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("CST COFINS")
            xLocal = 39
            Me.ValorBCCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("Valor BC COFINS")
            xLocal = 40
            Me.AliquotaCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota COFINS")
            xLocal = 41
            Me.QuantidadeBCCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("Quantidade BC COFINS")
            xLocal = 42
            Me.ValorAliquotaCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("Valor Aliquota COFINS")
            xLocal = 43
            Me.ValorCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("Valor COFINS")
            xLocal = 44
            Me.NumeroTanque = gBdFuncoesDiversas.gDrTabelaAzure("Numero do Tanque")
            xLocal = 45
            Me.Cancelada = gBdFuncoesDiversas.gDrTabelaAzure("Cancelada")
            xLocal = 46
            Me.ValorNaoTributadoReducaoBCICMS = gBdFuncoesDiversas.gDrTabelaAzure("Valor Nao Tributado Reducao BC ICMS")
            xLocal = 47
            ' A NULL entry date becomes Nothing, which for DateTime is DateTime.MinValue. After
            ' loading, an absent entry date therefore reads as that value rather than as a null.
            Me.DataEntrada = If(IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure("Data da Entrada")), Nothing, gBdFuncoesDiversas.gDrTabelaAzure("Data da Entrada"))
        Catch ex As Exception
            mErroAtribuiValor = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub
    ''' <summary>
    ''' Thin wrapper around LocalizarRegistroAzure that passes its four flags through and, when
    ''' pAtribuiValor is set, copies the row via AtribuiValor. A conversion error downgrades a found
    ''' row to False. This method closes the reader only when both pAtribuiValor and pFecha are
    ''' True. With pAtribuiValor False the caller owns the open reader and closes it afterwards, as
    ''' PercentualCFOPs and TotalCFOPs do.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                AtribuiValor()
                ' The close below still runs after a failed assignment, so a failed lookup does
                ' not leave the reader open here.
                If mErroAtribuiValor Then Localizar = False
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Turns a comma-separated CFOP list into the body of an SQL IN clause. Each item is trimmed
    ''' and one enclosing pair of single quotes is removed, so quoted and bare lists reach
    ''' PreparaTexto in the same form. Example: "5102, '5405'" yields the items 5102 and 5405, each
    ''' formatted by PreparaTexto and joined with ", ".
    ''' </summary>
    Private Function ListaCFOPs(pCFOPs As String) As String
        Dim xItens As New System.Collections.Generic.List(Of String)
        For Each xItem As String In pCFOPs.Split(","c)
            Dim xValor As String = xItem.Trim
            ' The length test stops a lone quote from counting as both opening and closing quote,
            ' and only the outermost pair is stripped. An empty list, or an empty entry between
            ' two commas, still becomes an item formatted from an empty string.
            If xValor.Length >= 2 AndAlso xValor.StartsWith("'") AndAlso xValor.EndsWith("'") Then
                xValor = xValor.Substring(1, xValor.Length - 2)
            End If
            xItens.Add(gFuncoesDiversas.PreparaTexto(xValor, gBdFuncoesDiversas.bdEnumAzure))
        Next
        Return String.Join(", ", xItens.ToArray)
    End Function
    ''' <summary>
    ''' Builds the SELECT used for single-row lookups: the full column list, then the caller's WHERE
    ''' text and an optional ordering text, each after a space. The column list must name every
    ''' column AtribuiValor reads, because the reader is indexed by those names. pTipoOrdem defaults
    ''' to empty, and LocalizarCodigo does not pass it.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, Optional pTipoOrdem As String = "")
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante], Ordem, Entrada, Saida, [Movimentacao Fisica], CFOP, [Codigo da Natureza de Operacao], [Codigo da Conta Analitica Contabil], [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Valor Desconto], [CST do ICMS], [Valor BC ICMS], [Aliquota ICMS], [Valor ICMS], [Valor BC ICMS ST], [Aliquota ICMS ST], [Valor ICMS ST], [Apuracao do IPI Mensal], [Codigo de Enquadramento do IPI], [CST IPI], [Valor BC IPI], [Aliquota IPI], [Valor IPI], [CST PIS], [Valor BC PIS], [Aliquota PIS], [Quantidade BC PIS], [Valor Aliquota PIS], [Valor PIS], [CST COFINS], [Valor BC COFINS], [Aliquota COFINS], [Quantidade BC COFINS], [Valor Aliquota COFINS], [Valor COFINS], [Numero do Tanque], Cancelada, [Valor Nao Tributado Reducao BC ICMS], [Data da Entrada]")
        sbSQL.Append(" FROM MovimentoNotaFiscalItem")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
End Class
