''' <summary>
''' Maps rows of the Movimento_Cupom_Fiscal table to and from the public properties, where one
''' object holds one item line of a coupon. Each write method builds an UPDATE, INSERT or DELETE
''' statement in the sbSQL builder and runs it through ExecutaCmdSgp. It returns that Boolean
''' result, or False after logging when an exception is raised. Lookups go through PreparaSbSQL,
''' then Localizar, which calls AtribuiValor to copy the current row of gDrTabelaSgp into the
''' properties. Because every method that writes SQL uses the same builder and reader, sbSQL is
''' cleared first, and a reader left open must be closed before the next query.
''' </summary>
Public Class cSgpMovCupomFiscal

    ''' <summary>
    ''' Empresa, CodigoEcf, Data, NumeroCupom and Ordem are the columns that the single-row methods
    ''' filter on. Alterar, Excluir and both Localizar methods take these values as parameters
    ''' instead of reading these properties.
    ''' </summary>
    Public Property Empresa As Short

    Public Property NumeroCupom As Integer

    Public Property Data As Date

    Public Property DataCupom As Date

    Public Property Ordem As Short

    ''' <summary>
    ''' Hora is a Date and is written through sqlHoraSB, while Data and DataCupom go through
    ''' sqlDataSB, so each kind of value reaches the SQL text through its own helper.
    ''' </summary>
    Public Property Hora As Date

    Public Property Periodo As String

    Public Property TipoMovimento As String

    Public Property CodigoCliente As Integer

    Public Property CodigoConveniado As Integer

    Public Property CodigoProduto As Integer

    Public Property ValorUnitario As Decimal

    Public Property Quantidade As Decimal

    Public Property ValorTotal As Decimal

    Public Property FormaPagamento As Short

    Public Property ValorRecebido As Decimal

    Public Property NumeroCheque As String

    Public Property Telefone As String

    ''' <summary>
    ''' Alterar passes CupomCancelado and ItemCancelado to sqlBoleanoSB as their ToString text,
    ''' while Incluir passes the Boolean values themselves.
    ''' </summary>
    Public Property CupomCancelado As Boolean

    Public Property ItemCancelado As Boolean

    Public Property Operador As Short

    Public Property CodigoAliquota As Short

    Public Property ValorDesconto As Decimal

    Public Property Nome As String

    Public Property CPFCNPJ As String

    Public Property TipoCombustivel As String

    Public Property CodigoEcf As Short

    Public Property CodigoGrupo As Short

    Public Property TipoSubEstoque As Short

    Public Property ValorDescontoEmbutido As Decimal


    Public Function Alterar(pEmpresa As Short, pCodigoEcf As Short, pData As Date, pNumeroCupom As Integer, pOrdem As Short) As Boolean
        ' The result stays False unless ExecutaCmdSgp returns True. Exceptions are logged together
        ' with the partly built SQL and are not rethrown.
        Alterar = False
        Try
            ' Key columns appear both in the SET list, taken from the properties, and in the WHERE
            ' clause, taken from the parameters, so the row can be re-keyed. With pOrdem = 2 and
            ' Me.Ordem = 3, the row at Ordem 2 is rewritten with Ordem 3. To change only data,
            ' load the row first with LocalizarCodigo so the properties already hold its key.
            sbSQL.Clear()
            sbSQL.Append("UPDATE Movimento_Cupom_Fiscal SET ")
            ' The SET list is never appended here directly; it reaches sbSQL only through these
            ' helper calls. Each call gets 2 as its first argument, then the column fragment with
            ' its leading comma, then the value as text, in the same column order as Incluir.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Cupom] = ", Me.NumeroCupom.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data do Cupom] = ", Me.DataCupom.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Ordem = ", Me.Ordem.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlHoraSB(2, ", Hora = ", Me.Hora.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Periodo = ", Me.Periodo, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo do Movimento] = ", Me.TipoMovimento, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Cliente] = ", Me.CodigoCliente.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Conveniado] = ", Me.CodigoConveniado.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Produto] = ", Me.CodigoProduto.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Unitario] = ", Me.ValorUnitario.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", Quantidade = ", Me.Quantidade.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Total] = ", Me.ValorTotal.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Forma de Pagamento] = ", FormaPagamento.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Recebido] = ", ValorRecebido.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Numero do Cheque] = ", NumeroCheque, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Telefone = ", Telefone, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Cupom Cancelado] = ", CupomCancelado.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Item Cancelado] = ", ItemCancelado.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Operador = ", Operador.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Aliquota] = ", CodigoAliquota.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Desconto] = ", ValorDesconto.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CPF CNPJ] = ", CPFCNPJ, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", TipoCombustivel, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Ecf] = ", CodigoEcf.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Grupo] = ", CodigoGrupo.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Tipo do SubEstoque] = ", TipoSubEstoque.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Desconto Embutido] = ", ValorDescontoEmbutido.ToString, gBdFuncoesDiversas.bdEnumSgp)
            ' The WHERE values are appended as raw numbers plus a PreparaData date, so the
            ' statement touches exactly one item line as long as the five key columns are unique.
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Codigo da Ecf] = " + pCodigoEcf.ToString())
            sbSQL.Append(" AND Data = " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Numero do Cupom] = " + pNumeroCupom.ToString())
            sbSQL.Append(" AND Ordem = " + pOrdem.ToString())
            ' The label passed along is the runtime type name plus the method name, for example
            ' "cSgpMovCupomFiscal:Alterar" for this class.
            Alterar = gBdFuncoesDiversas.ExecutaCmdSgp(sbSQL.ToString(), Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            ' Err.Description carries the message of the caught exception. The logged SQL is
            ' whatever sbSQL held when the exception was raised, which may be incomplete.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString())
        End Try
    End Function

    Public Function AlterarValorRecebido(pEmpresa As Short,
                                         pCodigoEcf As Short,
                                         pData As Date,
                                         pNumeroCupom As Integer,
                                         pValorRecebido As Decimal) As Boolean
        AlterarValorRecebido = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE Movimento_Cupom_Fiscal SET ")
            gBdFuncoesDiversas.sqlValorSB(2, "[Valor Recebido] = ", pValorRecebido.ToString, gBdFuncoesDiversas.bdEnumSgp)
            ' Only [Valor Recebido] changes, and the filter leaves out Ordem. Every item line of
            ' the coupon for that company, ECF and date therefore gets the same value, so a coupon
            ' with Ordem 1 to 4 has four rows updated.
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Codigo da Ecf] = " + pCodigoEcf.ToString())
            sbSQL.Append(" AND Data = " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Numero do Cupom] = " + pNumeroCupom.ToString())
            AlterarValorRecebido = gBdFuncoesDiversas.ExecutaCmdSgp(sbSQL.ToString(), Me.GetType.Name & ":AlterarValorRecebido")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":AlterarValorRecebido - Erro não identificado.", Err.Description, sbSQL.ToString())
        End Try
    End Function

    Public Function AlterarValorTotal(pEmpresa As Short,
                                      pCodigoEcf As Short,
                                      pData As Date,
                                      pNumeroCupom As Integer,
                                      pOrdemCupom As Short,
                                      pValorTotal As Decimal) As Boolean
        AlterarValorTotal = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE Movimento_Cupom_Fiscal SET ")
            gBdFuncoesDiversas.sqlValorSB(2, "[Valor Total] = ", pValorTotal.ToString, gBdFuncoesDiversas.bdEnumSgp)
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Codigo da Ecf] = " + pCodigoEcf.ToString())
            sbSQL.Append(" AND Data = " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Numero do Cupom] = " + pNumeroCupom.ToString())
            ' Unlike AlterarValorRecebido, Ordem is part of this filter, so only one item line of
            ' the coupon has its [Valor Total] replaced.
            sbSQL.Append(" AND Ordem = " + pOrdemCupom.ToString())
            AlterarValorTotal = gBdFuncoesDiversas.ExecutaCmdSgp(sbSQL.ToString(), Me.GetType.Name & ":AlterarValorTotal")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":AlterarValorTotal - Erro não identificado.", Err.Description, sbSQL.ToString())
        End Try
    End Function

    Public Function Excluir(pEmpresa As Short, pCodigoEcf As Short, pData As Date, pNumeroCupom As Integer, pOrdem As Short) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            ' Only the line matching the full five-column key is deleted. Other lines of the same
            ' coupon stay, so their Ordem values can be left with gaps, for example 1, 3 after
            ' deleting 2.
            sbSQL.Append("DELETE FROM Movimento_Cupom_Fiscal")
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Codigo da Ecf] = " + pCodigoEcf.ToString())
            sbSQL.Append(" AND Data = " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Numero do Cupom] = " + pNumeroCupom.ToString())
            sbSQL.Append(" AND Ordem = " + pOrdem.ToString())
            Excluir = gBdFuncoesDiversas.ExecutaCmdSgp(sbSQL.ToString(), Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString())
        End Try
    End Function

    Public Function ExcluirDatas(pEmpresa As Short,
                                 pCodigoECF As Short,
                                 pDataInicial As Date,
                                 pDataFinal As Date) As Boolean
        ExcluirDatas = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Movimento_Cupom_Fiscal")
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Codigo da ECF] = " + pCodigoECF.ToString())
            ' Both bounds are inclusive, so pDataInicial = pDataFinal deletes one day of this
            ' company and ECF. A start date later than the end date matches no row, but the
            ' command still runs.
            sbSQL.Append(" AND Data >= " + gFuncoesDiversas.PreparaData(pDataInicial, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND Data <= " + gFuncoesDiversas.PreparaData(pDataFinal, gBdFuncoesDiversas.bdEnumSgp))
            ExcluirDatas = gBdFuncoesDiversas.ExecutaCmdSgp(sbSQL.ToString(), Me.GetType.Name & ":ExcluirDatas")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":ExcluirDatas - Erro", Err.Description, sbSQL.ToString())
        End Try
    End Function

    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            ' The column list and the helper calls below must stay in the same order, because
            ' VALUES is positional. Adding a column means adding it here, at the matching position
            ' below, in Alterar, in PreparaSbSQL and in AtribuiValor.
            sbSQL.Append("INSERT INTO Movimento_Cupom_Fiscal ( Empresa, [Numero do Cupom], Data, [Data do Cupom], Ordem, ")
            sbSQL.Append("Hora, Periodo, [Tipo do Movimento], [Codigo do Cliente], [Codigo do Conveniado], ")
            sbSQL.Append("[Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Forma de Pagamento], ")
            sbSQL.Append("[Valor Recebido], [Numero do Cheque], Telefone, [Cupom Cancelado], [Item Cancelado], ")
            sbSQL.Append("Operador, [Codigo da Aliquota], [Valor do Desconto], Nome, [CPF CNPJ], ")
            sbSQL.Append("[Tipo de Combustivel], [Codigo da Ecf], [Codigo do Grupo], [Tipo do SubEstoque], [Valor Desconto Embutido] ) VALUES ( ")
            ' Here each helper gets 1 as its first argument, with the value first and the
            ' separator second. Every call ends its value with ", " so the next value can follow.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroCupom.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, Me.Data.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, Me.DataCupom.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Ordem.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlHoraSB(1, Me.Hora.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Periodo, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoMovimento, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoCliente.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoConveniado.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoProduto.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorUnitario.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, Me.Quantidade.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorTotal.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, FormaPagamento.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, ValorRecebido.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, NumeroCheque, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Telefone, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CupomCancelado, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlBoleanoSB(1, ItemCancelado, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Operador.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoAliquota.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, ValorDesconto.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Nome, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, CPFCNPJ, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoEcf.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoGrupo.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, TipoSubEstoque.ToString(), ", ", gBdFuncoesDiversas.bdEnumSgp)
            ' The last value closes the VALUES list with " )" instead of a comma, so moving
            ' another field after it means swapping the separators as well.
            gBdFuncoesDiversas.sqlValorSB(1, ValorDescontoEmbutido.ToString(), " )", gBdFuncoesDiversas.bdEnumSgp)
            Incluir = gBdFuncoesDiversas.ExecutaCmdSgp(sbSQL.ToString(), Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Loads the one item line matching the full key into the properties. True means a row was
    ''' found and copied, and Localizar has already closed the reader. On False the properties keep
    ''' whatever they held before.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Short, pCodigoEcf As Short, pData As Date, pNumeroCupom As Integer, pOrdem As Short) As Boolean
        LocalizarCodigo = False
        Dim sCondicao As String
        sCondicao = " WHERE Empresa = " & pEmpresa.ToString()
        sCondicao = sCondicao & " AND [Codigo da Ecf] = " & pCodigoEcf.ToString
        sCondicao = sCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp)
        sCondicao = sCondicao & " AND [Numero do Cupom] = " & pNumeroCupom.ToString()
        sCondicao = sCondicao & " AND Ordem = " & pOrdem.ToString()
        Call PreparaSbSQL(sCondicao)
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Looks for the line of the same coupon with the smallest Ordem strictly above pOrdem. With
    ''' lines at Ordem 1, 2 and 5 and pOrdem = 2, ORDER BY Ordem puts 5 first, so that row is the
    ''' one read and loaded. False means no later line was found.
    ''' </summary>
    Public Function LocalizarNumeroProximaOrdem(pEmpresa As Short, pCodigoEcf As Short, pData As Date, pNumeroCupom As Integer, pOrdem As Short) As Boolean
        LocalizarNumeroProximaOrdem = False
        Dim sCondicao As String
        sCondicao = " WHERE Empresa = " & pEmpresa.ToString()
        sCondicao = sCondicao & " AND [Codigo da Ecf] = " & pCodigoEcf.ToString
        sCondicao = sCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp)
        sCondicao = sCondicao & " AND [Numero do Cupom] = " & pNumeroCupom.ToString()
        sCondicao = sCondicao & " AND Ordem > " & pOrdem.ToString()
        Call PreparaSbSQL(sCondicao, "ORDER BY Ordem")
        LocalizarNumeroProximaOrdem = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Runs whatever SQL text it is given on gConnSgp and fills a fresh DataSet table named
    ''' Movimento_Cupom_Fiscal. It returns the DataSet even after an error, so callers never get
    ''' Nothing. They must check for the table and its rows instead of relying on an exception.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim dsTabela As DataSet = New DataSet
        Dim olddTabela As New OleDb.OleDbDataAdapter
        Try
            olddTabela = New OleDb.OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgp)
            olddTabela.Fill(dsTabela, "Movimento_Cupom_Fiscal")
            MontaDS = dsTabela
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = dsTabela
        End Try
    End Function

    Public Function QtdCuponsData(pEmpresa As Short,
                                  pCodigoECF As Short,
                                  pDataInicial As Date,
                                  pDataFinal As Date) As Integer
        Dim iResultado As Integer = 0
        Try
            sbSQL.Clear()
            ' COUNT(1) counts rows, one per item line, so a coupon with three Ordem lines in the
            ' range adds 3 to the result.
            sbSQL.Append("SELECT COUNT(1) AS Qtd")
            sbSQL.Append("  FROM Movimento_Cupom_Fiscal")
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Codigo da ECF] = " + pCodigoECF.ToString())
            sbSQL.Append(" AND Data >= " + gFuncoesDiversas.PreparaData(pDataInicial, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND Data <= " + gFuncoesDiversas.PreparaData(pDataFinal, gBdFuncoesDiversas.bdEnumSgp))
            ' Localizar is called with 0 as first argument, reading on, no AtribuiValor and no
            ' close, so the Qtd value is read directly from gDrTabelaSgp below. That is why
            ' FechaCmdDataReaderSgp is called here and again in the Catch.
            If Me.Localizar(0, True, False, False) Then
                ' A DBNull Qtd leaves the result at 0, the same value returned when nothing is
                ' found or when an exception is logged.
                If Not IsDBNull(gBdFuncoesDiversas.gDrTabelaSgp("Qtd")) Then
                    iResultado = gBdFuncoesDiversas.gDrTabelaSgp("Qtd")
                End If
            End If
            gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":QtdCuponsData - Erro desconhecido.", Err.Description, sbSQL.ToString)
            gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)
        End Try
        Return iResultado
    End Function

    Private Sub AtribuiValor()
        ' xLocal records the step reached, so the log line shows which column failed. For example,
        ' if the conversion for Telefone throws, "xLocal=18" is logged.
        Dim xLocal As Short
        Try
            xLocal = 1
            ' Each column is read by name and converted implicitly to the property type. A failure
            ' stops the copy at that point: earlier properties already hold the new row, later
            ' ones keep their old values, and Localizar still returns True.
            Empresa = gBdFuncoesDiversas.gDrTabelaSgp("Empresa")
            xLocal = 2
            NumeroCupom = gBdFuncoesDiversas.gDrTabelaSgp("Numero do Cupom")
            xLocal = 3
            Data = gBdFuncoesDiversas.gDrTabelaSgp("Data")
            xLocal = 4
            DataCupom = gBdFuncoesDiversas.gDrTabelaSgp("Data do Cupom")
            xLocal = 5
            Ordem = gBdFuncoesDiversas.gDrTabelaSgp("Ordem")
            xLocal = 6
            Hora = gBdFuncoesDiversas.gDrTabelaSgp("Hora")
            xLocal = 7
            Periodo = gBdFuncoesDiversas.gDrTabelaSgp("Periodo")
            xLocal = 8
            TipoMovimento = gBdFuncoesDiversas.gDrTabelaSgp("Tipo do Movimento")
            xLocal = 9
            CodigoCliente = gBdFuncoesDiversas.gDrTabelaSgp("Codigo do Cliente")
            xLocal = 10
            CodigoConveniado = gBdFuncoesDiversas.gDrTabelaSgp("Codigo do Conveniado")
            xLocal = 11
            CodigoProduto = gBdFuncoesDiversas.gDrTabelaSgp("Codigo do Produto")
            xLocal = 12
            ValorUnitario = gBdFuncoesDiversas.gDrTabelaSgp("Valor Unitario")
            xLocal = 13
            Quantidade = gBdFuncoesDiversas.gDrTabelaSgp("Quantidade")
            xLocal = 14
            ValorTotal = gBdFuncoesDiversas.gDrTabelaSgp("Valor Total")
            xLocal = 15
            FormaPagamento = gBdFuncoesDiversas.gDrTabelaSgp("Forma de Pagamento")
            xLocal = 16
            ValorRecebido = gBdFuncoesDiversas.gDrTabelaSgp("Valor Recebido")
            xLocal = 17
            NumeroCheque = gBdFuncoesDiversas.gDrTabelaSgp("Numero do Cheque")
            xLocal = 18
            Telefone = gBdFuncoesDiversas.gDrTabelaSgp("Telefone")
            xLocal = 19
            CupomCancelado = gBdFuncoesDiversas.gDrTabelaSgp("Cupom Cancelado")
            xLocal = 20
            ItemCancelado = gBdFuncoesDiversas.gDrTabelaSgp("Item Cancelado")
            xLocal = 21
            Operador = gBdFuncoesDiversas.gDrTabelaSgp("Operador")
            xLocal = 22
            CodigoAliquota = gBdFuncoesDiversas.gDrTabelaSgp("Codigo da Aliquota")
            xLocal = 23
            ValorDesconto = gBdFuncoesDiversas.gDrTabelaSgp("Valor do Desconto")
            xLocal = 24
            Nome = gBdFuncoesDiversas.gDrTabelaSgp("Nome")
            xLocal = 25
            CPFCNPJ = gBdFuncoesDiversas.gDrTabelaSgp("CPF CNPJ")
            xLocal = 26
            TipoCombustivel = gBdFuncoesDiversas.gDrTabelaSgp("Tipo de Combustivel")
            xLocal = 27
            CodigoEcf = gBdFuncoesDiversas.gDrTabelaSgp("Codigo da Ecf")
            xLocal = 28
            CodigoGrupo = gBdFuncoesDiversas.gDrTabelaSgp("Codigo do Grupo")
            xLocal = 29
            TipoSubEstoque = gBdFuncoesDiversas.gDrTabelaSgp("Tipo do SubEstoque")
            xLocal = 30
            ValorDescontoEmbutido = gBdFuncoesDiversas.gDrTabelaSgp("Valor Desconto Embutido")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when LocalizarRegistroSgp reports a row. This method closes the reader only
    ''' when both pAtribuiValor and pFecha are True; with pAtribuiValor False it does not close it,
    ''' and QtdCuponsData closes it itself.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short,
                               pLeRegistro As Boolean,
                               pAtribuiValor As Boolean,
                               pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroSgp(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                ' AtribuiValor must run before the close below, because it reads the current row
                ' of gDrTabelaSgp.
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The SELECT list names every column that AtribuiValor reads, so a column read there but
    ''' missing here makes that step fail and be logged. The spaces appended around pCondicao let
    ''' the condition start with WHERE and pTipoOrdem start with ORDER BY without a leading space of
    ''' their own. An empty pTipoOrdem only leaves a trailing space.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, Optional pTipoOrdem As String = "")
        sbSQL.Clear
        sbSQL.Append("SELECT Empresa, [Numero do Cupom], Data, [Data do Cupom], Ordem, Hora, Periodo, [Tipo do Movimento], [Codigo do Cliente], [Codigo do Conveniado], [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Forma de Pagamento], [Valor Recebido], [Numero do Cheque], Telefone, [Cupom Cancelado], [Item Cancelado], Operador, [Codigo da Aliquota], [Valor do Desconto], Nome, [CPF CNPJ], [Tipo de Combustivel], [Codigo da Ecf], [Codigo do Grupo], [Tipo do SubEstoque], [Valor Desconto Embutido]")
        sbSQL.Append(" FROM Movimento_Cupom_Fiscal")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
