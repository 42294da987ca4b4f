Imports BrabeRio

Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Replaces the Azure output-invoice items of one company and period with rows read from the
    ''' source database. The result is True when the run ends without an exception, even if some
    ''' items failed to be included. Any exception is shown and logged, and False is returned.
    ''' </summary>
    Private Function SgpImportaNFeSaidaItem() As Boolean
        Dim vRetorno As Boolean
        Dim vDvMov As DataView
        Dim vIndice As Integer
        ' Holds the row count reported by the delete. After a Yes answer, zero is reported as a
        ' failed delete.
        Dim vQtdExcluido As Integer = 0
        ' vNumeroDocumento and vOrdem carry state between loop passes: the last document number
        ' seen, and the item position given to the next row.
        Dim vNumeroDocumento As Integer = 0
        Dim vOrdem As Integer = 0

        vRetorno = False
        Try

            'Monta DataSet com Itens a serem Excluidos
            lSbSQL.Clear()
            ' The count uses the same filter as the DELETE below, so the number shown in the
            ' prompt is the number the delete is expected to remove.
            lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
            lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
            ' Uses the Azure company key. The source queries filter by gEmpresaBD instead.
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            ' Both date limits are inclusive.
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
            ' Model codes 55 and 57 are both matched, and only rows flagged as output are counted.
            lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("55", gBdFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("57", gBdFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(" )")
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gBdFuncoesDiversas.bdEnumAzure))

            ' COUNT returns exactly one row even when nothing matches, so Item(0) exists here.
            vDvMov = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If vDvMov.Item(0).Item("Quantidade") > 0 Then
                ' Button2 is the default, so pressing Enter answers No. With No the existing rows
                ' stay, and the import adds to them.
                If (MessageBox.Show("Existe " & vDvMov.Item(0).Item("Quantidade") & " registro(s) na tabela MovimentoNotaFiscalItem (Saida) Doc(55)!" & vbNewLine & _
                                    "Deseja Excluí-los antes de importar?", "Exclusão de MovimentoNotaFiscalItem (Saida) Doc(55)!", MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)) = Windows.Forms.DialogResult.Yes Then


                    'Exclui Itens
                    lSbSQL.Clear()
                    lSbSQL.Append("DELETE")
                    lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
                    lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("55", gBdFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("57", gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.Append(" )")
                    lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gBdFuncoesDiversas.bdEnumAzure))

                    vQtdExcluido = gConexaoAzure.ExecutaComandoSQLSemRetorno(lSbSQL.ToString, 1000)

                    ' The count was above zero, so a delete that affects no rows is reported as an
                    ' error. The import goes on either way.
                    If vQtdExcluido > 0 Then
                        MessageBox.Show("Foi excluído " & CStr(vQtdExcluido) & " registro(s) da tabela  MovimentoNotaFiscalItem (Saida) Doc(55)!", _
                                        "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("Não foi possível excluir os " & vDvMov.Item(0).Item("Quantidade") & " registro(s) da tabela MovimentoNotaFiscalCabecalho (Saida) Doc(55)!", _
                                        "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End If

            ' The count view is not used again once the prompt has been answered.
            vDvMov.Dispose()

            lSbSQL.Clear()
            ' Both branches alias their columns to the same names, and only the PostgreSQL one
            ' adds Saida_Dev.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                ' The emission date fills both Data da Entrada and Data da Emissao. Fields the
                ' source lacks come back as constants: Entrada 0, Saida 1, CST '060', and zeros
                ' for the discount and ICMS values.
                lSbSQL.Append("SELECT MovimentoNotaFiscalSaidaItem.Data AS [Data da Entrada], MovimentoNotaFiscalSaidaItem.Data AS [Data da Emissao], MovimentoNotaFiscalSaidaItem.[Codigo de Produto] AS [Codigo do Produto], ")
                lSbSQL.Append("MovimentoNotaFiscalSaidaItem.Numero AS [Numero do Documento], MovimentoNotaFiscalSaidaItem.[Preco de Custo], ")
                lSbSQL.Append("MovimentoNotaFiscalSaidaItem.Quantidade, MovimentoNotaFiscalSaidaItem.Total AS [Total do Custo], MovimentoNotaFiscalSaidaItem.CFOP, ")
                lSbSQL.Append("MovimentoNotaFiscalSaidaItem.[Codigo do Documento] AS Modelo, MovimentoNotaFiscalSaidaItem.Serie, MovimentoNotaFiscalSaidaItem.Ordem, 0 AS Entrada, 1 AS Saida, ")
                lSbSQL.Append("MovimentoNotaFiscalSaidaItem.Cancelado AS Cancelada, '060' AS CST, ")
                lSbSQL.Append("MovimentoNotaFiscalSaidaCabecalho.[Codigo de Cliente] AS [Codigo do Fornecedor], ")
                lSbSQL.Append("0 AS [Valor do Desconto], 0 AS [Base de Calculo ICMS], 0 AS ICMS, 0 AS [Aliquota ICMS] ")
                lSbSQL.Append("  FROM MovimentoNotaFiscalSaidaItem, MovimentoNotaFiscalSaidaCabecalho")
                lSbSQL.Append(" WHERE MovimentoNotaFiscalSaidaItem.Empresa = " & gFuncoesDiversas.gEmpresaBD)
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                ' Only items that are not cancelled are read, so the Cancelada column holds false
                ' in every returned row.
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.Cancelado = " & gFuncoesDiversas.PreparaBooleano(False, gBdFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.[Codigo do Documento] IN ( " & gFuncoesDiversas.PreparaTexto("55", gBdFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("57", gBdFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(" )")
                ' Items are joined to their header by company, date, series and number, which
                ' brings in the customer code as Codigo do Fornecedor.
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.Empresa = MovimentoNotaFiscalSaidaCabecalho.Empresa")
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.Data = MovimentoNotaFiscalSaidaCabecalho.Data")
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.Serie = MovimentoNotaFiscalSaidaCabecalho.Serie")
                lSbSQL.Append("   AND MovimentoNotaFiscalSaidaItem.Numero = MovimentoNotaFiscalSaidaCabecalho.Numero")
                ' Ordering by date, number and Ordem keeps each document's items together and in
                ' their source order.
                lSbSQL.Append(" ORDER BY MovimentoNotaFiscalSaidaItem.Data, MovimentoNotaFiscalSaidaItem.Numero, MovimentoNotaFiscalSaidaItem.Ordem")

                ' lDvEntradaCab is a class field, and only a row index is passed to
                ' IncluiMovimentoNotaFiscalItem below.
                lDvEntradaCab = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                ' Modelo and Cancelada are constants here, 55 and 0, and this branch applies no
                ' model filter.
                lSbSQL.Append("SELECT movimento_nota_fiscal_saida.data_de_emissao AS""Data da Emissao"", 55 AS ""Modelo"", movimento_nota_fiscal_saida.serie_da_nota as ""Serie"", movimento_nota_fiscal_saida.numero_da_nota AS""Numero do Documento"", movimento_cabecalho_nota_fiscal_saida.codigo_do_cliente AS""Codigo do Fornecedor"", ")
                lSbSQL.Append("movimento_nota_fiscal_saida.sequencia AS Ordem, 0 as Entrada, 1 as Saida,  movimento_nota_fiscal_saida.codificacao_fiscal AS""CFOP"", ")
                lSbSQL.Append("movimento_nota_fiscal_saida.codigo_do_produto AS""Codigo do Produto"", movimento_nota_fiscal_saida.valor_unitario AS ""Preco de Custo"", movimento_nota_fiscal_saida.quantidade AS ""Quantidade"", movimento_nota_fiscal_saida.valor_total AS ""Total do Custo"", movimento_nota_fiscal_saida.desconto_produto AS ""Valor do Desconto"", ")
                lSbSQL.Append("movimento_nota_fiscal_saida.codigo_situacao_tributaria AS ""CST"", 0 as ""Base de Calculo ICMS"", 0 AS ""Aliquota ICMS"", 0 as ""ICMS"", ")
                lSbSQL.Append("0 AS ""Cancelada"", movimento_nota_fiscal_saida.data_de_emissao AS ""Data da Entrada"", movimento_cabecalho_nota_fiscal_saida.saida_dev AS ""Saida_Dev""")
                lSbSQL.Append("  FROM movimento_nota_fiscal_saida, movimento_cabecalho_nota_fiscal_saida")
                lSbSQL.Append(" WHERE movimento_nota_fiscal_saida.empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
                lSbSQL.Append("   AND movimento_nota_fiscal_saida.data_de_emissao >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append("   AND movimento_nota_fiscal_saida.data_de_emissao <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                ' Every number read is above zero and vNumeroDocumento starts at 0, so the first
                ' row always resets the item counter in the loop.
                lSbSQL.Append("   AND movimento_nota_fiscal_saida.numero_da_nota > 0") 'RECUPERA SOMENTE DOCUMENTO FISCAL ITEM (NFE)
                lSbSQL.Append("   AND movimento_nota_fiscal_saida.empresa = movimento_cabecalho_nota_fiscal_saida.empresa")
                lSbSQL.Append("   AND movimento_nota_fiscal_saida.data_de_emissao = movimento_cabecalho_nota_fiscal_saida.data_de_emissao")
                lSbSQL.Append("   AND movimento_nota_fiscal_saida.serie_da_nota = movimento_cabecalho_nota_fiscal_saida.serie_nf")
                lSbSQL.Append("   AND movimento_nota_fiscal_saida.numero_da_nota = movimento_cabecalho_nota_fiscal_saida.numero_nf")

                ' Text in txtParcial is appended verbatim as one more AND condition. It must be
                ' valid PostgreSQL and can refer to the two tables in this FROM clause.
                If txtParcial.Text <> "" Then
                    lSbSQL.Append(" AND ")
                    lSbSQL.Append(txtParcial.Text)
                    lSbSQL.Append(" ")
                End If

                ' Items are not ordered by sequencia here. The loop numbers them itself instead.
                lSbSQL.Append(" ORDER BY ""Data da Entrada"", ""Numero do Documento""")

                lDvEntradaCab = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            End If

            ' With no rows the loop body never runs, and the function still returns True.
            For vIndice = 0 To lDvEntradaCab.Count - 1

                lblMensagem.Text = "Aguarde... Importando NFeSaidaItem Doc(55) (" + (vIndice + 1).ToString + " de " + lDvEntradaCab.Count.ToString + " )"

                ' Lets the progress label repaint while this synchronous loop runs on the UI
                ' thread.
                System.Windows.Forms.Application.DoEvents()

                If lEmpresa.TipoBD = "POSTGRESQL" Then
                    ' Only the document number is compared. Val turns it into a number, and any
                    ' change resets the counter, so numbers 10, 10, 11 get Ordem 1, 2, 1. Adjacent
                    ' rows that share a number but differ in series or date continue one sequence.
                    If Val(lDvEntradaCab(vIndice)("Numero do Documento")) <> vNumeroDocumento Then
                        vNumeroDocumento = Val(lDvEntradaCab(vIndice)("Numero do Documento"))
                        vOrdem = 0
                    End If
                End If

                ' For SQL Server the counter is never reset, so vOrdem runs from 1 to N over all
                ' rows read rather than per document.
                vOrdem = vOrdem + 1
                ' False is passed for every row. A failed item shows one message, and the loop
                ' goes on with the next row.
                If Not IncluiMovimentoNotaFiscalItem(vIndice, False, vOrdem) Then
                    MessageBox.Show("Não foi possível incluir a NFe Saida Item de Numero=" & lDvEntradaCab(vIndice)("Numero do Documento"), _
                                   "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Next
            ' Disposes the shared view once the last row has been handled.
            lDvEntradaCab.Dispose()
            vRetorno = True
        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".SgpImportaNFeSaidaItem Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The log gets the last SQL built, which is the count, the delete or the source query,
            ' depending on where the error happened.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".SgpImportaNFeSaidaItem Erro desconhecido.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

        ' vRetorno stays False when an exception skipped the end of the Try block.
        Return vRetorno
    End Function

End Class
