' Repairs and cross-checks fiscal coupon and invoice data for company
' gFuncoesDiversas.gEmpresaAzure, within the dates typed in txtDataInicial and txtDataFinal.
' LoopCorrigeCupom4Casas_55 cuts item unit prices and totals to two decimals, then makes each
' coupon header's received value equal to the sum of its items. RelacionaProdutosCstCfop reads
' coupon sales, invoice sales and invoice entries grouped by product. It hands every row to
' CriticaProdutoCstCfop, which writes a fixed-width report line to lArquivoGravacao and flags
' where CFOP or CST differ from the product group's registered codes. LoopCorrigeValorCupom loads
' headers and items into form fields and runs ten AlteraCupomPeloCat52 passes between opening and
' closing a consistency file. All the methods share the form's lSbSQL builder, which is why each
' query starts with Clear.
Imports System.Text
Imports BrabeRio

Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs two passes over the date range. The first cuts every item's unit price and total to two
    ''' decimals. The second copies each coupon's summed item totals into its header. Failed updates
    ''' raise a message box, but the loop goes on.
    ''' </summary>
    Private Sub LoopCorrigeCupom4Casas_55()
        ' Int32 holds the row count of each pass.
        Dim lIndice As Int32
        Dim lErro As Boolean
        Dim lDv As DataView
        Dim lValor As String

        lSbSQL.Clear()
        lSbSQL.Append("SELECT [Codigo da Ecf], Data, [Numero do Cupom], Ordem, [Valor Unitario]")
        lSbSQL.Append("  FROM MovimentoCupomFiscalItem")
        lSbSQL.Append(" WHERE empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
        ' CDate throws if either date box does not hold a valid date, and nothing has been changed
        ' at that point.
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" ORDER BY [Codigo da Ecf], Data, [Numero do Cupom], Ordem")

        ' Stores the result in the form field lDsCupomFiscalItem, which the second pass overwrites
        ' further down.
        lDsCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")


        lDv = lDsCupomFiscalItem.Tables(0).DefaultView
        If lDv.Count > 0 Then

            For lIndice = 0 To lDv.Count - 1

                lblMensagem.Text = "Aguarde... Verificando Valor Unitário >= 3 casas decimais... " & (lIndice + 1).ToString & "/" & lDv.Count
                ' Lets the form repaint the progress label on each row, since the loop runs on the
                ' UI thread.
                Application.DoEvents()

                ' Fixed format of ten integer digits, a separator and four decimals (15
                ' characters). Zero-based indices 13 and 14 are therefore the third and fourth
                ' decimals. Format rounds anything past the fourth decimal first.
                lValor = Format(lDv(lIndice)("Valor Unitario"), "0000000000.0000")
                lErro = False

                ' Flags any price with a non-zero third or fourth decimal. Example: 12.3456 gives
                ' "0000000012.3456", where index 13 is "5", so the row is flagged. 12.3400 passes
                ' untouched.
                If lValor.Substring(13, 1) <> "0" Or
                   lValor.Substring(14, 1) <> "0" Then
                    lErro = True
                End If

                If lErro Then
                    ' Finds the item by company, ECF, coupon number, date and order. The
                    ' properties read next belong to this item. If it is not found, the row is
                    ' skipped silently.
                    If lMovimentoCupomFiscalItem.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure,
                                                                 CShort(lDv(lIndice)("Codigo da Ecf")),
                                                                 CInt(lDv(lIndice)("Numero do Cupom")),
                                                                 CDate(lDv(lIndice)("Data")),
                                                                 CShort(lDv(lIndice)("Ordem"))) Then
                        ' Mid is one-based, so positions 14 and 15 are the third and fourth
                        ' decimals. Setting them to "00" truncates rather than rounds. For
                        ' example, 12.3456 becomes 12.34, not 12.35.
                        Mid(lValor, 14, 2) = "00"
                        lMovimentoCupomFiscalItem.ValorUnitario = CDec(lValor)
                        ' Recomputes the total from the already truncated price and truncates it
                        ' the same way. Example: 12.34 × 0.333 = 4.10922 formats as
                        ' "0000000004.1092", which becomes 4.10.
                        lValor = Format(lMovimentoCupomFiscalItem.ValorUnitario * lMovimentoCupomFiscalItem.Quantidade, "0000000000.0000")
                        Mid(lValor, 14, 2) = "00"
                        lMovimentoCupomFiscalItem.ValorTotal = CDec(lValor)

                        ' Writes the changed price and total back under the same five-part key
                        ' used to find the item.
                        If Not lMovimentoCupomFiscalItem.Alterar(gFuncoesDiversas.gEmpresaAzure,
                                                                    CShort(lDv(lIndice)("Codigo da Ecf")),
                                                                    CInt(lDv(lIndice)("Numero do Cupom")),
                                                                    CDate(lDv(lIndice)("Data")),
                                                                    CShort(lDv(lIndice)("Ordem"))) Then
                            MessageBox.Show("Erro ao alterar item do cupom " & lDv(lIndice)("Numero do Cupom").ToString, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    End If

                End If

            Next

            ' Shown after the loop even when some updates failed, because failures only produce
            ' their own message boxes.
            MessageBox.Show("Primeira Etapa do Processamento concluída com sucesso!", "Término da Etapa 1/2!", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Else
            ' On an empty range, the method still continues into the second pass, which then finds
            ' nothing and shows this same message again.
            MessageBox.Show("Não existe ítem de cupom!", "Atenção!", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' This must run after the first pass, because it sums the Valor Total values just
        ' rewritten. Items flagged [Item Cancelado] are left out of the sum.
        lSbSQL.Clear()
        lSbSQL.Append("SELECT [Codigo da Ecf], Data, [Numero do Cupom], SUM([Valor Total]) AS TOTAL")
        lSbSQL.Append("  FROM MovimentoCupomFiscalItem")
        lSbSQL.Append(" WHERE empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY [Codigo da Ecf], Data, [Numero do Cupom]")
        lSbSQL.Append(" ORDER BY [Codigo da Ecf], Data, [Numero do Cupom]")

        ' Replaces the first pass's rows in the shared field with one summed row per coupon.
        lDsCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        lDv = lDsCupomFiscalItem.Tables(0).DefaultView
        If lDv.Count > 0 Then

            For lIndice = 0 To lDv.Count - 1

                lblMensagem.Text = "Aguarde... Verificando Total... " & (lIndice + 1).ToString & "/" & lDv.Count
                Application.DoEvents()


                ' Finds the header by the same key minus Ordem. Coupons with no header record are
                ' skipped.
                If lMovimentoCupomFiscalCabecalho.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure,
                                                             CShort(lDv(lIndice)("Codigo da Ecf")),
                                                             CInt(lDv(lIndice)("Numero do Cupom")),
                                                             CDate(lDv(lIndice)("Data"))) Then

                    ' The header is rewritten only when the stored received value differs from the
                    ' summed item total. Coupons that already agree cause no database write.
                    If lMovimentoCupomFiscalCabecalho.ValorRecebido <> lDv(lIndice)("TOTAL") Then
                        lMovimentoCupomFiscalCabecalho.ValorRecebido = CDec(lDv(lIndice)("TOTAL"))

                        If Not lMovimentoCupomFiscalCabecalho.Alterar(gFuncoesDiversas.gEmpresaAzure,
                                                                      CShort(lDv(lIndice)("Codigo da Ecf")),
                                                                      CInt(lDv(lIndice)("Numero do Cupom")),
                                                                      CDate(lDv(lIndice)("Data"))) Then
                            MessageBox.Show("Erro ao alterar Cabecalho do cupom " & lDv(lIndice)("Numero do Cupom").ToString, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                End If

            Next

            MessageBox.Show("Processamento concluído com sucesso!", "Fim de Processamento!", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Else
            MessageBox.Show("Não existe ítem de cupom!", "Atenção!", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' Writes a three-section report: coupon sales, invoice sales and invoice entries. Each row of
    ''' the grouped query becomes one report line, and each change of product group adds a group
    ''' header line. Sales rows are checked against the group's output CFOP/CST, and entry rows
    ''' against its input codes. The lArquivoGravacao writer must already be open.
    ''' </summary>
    Private Sub RelacionaProdutosCstCfop()
        Dim lDv As DataView
        Dim lIndice As Int16
        ' Starts at 0 so the first row with a non-zero group code triggers a group header. A group
        ' code of 0 matches this value, so no header is written and the expected codes stay empty.
        Dim lCodGrupo As Int16 = 0
        Dim lNomeGrupo As String
        Dim lCstEntrada As String = ""
        Dim lCfopEntrada As String = ""
        Dim lCstSaida As String = ""
        Dim lCfopSaida As String = ""


        'VENDA DE CUPOM
        lblMensagem.Text = "Aguarde... Lendo Venda Produto Cupom Fiscal Item..."
        Application.DoEvents()

        lSbSQL.Clear()
        ' Sums quantity and value per product, CFOP and CST. A product sold under two CFOP or CST
        ' values therefore yields two lines. Cancelled items are excluded.
        lSbSQL.Append("SELECT [Codigo do Produto], Produto.Nome, CFOP, [CST ICMS], SUM(Quantidade) AS Qtd, ")
        lSbSQL.Append("SUM([Valor Total]) AS ValorTotal, Produto.[Codigo do Grupo], ProdutoGrupo.Nome ")
        lSbSQL.Append("  FROM MovimentoCupomFiscalItem")
        ' LEFT JOINs keep items whose product or group is missing. Their joined columns come back
        ' as DBNull.
        lSbSQL.Append("  LEFT JOIN Produto ON ( MovimentoCupomFiscalItem.Empresa = Produto.Empresa ")
        lSbSQL.Append("                   AND MovimentoCupomFiscalItem.[Codigo do Produto] = Produto.Codigo )")
        lSbSQL.Append("  LEFT JOIN ProdutoGrupo ON ( MovimentoCupomFiscalItem.Empresa = ProdutoGrupo.Empresa ")
        lSbSQL.Append("                   AND MovimentoCupomFiscalItem.[Codigo do Grupo] = ProdutoGrupo.Codigo )")
        lSbSQL.Append(" WHERE MovimentoCupomFiscalItem.empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY ProdutoGrupo.Nome, Produto.[Codigo do Grupo], Produto.Nome, [Codigo do Produto], CFOP, [CST ICMS]")
        lSbSQL.Append(" ORDER BY ProdutoGrupo.Nome, Produto.[Codigo do Grupo], Produto.Nome, [Codigo do Produto], CFOP, [CST ICMS]")

        ' Nome read from this view below is the product name, the first Nome column in the select
        ' list.
        lDv = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoCupomFiscalItem").Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Imprimindo Venda Produto Cupom Fiscal Item..."

        If lDv.Count > 0 Then
            ' The section title call makes CriticaProdutoCstCfop write a separator line, the title
            ' and the column headings.
            CriticaProdutoCstCfop(0, "VENDA POR CUPOM FISCAL", "", "", 0, 0, "", "")
            For lIndice = 0 To lDv.Count - 1

                ' Rows are ordered by group, so a change in group code marks a new group. In that
                ' case the group's expected codes are loaded once and reused for all its products.
                If lCodGrupo <> lDv(lIndice)("Codigo do Grupo") Then
                    lCodGrupo = CShort(lDv(lIndice)("Codigo do Grupo"))
                    If lProdutoGrupo.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lCodGrupo) Then
                        lNomeGrupo = lProdutoGrupo.Nome
                        lCstEntrada = lProdutoGrupo.CstEntrada
                        lCfopEntrada = lProdutoGrupo.CfopEntrada
                        lCstSaida = lProdutoGrupo.CstSaida
                        lCfopSaida = lProdutoGrupo.CfopSaida
                    Else
                        ' Placeholder codes used when the group record is missing. They never
                        ' equal a real CFOP or CST, so every product in such a group shows a
                        ' divergence.
                        lNomeGrupo = "** Inexistente **"
                        lCstEntrada = "***"
                        lCfopEntrada = "****"
                        lCstSaida = "***"
                        lCfopSaida = "****"
                    End If
                    ' A pCfopGrupo of "----" tells CriticaProdutoCstCfop to write a group header.
                    ' The group's expected CFOP and CST go in the CFOP/CST columns.
                    CriticaProdutoCstCfop(0, lCodGrupo & "-" & lNomeGrupo, lCfopSaida, lCstSaida, 0, 0, "----", "---")
                End If
                ' Each product line is compared against the group's output (saída) codes, because
                ' these rows are sales.
                CriticaProdutoCstCfop(CInt(lDv(lIndice)("Codigo do Produto")),
                                      CStr(lDv(lIndice)("Nome")),
                                      CStr(lDv(lIndice)("CFOP")),
                                      CStr(lDv(lIndice)("CST ICMS")),
                                      CDec(lDv(lIndice)("QTD")),
                                      CDec(lDv(lIndice)("ValorTotal")),
                                      lCfopSaida,
                                      lCstSaida)
            Next
        End If

        'VENDA DE NOTA FISCAL
        lblMensagem.Text = "Aguarde... Lendo Venda Produto Nota Fiscal Item..."
        Application.DoEvents()

        ' Resets the group state so the first invoice row always starts a new group header, even
        ' if its group matches the last coupon group.
        lCodGrupo = 0
        lCstEntrada = ""
        lCfopEntrada = ""
        lCstSaida = ""
        lCfopSaida = ""


        lSbSQL.Clear()
        lSbSQL.Append("SELECT [Codigo do Produto], Produto.Nome, CFOP, [CST do ICMS], SUM(Quantidade) AS Qtd, ")
        lSbSQL.Append("SUM([Valor Total]) AS ValorTotal, Produto.[Codigo do Grupo]")
        lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
        lSbSQL.Append("  LEFT JOIN Produto ON ( MovimentoNotaFiscalItem.Empresa = Produto.Empresa ")
        lSbSQL.Append("                   AND MovimentoNotaFiscalItem.[Codigo do Produto] = Produto.Codigo )")
        lSbSQL.Append(" WHERE MovimentoNotaFiscalItem.empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
        ' Only invoice items marked as outgoing (Saida) count here, filtered on issue date rather
        ' than the coupon Data column.
        lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY Produto.[Codigo do Grupo], Produto.Nome, [Codigo do Produto], CFOP, [CST do ICMS]")
        lSbSQL.Append(" ORDER BY Produto.[Codigo do Grupo], Produto.Nome, CFOP, [CST do ICMS]")

        lDv = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoNotaFiscalItem").Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Imprimindo Venda Produto Nota Fiscal Item..."

        If lDv.Count > 0 Then
            CriticaProdutoCstCfop(0, "VENDA POR NOTA FISCAL", "", "", 0, 0, "", "")
            For lIndice = 0 To lDv.Count - 1

                If lCodGrupo <> lDv(lIndice)("Codigo do Grupo") Then
                    lCodGrupo = CShort(lDv(lIndice)("Codigo do Grupo"))
                    If lProdutoGrupo.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lCodGrupo) Then
                        lNomeGrupo = lProdutoGrupo.Nome
                        lCstEntrada = lProdutoGrupo.CstEntrada
                        lCfopEntrada = lProdutoGrupo.CfopEntrada
                        lCstSaida = lProdutoGrupo.CstSaida
                        lCfopSaida = lProdutoGrupo.CfopSaida
                    Else
                        lNomeGrupo = "** Inexistente **"
                        lCstEntrada = "***"
                        lCfopEntrada = "****"
                        lCstSaida = "***"
                        lCfopSaida = "****"
                    End If
                    CriticaProdutoCstCfop(0, lCodGrupo & "-" & lNomeGrupo, lCfopSaida, lCstSaida, 0, 0, "----", "---")
                End If
                CriticaProdutoCstCfop(CInt(lDv(lIndice)("Codigo do Produto")),
                                      CStr(lDv(lIndice)("Nome")),
                                      CStr(lDv(lIndice)("CFOP")),
                                      CStr(lDv(lIndice)("CST do ICMS")),
                                      CDec(lDv(lIndice)("QTD")),
                                      CDec(lDv(lIndice)("ValorTotal")),
                                      lCfopSaida,
                                      lCstSaida)
            Next
        End If

        'ENTRADA DE NOTA FISCAL
        lblMensagem.Text = "Aguarde... Lendo Entrada Produto Nota Fiscal Item..."
        Application.DoEvents()

        lCodGrupo = 0
        lCstEntrada = ""
        lCfopEntrada = ""
        lCstSaida = ""
        lCfopSaida = ""

        lSbSQL.Clear()
        lSbSQL.Append("SELECT [Codigo do Produto], Produto.Nome, CFOP, [CST do ICMS], SUM(Quantidade) AS Qtd, ")
        lSbSQL.Append("SUM([Valor Total]) AS ValorTotal, Produto.[Codigo do Grupo]")
        lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
        lSbSQL.Append("  LEFT JOIN Produto ON ( MovimentoNotaFiscalItem.Empresa = Produto.Empresa ")
        lSbSQL.Append("                   AND MovimentoNotaFiscalItem.[Codigo do Produto] = Produto.Codigo )")
        lSbSQL.Append(" WHERE MovimentoNotaFiscalItem.empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
        ' Same query as the sales section, except it selects incoming items (Entrada).
        lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY Produto.[Codigo do Grupo], Produto.Nome, [Codigo do Produto], CFOP, [CST do ICMS]")
        lSbSQL.Append(" ORDER BY Produto.[Codigo do Grupo], Produto.Nome, CFOP, [CST do ICMS]")

        lDv = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoNotaFiscalItem").Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Imprimindo Entrada Produto Nota Fiscal Item..."

        If lDv.Count > 0 Then
            CriticaProdutoCstCfop(0, "ENTRADA DE NOTA FISCAL", "", "", 0, 0, "", "")
            For lIndice = 0 To lDv.Count - 1

                If lCodGrupo <> lDv(lIndice)("Codigo do Grupo") Then
                    lCodGrupo = CShort(lDv(lIndice)("Codigo do Grupo"))
                    If lProdutoGrupo.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lCodGrupo) Then
                        lNomeGrupo = lProdutoGrupo.Nome
                        lCstEntrada = lProdutoGrupo.CstEntrada
                        lCfopEntrada = lProdutoGrupo.CfopEntrada
                        lCstSaida = lProdutoGrupo.CstSaida
                        lCfopSaida = lProdutoGrupo.CfopSaida
                    Else
                        lNomeGrupo = "** Inexistente **"
                        lCstEntrada = "***"
                        lCfopEntrada = "****"
                        lCstSaida = "***"
                        lCfopSaida = "****"
                    End If
                    ' Entry sections use the group's input (entrada) CFOP and CST, both in the
                    ' header and in the comparison below.
                    CriticaProdutoCstCfop(0, lCodGrupo & "-" & lNomeGrupo, lCfopEntrada, lCstEntrada, 0, 0, "----", "---")
                End If
                CriticaProdutoCstCfop(CInt(lDv(lIndice)("Codigo do Produto")),
                                      CStr(lDv(lIndice)("Nome")),
                                      CStr(lDv(lIndice)("CFOP")),
                                      CStr(lDv(lIndice)("CST do ICMS")),
                                      CDec(lDv(lIndice)("QTD")),
                                      CDec(lDv(lIndice)("ValorTotal")),
                                      lCfopEntrada,
                                      lCstEntrada)
            Next
        End If

        lblMensagem.Text = ""
        Application.DoEvents()

    End Sub



    ''' <summary>
    ''' Formats one report line and writes it to lArquivoGravacao. pCfopGrupo = "----" selects a
    ''' group header. One of the three section titles in pNome selects a title block. Anything else
    ''' is a product line, which fills the DIVERGENCIA columns with the group's codes where the
    ''' product's codes differ.
    ''' </summary>
    Private Sub CriticaProdutoCstCfop(pCodigo As Int32,
                                     pNome As String,
                                     pCFOP As String,
                                     pCST As String,
                                     pQuantidade As Decimal,
                                     pValorTotal As Decimal,
                                     pCfopGrupo As String,
                                     pCstGrupo As String)
        Dim lIdentacao As Int16
        Dim lLinha1 As String

        ' lLinha is a shared builder field, so it is cleared on each call before the line is
        ' built.
        lLinha.Clear()

        If pCfopGrupo = "----" Then
            ' Blank template whose width fixes every column. Mid assignments overwrite in place
            ' without changing the length, and text longer than its slot is cut. Names longer than
            ' 40 characters are truncated.
            lLinha1 = "                                                                                                "
            Mid(lLinha1, 1, 5) = "Grupo"
            Mid(lLinha1, 7, 40) = pNome
            Mid(lLinha1, 48, 4) = pCFOP
            Mid(lLinha1, 54, 3) = pCST

            lLinha.Append(vbNewLine)
            lLinha.Append(lLinha1)

        Else

            ' Section titles are recognised only by these exact names. The caller passes empty
            ' group codes for them.
            If pNome = "VENDA POR CUPOM FISCAL" Or
               pNome = "VENDA POR NOTA FISCAL" Or
               pNome = "ENTRADA DE NOTA FISCAL" Then
                lLinha.Append(vbNewLine)
                lLinha.Append("------------------------------------------------------------------------------------------------")
                lLinha.Append(vbNewLine)
                lLinha.Append(pNome)
                lLinha.Append(vbNewLine)
                lLinha.Append(" Cod. Nome do Produto                          CFOP  CST    Quantidade     Vlr.Total DIVERGENCIA")
            Else
                lLinha1 = "                                                                                                "
                ' Right-aligns the product code so it ends at column 5. Example: code 123 has
                ' length 3, so it starts at column 3 and fills columns 3 to 5. Codes must have at
                ' most five digits, or the start falls below 1 and Mid throws.
                lIdentacao = CShort(Format(pCodigo, "###0").Length)
                Mid(lLinha1, 6 - lIdentacao, lIdentacao) = Format(pCodigo, "###0")
                Mid(lLinha1, 7, 40) = pNome
                Mid(lLinha1, 48, 4) = pCFOP
                ' The CST is padded with leading zeros to three characters, for example "60"
                ' becomes "060" and "0" becomes "000". The same padding is applied when comparing
                ' with the group's CST below.
                Mid(lLinha1, 54, 3) = pCST.PadLeft(3, "0"c)
                ' Quantity ends at column 70 and the total at column 84, each right-aligned the
                ' same way. Example: "1,234.50" has length 8, so it starts at column 63.
                lIdentacao = CShort(Format(pQuantidade, "##,###,##0.00").Length)
                Mid(lLinha1, 71 - lIdentacao, lIdentacao) = Format(pQuantidade, "##,###,##0.00")
                lIdentacao = CShort(Format(pValorTotal, "##,###,##0.00").Length)
                Mid(lLinha1, 85 - lIdentacao, lIdentacao) = Format(pValorTotal, "##,###,##0.00")

                ' CFOP 5929 and 6929 are never flagged as differing from the group's CFOP. Only
                ' the CST check below applies to them.
                If pCFOP <> "5929" And
                   pCFOP <> "6929" Then
                    If pCFOP <> pCfopGrupo Then
                        ' An empty column means the CFOP matches. Otherwise the group's expected
                        ' CFOP is printed in the DIVERGENCIA area at column 87.
                        Mid(lLinha1, 87, 4) = pCfopGrupo
                    End If
                End If

                ' Compares the zero-padded CST with the group's CST as stored, so a group CST
                ' saved without leading zeros always shows as divergent.
                If pCST.PadLeft(3, "0"c) <> pCstGrupo Then
                    Mid(lLinha1, 92, 3) = pCstGrupo
                End If

                lLinha.Append(lLinha1)
            End If
        End If
        ' Header lines begin with vbNewLine, which leaves a blank line before them in the file.
        lArquivoGravacao.WriteLine(lLinha.ToString)

    End Sub



    ''' <summary>
    ''' Does nothing unless CriaArquivoDeConsistencia returns True. Otherwise it loads the range's
    ''' coupon headers and items, runs AlteraCupomPeloCat52 with 1 to 10 in order, then calls
    ''' FechaArquivoSpedFiscal.
    ''' </summary>
    Private Sub LoopCorrigeValorCupom()
        Dim lIndice As Int16

        If CriaArquivoDeConsistencia() Then

            lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalCabecalho..."
            Application.DoEvents()

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo da ECF], Data, [Numero do Cupom], [Valor Recebido], [Valor do Desconto], [Cupom Cancelado]")
            lSbSQL.Append(" FROM MovimentoCupomFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" ORDER BY [Codigo da ECF], Data, [Numero do Cupom]")

            ' Headers and items go into form fields, not locals, so the AlteraCupomPeloCat52 calls
            ' below can reach them.
            lDsCupomFiscalCabecalho = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalCabecalho")

            lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem..."
            Application.DoEvents()

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo da ECF], Data, [Numero do Cupom], Ordem, [Codigo do Produto], [Valor Unitario], ")
            lSbSQL.Append("Quantidade, [Valor Total], [Item Cancelado], [Valor do Desconto], [Valor do Acrescimo], ")
            lSbSQL.Append("[Desconto Embutido], [Codigo da Aliquota], [Aliquota ICMS]")
            lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" ORDER BY [Codigo da ECF], Data, [Numero do Cupom], Ordem")

            lDsCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

            ' The ten steps run in fixed order 1 to 10 over the same loaded datasets. Each step is
            ' handed its number.
            For lIndice = 1 To 10

                AlteraCupomPeloCat52(lIndice)

            Next

            ' Reached only when the file was created, so the close call always follows a
            ' successful CriaArquivoDeConsistencia.
            FechaArquivoSpedFiscal()
        End If

    End Sub

End Class
