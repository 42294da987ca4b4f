' Reads and writes rows of the MovimentoCupomFiscalItem table, where each row is one item of a
' coupon identified by company, ECF code, coupon number, date and item order, and mirrors its
' columns in public properties. The write methods build SQL text in the shared sbSQL buffer
' through the gBdFuncoesDiversas helpers and run it on the Azure connection. The read methods also
' build their SELECT in sbSQL and then go through Localizar, which runs the lookup and, when
' asked, copies the current reader row into the properties via AtribuiValor. Every public method
' catches its own exceptions, logs them through gFuncoesDiversas.CriaLog with the SQL text, and
' returns False, 0 or an empty DataSet instead of throwing. sbSQL is cleared at the start of each
' method, so a statement has to be built and run within a single call.
Imports System.Data.SqlClient

Public Class cMovimentoCupomFiscalItem

    ''' <summary>
    ''' The properties map one to one onto the 27 table columns. Incluir and Alterar write them to
    ''' the table, and AtribuiValor fills them from a reader row; if a lookup finds nothing, they
    ''' keep their earlier values.
    ''' </summary>
    Public Property Empresa As Short
    Public Property CodigoECF As Short
    Public Property NumeroCupom As Integer
    Public Property Data As Date
    ''' <summary>
    ''' Ordem is the last key column. Alterar, Cancelar and Excluir add it to their WHERE only when
    ''' it is greater than zero, so 0 there means every item of the coupon.
    ''' </summary>
    Public Property Ordem As Short
    Public Property CodigoProduto As Integer
    Public Property ValorUnitario As Decimal
    Public Property Quantidade As Decimal
    Public Property ValorTotal As Decimal
    Public Property ItemCancelado As Boolean
    Public Property ValorDesconto As Decimal
    Public Property ValorAcrescimo As Decimal
    Public Property DescontoEmbutido As Boolean
    Public Property Periodo As Short
    ''' <summary>
    ''' TotalData gives this column special meaning in its filters: an empty value and the marker
    ''' "**" select different groups of rows.
    ''' </summary>
    Public Property TipoCombustivel As String
    Public Property CodigoAliquota As Short
    Public Property CodigoGrupo As Short
    Public Property UnidadeMedida As String
    Public Property CstICMS As Short
    Public Property AliquotaICMS As Decimal
    Public Property ValorPIS As Decimal
    Public Property ValorCOFINS As Decimal
    Public Property CFOP As String
    Public Property CstPIS As String
    Public Property CstCOFINS As String
    Public Property AliquotaPIS As Decimal
    Public Property AliquotaCOFINS As Decimal
    ''' <summary>
    ''' Set by AtribuiValor and read by Localizar right after the call. It is False when any column
    ''' failed to copy.
    ''' </summary>
    Private mAtribuiValorOk As Boolean

#Region "Métodos de Persistência"
    ''' <summary>
    ''' Updates one item, or all items of a coupon when pOrdem is not positive. The SET list comes
    ''' from the properties and the WHERE from the p* arguments, so the current key can be passed in
    ''' while the properties hold a new key, and the row is rewritten under that new key.
    ''' </summary>
    Public Function Alterar(pEmpresa As Short,
                            pCodigoECF As Short,
                            pNumeroCupom As Integer,
                            pData As Date,
                            pOrdem As Short) As Boolean

        ' The Catch block does not Return, so any exception leaves this initial False as the
        ' result.
        Alterar = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoCupomFiscalItem SET ")
            ' In mode 2, the helper's second argument is the column label written before the value
            ' and the third is the value. Every label after the first starts with a comma to
            ' separate the SET pairs.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da ECF] = ", Me.CodigoECF.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Cupom] = ", Me.NumeroCupom.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Ordem = ", Me.Ordem.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Produto] = ", Me.CodigoProduto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Unitario] = ", Me.ValorUnitario.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Quantidade = ", Me.Quantidade.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Total] = ", Me.ValorTotal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Item Cancelado] = ", Me.ItemCancelado.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Desconto] = ", Me.ValorDesconto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Acrescimo] = ", Me.ValorAcrescimo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Desconto Embutido] = ", Me.DescontoEmbutido.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Periodo = ", Me.Periodo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", Me.TipoCombustivel, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Aliquota] = ", Me.CodigoAliquota.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Grupo] = ", Me.CodigoGrupo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' UnidadeMedida and CFOP are strings and call .ToString on themselves. If either is
            ' Nothing, this throws, the Catch logs the error and the method returns False.
            ' TipoCombustivel, CstPIS and CstCOFINS are passed without that call.
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Unidade de Medida] = ", Me.UnidadeMedida.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [CST ICMS] = ", Me.CstICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Aliquota ICMS] = ", Me.AliquotaICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor PIS] = ", Me.ValorPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor COFINS] = ", Me.ValorCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CFOP = ", Me.CFOP.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CST PIS] = ", Me.CstPIS, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CST COFINS] = ", Me.CstCOFINS, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Aliquota PIS] = ", Me.AliquotaPIS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Aliquota COFINS] = ", Me.AliquotaCOFINS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF)
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            ' With pOrdem = 0, for example Alterar(1, 2, 500, d, 0), the same property values, key
            ' columns included, are written to every item of coupon 500.
            If pOrdem > 0 Then sbSQL.Append(" AND Ordem = " & pOrdem)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            ' The log receives the partly or fully built sbSQL text, which shows the statement
            ' that failed.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Changes only [Valor Total] for one item. Unlike Alterar, Ordem is always in the WHERE, so
    ''' pOrdem = 0 matches only an item whose Ordem is 0. The arguments put pData before
    ''' pNumeroCupom, an order that differs from the other methods.
    ''' </summary>
    Public Function AlterarValorTotal(pEmpresa As Short, pCodigoEcf As Short, pData As Date, pNumeroCupom As Integer, pOrdem As Short, pValorTotal As Decimal) As Boolean
        AlterarValorTotal = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoCupomFiscalItem SET ")
            gBdFuncoesDiversas.sqlValorSB(2, "[Valor Total] = ", pValorTotal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Codigo da Ecf] = " & pCodigoEcf.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom.ToString)
            sbSQL.Append(" AND Ordem = " & pOrdem.ToString)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":AlterarValorTotal")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AlterarValorTotal - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sets CST ICMS, CFOP and group on every item of one product within an inclusive date range,
    ''' for example from the first to the last day of a month. It returns the Integer produced by
    ''' ExecutaCmdAzureQtd, and 0 when an exception is caught.
    ''' </summary>
    Public Function AlterarCstCfopProduto(pEmpresa As Short,
                                          pCodigoProduto As Short,
                                          pDataInicial As Date,
                                          pDataFinal As Date,
                                          pCstIcms As Short,
                                          pCFOP As String,
                                          pCodigoGrupo As Short) As Integer
        AlterarCstCfopProduto = 0
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoCupomFiscalItem SET ")
            gBdFuncoesDiversas.sqlNumeroSB(2, "[CST ICMS] = ", pCstIcms.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CFOP = ", pCFOP, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Grupo] = ", pCodigoGrupo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo do Produto] = " & pCodigoProduto.ToString)
            sbSQL.Append(" AND Data >= " & gFuncoesDiversas.PreparaData(pDataInicial, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Data <= " & gFuncoesDiversas.PreparaData(pDataFinal, gBdFuncoesDiversas.bdEnumAzure))
            ' The OR group limits the update to rows where at least one of the three columns
            ' differs from the new value. Rows already holding all three values are left alone, so
            ' a second identical call matches no rows.
            sbSQL.Append(" AND ( [CST ICMS] <> " & pCstIcms.ToString)
            ' The CFOP comparison is built with PreparaTexto here, while the SET uses sqlTextoSB.
            ' Both receive the same pCFOP and the Azure flag.
            sbSQL.Append(" OR CFOP <> " & gFuncoesDiversas.PreparaTexto(pCFOP, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" OR [Codigo do Grupo] <> " & pCodigoGrupo.ToString & " )")
            Return gBdFuncoesDiversas.ExecutaCmdAzureQtd(sbSQL.ToString, Me.GetType.Name & ":AlterarCstCfopProduto")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AlterarCstCfopProduto - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Sets only [Codigo do Grupo] on a product's items within the inclusive date range. It uses
    ''' the same rules as AlterarCstCfopProduto, with the inequality test on the group alone.
    ''' </summary>
    Public Function AlterarGrupo(pEmpresa As Short,
                                 pCodigoProduto As Short,
                                 pDataInicial As Date,
                                 pDataFinal As Date,
                                 pCodigoGrupo As Short) As Integer
        AlterarGrupo = 0
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoCupomFiscalItem SET ")
            gBdFuncoesDiversas.sqlNumeroSB(2, "[Codigo do Grupo] = ", pCodigoGrupo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo do Produto] = " & pCodigoProduto.ToString)
            sbSQL.Append(" AND Data >= " & gFuncoesDiversas.PreparaData(pDataInicial, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Data <= " & gFuncoesDiversas.PreparaData(pDataFinal, gBdFuncoesDiversas.bdEnumAzure))
            ' Rows that already have pCodigoGrupo are excluded, so they are not rewritten.
            sbSQL.Append(" AND [Codigo do Grupo] <> " & pCodigoGrupo.ToString)
            Return gBdFuncoesDiversas.ExecutaCmdAzureQtd(sbSQL.ToString, Me.GetType.Name & ":AlterarGrupo")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AlterarGrupo - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Marks an item as cancelled without deleting it. When pOrdem is not positive, every item of
    ''' the coupon is flagged.
    ''' </summary>
    Public Function Cancelar(pEmpresa As Short,
                             pCodigoECF As Short,
                             pNumeroCupom As Integer,
                             pData As Date,
                             pOrdem As Short) As Boolean
        Cancelar = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoCupomFiscalItem SET ")
            ' The literal "True" is the same text Boolean.ToString gives, which is the form
            ' sqlBoleanoSB receives everywhere else in this class.
            gBdFuncoesDiversas.sqlBoleanoSB(2, "[Item Cancelado] = ", "True", gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF)
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            If pOrdem > 0 Then sbSQL.Append(" AND Ordem = " & pOrdem)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Cancelar")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Cancelar - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes one item, or every item of the coupon when pOrdem is 0 or negative. For example,
    ''' Excluir(1, 2, 500, d, 0) removes all items of coupon 500 on date d.
    ''' </summary>
    Public Function Excluir(pEmpresa As Short,
                            pCodigoECF As Short,
                            pNumeroCupom As Integer,
                            pData As Date,
                            pOrdem As Short) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoCupomFiscalItem")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF)
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            If pOrdem > 0 Then sbSQL.Append(" AND Ordem = " & pOrdem)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the current property values as a new row and returns the helper's Boolean. The 27
    ''' value calls below must stay in the same order as the 27 columns listed above.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MovimentoCupomFiscalItem ( Empresa, [Codigo da ECF], [Numero do Cupom], ")
            sbSQL.Append("Data, Ordem, [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], ")
            sbSQL.Append("[Item Cancelado], [Valor do Desconto], [Valor do Acrescimo], [Desconto Embutido], ")
            sbSQL.Append("Periodo, [Tipo de Combustivel], [Codigo da Aliquota], [Codigo do Grupo], [Unidade de Medida], ")
            sbSQL.Append("[CST ICMS], [Aliquota ICMS], [Valor PIS], [Valor COFINS], CFOP, [CST PIS], [CST COFINS], ")
            sbSQL.Append("[Aliquota PIS], [Aliquota COFINS] ) VALUES ( ")
            ' In mode 1, the helper's second argument is the value and the third is the text
            ' appended after it. Each call adds the separating comma for the next value.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoECF.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroCupom.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Ordem.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoProduto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorUnitario.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.Quantidade.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorTotal.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.ItemCancelado.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorDesconto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorAcrescimo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.DescontoEmbutido.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Periodo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoAliquota.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoGrupo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.UnidadeMedida.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CstICMS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.AliquotaICMS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorCOFINS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CFOP, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CstPIS, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CstCOFINS, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.AliquotaPIS.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value closes the VALUES list with " )" instead of a comma. Adding a column
            ' means moving this closing text to the new last call.
            gBdFuncoesDiversas.sqlValorSB(1, Me.AliquotaCOFINS.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
#End Region

#Region "Métodos de Acesso"
    ''' <summary>
    ''' Loads exactly one item into the properties. Unlike the write methods, Ordem is always
    ''' filtered, so pOrdem = 0 looks for the item whose Ordem is 0.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Short,
                                    pCodigoECF As Short,
                                    pNumeroCupom As Integer,
                                    pData As Date,
                                    pOrdem As Short) As Boolean
        LocalizarCodigo = False
        Dim lCondicao As String
        lCondicao = " WHERE Empresa = " & pEmpresa
        lCondicao += " AND [Codigo da ECF] = " & pCodigoECF
        lCondicao += " AND [Numero do Cupom] = " & pNumeroCupom
        lCondicao += " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao += " AND Ordem = " & pOrdem
        ' Only the WHERE is passed, without an ORDER BY. PreparaSbSQL puts the full column list in
        ' front of it, and that list must cover every column AtribuiValor reads.
        PreparaSbSQL(lCondicao)

        ' The flags ask Localizar to read one record, copy it into the properties and close the
        ' reader. False means either no row was found or the copy failed.
        LocalizarCodigo = Localizar(1, True, True, True)

    End Function

    ''' <summary>
    ''' Runs any caller-supplied SELECT on the Azure connection and returns the rows as a DataSet
    ''' table named MovimentoCupomFiscalItem. The query comes in as pSQL, so sbSQL is left
    ''' untouched.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim ds As New DataSet

        Try
            Dim da As SqlClient.SqlDataAdapter

            da = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            ' SqlDataAdapter.Fill opens the connection itself if it is closed and restores it to
            ' that state afterwards.
            da.Fill(ds, "MovimentoCupomFiscalItem")
            Return ds
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            ' On failure the DataSet is still returned rather than Nothing, so an error looks like
            ' an empty result unless the log is checked.
            Return ds
        End Try
    End Function

    ''' <summary>
    ''' Returns the net amount for one ECF on one day, optionally limited to one coupon and to a
    ''' fuel-type filter.
    ''' </summary>
    Public Function TotalData(pEmpresa As Short,
                              pCodigoECF As Short,
                              pData As Date,
                              pNumeroCupom As Integer,
                              pTipoCombustivel As String) As Decimal
        TotalData = 0
        Try
            sbSQL.Clear()
            ' Each row contributes its total minus discount plus surcharge. For example, 10.00 -
            ' 1.50 + 0.20 = 8.70. The query has no condition on [Item Cancelado], so every
            ' matching row counts whatever that flag holds.
            sbSQL.Append("SELECT SUM([Valor Total] - [Valor do Desconto] + [Valor do Acrescimo]) AS Total")
            sbSQL.Append("  FROM MovimentoCupomFiscalItem")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            ' A pNumeroCupom of 0 or less drops the coupon filter and sums every coupon of the
            ' day.
            If pNumeroCupom > 0 Then
                sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom.ToString)
            End If
            ' "**" selects rows whose fuel type is not empty, and "" selects rows whose fuel type
            ' is empty. Any other value must match exactly. Under VB string equality, Nothing
            ' compares equal to "", so Nothing takes the second branch.
            If pTipoCombustivel = "**" Then
                sbSQL.Append(" AND [Tipo de Combustivel] <> " & gFuncoesDiversas.PreparaTexto("", gBdFuncoesDiversas.bdEnumAzure))
            ElseIf pTipoCombustivel = "" Then
                sbSQL.Append(" AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto("", gBdFuncoesDiversas.bdEnumAzure))
            ElseIf pTipoCombustivel <> "" Then
                sbSQL.Append(" AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gBdFuncoesDiversas.bdEnumAzure))
            End If

            ' Localizar receives no SQL text and is expected to use the statement just left in
            ' sbSQL. The flags read one row but neither copy it into the properties nor close the
            ' reader.
            If Localizar(1, True, False, False) Then
                ' SUM over no matching rows comes back as NULL. The IsDBNull test then keeps the
                ' result at 0.
                If Not IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure("Total")) Then
                    TotalData = gBdFuncoesDiversas.gDrTabelaAzure("Total")
                End If
            End If
            ' The reader is closed here, and in the Catch, because Localizar was told not to close
            ' it.
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":TotalData - Erro desconhecido.", Err.Description, sbSQL.ToString)
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try
    End Function
#End Region

#Region "Métodos Privados"
    ''' <summary>
    ''' Copies the current row of the shared Azure reader into the properties by column name.
    ''' Assignments rely on implicit conversion from Object, so a value that cannot convert to the
    ''' property's type, such as DBNull into a Decimal, raises an exception and stops the copy.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Short
        mAtribuiValorOk = True
        Try
            ' xLocal records how far the copy got; its values 1 to 27 follow the assignment order.
            ' The log then names the step that failed.
            xLocal = 1
            Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            xLocal = 2
            CodigoECF = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da ECF")
            xLocal = 3
            NumeroCupom = gBdFuncoesDiversas.gDrTabelaAzure("Numero do Cupom")
            xLocal = 4
            Data = gBdFuncoesDiversas.gDrTabelaAzure("Data")
            xLocal = 5
            Ordem = gBdFuncoesDiversas.gDrTabelaAzure("Ordem")
            xLocal = 6
            CodigoProduto = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Produto")
            xLocal = 7
            ValorUnitario = gBdFuncoesDiversas.gDrTabelaAzure("Valor Unitario")
            xLocal = 8
            Quantidade = gBdFuncoesDiversas.gDrTabelaAzure("Quantidade")
            xLocal = 9
            ValorTotal = gBdFuncoesDiversas.gDrTabelaAzure("Valor Total")
            xLocal = 10
            ItemCancelado = gBdFuncoesDiversas.gDrTabelaAzure("Item Cancelado")
            xLocal = 11
            ValorDesconto = gBdFuncoesDiversas.gDrTabelaAzure("Valor do Desconto")
            xLocal = 12
            ValorAcrescimo = gBdFuncoesDiversas.gDrTabelaAzure("Valor do Acrescimo")
            xLocal = 13
            DescontoEmbutido = gBdFuncoesDiversas.gDrTabelaAzure("Desconto Embutido")
            xLocal = 14
            Periodo = gBdFuncoesDiversas.gDrTabelaAzure("Periodo")
            xLocal = 15
            TipoCombustivel = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Combustivel")
            xLocal = 16
            CodigoAliquota = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da Aliquota")
            xLocal = 17
            CodigoGrupo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Grupo")
            xLocal = 18
            UnidadeMedida = gBdFuncoesDiversas.gDrTabelaAzure("Unidade de Medida")
            xLocal = 19
            CstICMS = gBdFuncoesDiversas.gDrTabelaAzure("CST ICMS")
            xLocal = 20
            AliquotaICMS = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota ICMS")
            xLocal = 21
            ValorPIS = gBdFuncoesDiversas.gDrTabelaAzure("Valor PIS")
            xLocal = 22
            ValorCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("Valor COFINS")
            xLocal = 23
            CFOP = gBdFuncoesDiversas.gDrTabelaAzure("CFOP")
            xLocal = 24
            CstPIS = gBdFuncoesDiversas.gDrTabelaAzure("CST PIS")
            xLocal = 25
            CstCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("CST COFINS")
            xLocal = 26
            AliquotaPIS = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota PIS")
            xLocal = 27
            AliquotaCOFINS = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota COFINS")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
            ' Properties assigned before the failing step keep their new values, so after a
            ' failure the object can hold a mix of the new row and earlier data.
            mAtribuiValorOk = False
        End Try
    End Sub

    ''' <summary>
    ''' Wraps LocalizarRegistroAzure with this class's flags and log prefix. Optionally, it loads
    ''' the found row into the properties.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short,
                               pLeRegistro As Boolean,
                               pAtribuiValor As Boolean,
                               pFecha As Boolean) As Boolean
        Localizar = False
        ' Returns False when AtribuiValor fails to copy the row, although AtribuiValor logs
        ' its own errors. The reader is closed here only when both pAtribuiValor and pFecha are
        ' set; otherwise the caller must close it.
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                AtribuiValor()
                Localizar = mAtribuiValorOk
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Replaces sbSQL with a SELECT of all 27 columns. pCondicao must supply its own leading WHERE,
    ''' and pTipoOrdem can add ORDER BY text. The spaces appended around them keep the clauses apart
    ''' even when either one is empty.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, Optional pTipoOrdem As String = "")
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, [Codigo da ECF], [Numero do Cupom], Data, Ordem, [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Item Cancelado], [Valor do Desconto], [Valor do Acrescimo], [Desconto Embutido], Periodo, [Tipo de Combustivel], [Codigo da Aliquota], [Codigo do Grupo], [Unidade de Medida], [CST ICMS], [Aliquota ICMS], [Valor PIS], [Valor COFINS], CFOP, [CST PIS], [CST COFINS], [Aliquota PIS], [Aliquota COFINS] FROM MovimentoCupomFiscalItem")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
