' Builds the C400 records of the SPED Fiscal file from fiscal-coupon data in the Azure database,
' one record per ECF equipment that has coupon items in the period. GeraRegistroC400 first runs
' five queries (header, items, and grouped summaries for C410, C460 and C490), all filtered by the
' same company and date rules. It stores their results in form-level datasets rather than locals.
' It then walks the EquipamentoECF rows and writes a |C400| line to lArquivoGravacao for each
' matching ECF. For each of those it bumps the block C and C400 counters and calls
' GeraRegistroC405 once per day, extemporaneous days first, then the form's period.
Imports System.Text

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only the equipment loop and its C405 calls sit inside the Try. An exception there sets
    ''' lErroGerarArquivo and is logged, not rethrown. A failure in any of the five earlier queries
    ''' propagates to the caller instead.
    ''' </summary>
    Private Sub GeraRegistroC400()
        Dim lIndice As Int16
        Dim lDataRegistroC405 As Date
        Dim lDvEquipamentoECF As New DataView
        'Cupom Fiscal
        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalCabecalho..."
        ' DoEvents lets the label repaint before the blocking query runs. It also processes any
        ' other pending window messages while this method is working.
        Application.DoEvents()
        lSbSQL.Clear()
        lSbSQL.Append("SELECT Data, [Codigo da ECF], [Cupom Cancelado], [Numero do Cupom], [Data do Cupom], [Valor Recebido], ")
        lSbSQL.Append("[CPF CNPJ], Nome ")
        lSbSQL.Append(" FROM MovimentoCupomFiscalCabecalho")
        ' Company 77 also reads rows belonging to company 78. Every data query below repeats this
        ' rule, while the EquipamentoECF query narrows it further.
        If gFuncoesDiversas.gEmpresaAzure = 77 Then
            lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        End If
        ' Any value other than this sentinel means an extemporaneous range was set, so rows from
        ' either range qualify. With days 1–31 as the period and a two-day extemporaneous range,
        ' rows from 33 days can come back.
        If lDataExtemporaneaInicial <> "01/01/0001" Then
            lSbSQL.Append("   AND ((Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure) & ")")
            lSbSQL.Append("        OR (Data >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
        Else
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
        End If
        ' Company 102 keeps cancelled coupons, and every other company gets only non-cancelled
        ' ones. The item queries below apply the same exception to cancelled items.
        If gFuncoesDiversas.gEmpresaAzure <> 102 Then
            lSbSQL.Append("   AND [Cupom Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        End If
        lSbSQL.Append(" ORDER BY Data, [Codigo da ECF], [Numero do Cupom]")
        ' The MontaDS result is kept in a form-level field, so it outlives this method.
        lDsCupomFiscalCabecalho = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalCabecalho")
        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem..."
        Application.DoEvents()
        lSbSQL.Clear()
        lSbSQL.Append("SELECT Data, [Codigo da ECF], [Numero do Cupom], [Codigo do Produto], Quantidade, [Unidade de Medida], ")
        ' The item value is net: total minus discount plus surcharge. It is aliased back to [Valor
        ' Total], so readers of this dataset see the adjusted amount under the original column
        ' name.
        lSbSQL.Append("([Valor Total] - [Valor do Desconto] + [Valor do Acrescimo]) AS [Valor Total], ")
        lSbSQL.Append("[CST ICMS], [Aliquota ICMS], [Tipo de Combustivel], [Item Cancelado], [Codigo da Aliquota], ")
        lSbSQL.Append("[Valor PIS], [Valor COFINS], [Codigo do Grupo], CFOP, [Aliquota PIS], [Aliquota COFINS]")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        If gFuncoesDiversas.gEmpresaAzure = 77 Then
            lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        End If
        If lDataExtemporaneaInicial <> "01/01/0001" Then
            lSbSQL.Append("   AND ((Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure) & ")")
            lSbSQL.Append("        OR (Data >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
        Else
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
        End If
        If gFuncoesDiversas.gEmpresaAzure <> 102 Then
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        End If
        lSbSQL.Append(" ORDER BY Data, [Codigo da ECF], [Numero do Cupom], [Codigo do Produto]")
        lDsCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")


        lSbSQL.Clear()
        ' Total Venda sums the raw [Valor Total] without discount or surcharge, unlike the item,
        ' C460 and C490 queries. The query yields one row per ECF, day and PIS/COFINS rate pair.
        lSbSQL.Append("SELECT [Codigo da Ecf], Data, [Aliquota PIS], [Aliquota COFINS], SUM([Valor Total]) AS [Total Venda], SUM([Valor PIS]) AS [Total PIS], SUM([Valor COFINS]) AS [Total COFINS]")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        If gFuncoesDiversas.gEmpresaAzure = 77 Then
            lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        End If
        If lDataExtemporaneaInicial <> "01/01/0001" Then
            lSbSQL.Append("   AND ((Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure) & ")")
            lSbSQL.Append("        OR (Data >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
        Else
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
        End If
        If gFuncoesDiversas.gEmpresaAzure <> 102 Then
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        End If
        ' This fuel-type filter applies to the C410 and C460 summaries only. The C490 summary
        ' below includes items of every fuel type.
        lSbSQL.Append("   AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto("", gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY [Codigo da Ecf], Data, [Aliquota PIS], [Aliquota COFINS]")
        lSbSQL.Append(" ORDER BY [Codigo da Ecf], Data, [Aliquota PIS], [Aliquota COFINS]")
        lDsCupomFiscalResumoC410 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscal (Resumo C460)..."
        Application.DoEvents()
        lSbSQL.Clear()
        ' Yields one row per ECF, day and coupon number, each holding that coupon's net total.
        lSbSQL.Append("SELECT [Codigo da Ecf], Data, [Numero do Cupom], ")
        lSbSQL.Append("SUM([Valor Total] - [Valor do Desconto] + [Valor do Acrescimo]) AS Total ")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        If gFuncoesDiversas.gEmpresaAzure = 77 Then
            lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        End If
        If lDataExtemporaneaInicial <> "01/01/0001" Then
            lSbSQL.Append("   AND ((Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure) & ")")
            lSbSQL.Append("        OR (Data >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
        Else
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
        End If
        If gFuncoesDiversas.gEmpresaAzure <> 102 Then
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        End If
        lSbSQL.Append("   AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto("", gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY [Codigo da Ecf], Data, [Numero do Cupom]")
        lSbSQL.Append(" ORDER BY [Codigo da Ecf], Data, [Numero do Cupom]")
        lDsCupomFiscalResumoC460 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscal (Resumo C490)..."
        Application.DoEvents()
        lSbSQL.Clear()
        ' Yields one row per ECF, day, CST, CFOP and ICMS rate.
        lSbSQL.Append("SELECT [Codigo da Ecf], Data, [CST ICMS], CFOP, [Aliquota ICMS], ")
        ' VL_OPR subtracts the discount and adds the surcharge, like the item and C460
        ' totals. For 100 total, 5 discount and 2 surcharge it gives 97, as they do.
        lSbSQL.Append("SUM([Valor Total] - [Valor do Desconto] + [Valor do Acrescimo]) AS VL_OPR ")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        If gFuncoesDiversas.gEmpresaAzure = 77 Then
            lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        End If
        If lDataExtemporaneaInicial <> "01/01/0001" Then
            lSbSQL.Append("   AND ((Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure) & ")")
            lSbSQL.Append("        OR (Data >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
        Else
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
        End If
        If gFuncoesDiversas.gEmpresaAzure <> 102 Then
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        End If
        lSbSQL.Append(" GROUP BY [Codigo da Ecf], Data, [CST ICMS], CFOP, [Aliquota ICMS]")
        lSbSQL.Append(" ORDER BY [Codigo da Ecf], Data, [CST ICMS], CFOP, [Aliquota ICMS]")
        lDsCupomFiscalResumoC490 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")
        lblMensagem.Text = "Aguarde... Gerando Registro C400"
        Application.DoEvents()
        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo do Modelo], [Modelo do Equipamento], [Numero de Serie], [Numero do Caixa]")
            lSbSQL.Append(" FROM EquipamentoECF")
            ' The 77/78 union applies to equipment only when the start date falls inside the range
            ' written in this condition. The literals are converted to Date using the current
            ' culture. Because And does not short-circuit, CDate parses txtDataInicial for every
            ' company, so an unparseable date raises here and goes to the Catch.
            If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text) >= "01/07/2013" And CDate(txtDataInicial.Text) <= "30/09/2013" Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            lSbSQL.Append(" ORDER BY [Numero do Caixa]")
            ' Rows are ordered by cash register number, so the C400 records are written in that
            ' order.
            lDvEquipamentoECF = gConexaoAzure.MontaDS(lSbSQL.ToString, "EquipamentoECF").Tables(0).DefaultView
            If lDvEquipamentoECF.Count > 0 Then
                For lIndice = 0 To lDvEquipamentoECF.Count - 1
                    Dim lDvCupomFiscalItem As DataView
                    ' The items dataset is filtered per equipment through the table's shared
                    ' DefaultView. The last filter set stays on that view after the loop ends.
                    lDvCupomFiscalItem = lDsCupomFiscalItem.Tables(0).DefaultView
                    lSbSQL.Clear()
                    lSbSQL.Append("[Codigo da ECF] = ")
                    ' The register number is matched against [Codigo da ECF] as an unquoted
                    ' literal, so it must render as a value the filter expression can parse.
                    ' Otherwise setting RowFilter raises into the Catch.
                    lSbSQL.Append(lDvEquipamentoECF.Item(lIndice).Item("Numero do Caixa").ToString)
                    lDvCupomFiscalItem.RowFilter = lSbSQL.ToString()
                    ' Equipment with no loaded items in the period gets neither a C400 record nor
                    ' any C405 records.
                    If lDvCupomFiscalItem.Count > 0 Then
                        lLinha.Clear()
                        ' Produces |C400|model code|model|serial|register| with each field value
                        ' appended as it comes from the row.
                        lLinha.Append("|C400|")
                        lLinha.Append(lDvEquipamentoECF.Item(lIndice).Item("Codigo do Modelo"))
                        lLinha.Append("|")
                        lLinha.Append(lDvEquipamentoECF.Item(lIndice).Item("Modelo do Equipamento"))
                        lLinha.Append("|")
                        lLinha.Append(lDvEquipamentoECF.Item(lIndice).Item("Numero de Serie"))
                        lLinha.Append("|")
                        lLinha.Append(lDvEquipamentoECF.Item(lIndice).Item("Numero do Caixa"))
                        lLinha.Append("|")
                        lArquivoGravacao.WriteLine(lLinha.ToString())
                        ' Both counters advance once per written line.
                        lTotalBlocoC += 1
                        lTotalC400 += 1

                        ' Extemporaneous days go out before the period's days, with one
                        ' GeraRegistroC405 call per calendar day, both ends included. If the two
                        ' ranges overlap, the shared days are passed twice.
                        If lDataExtemporaneaInicial <> "01/01/0001" Then
                            lDataRegistroC405 = lDataExtemporaneaInicial
                            While lDataRegistroC405 <= lDataExtemporaneaFinal
                                GeraRegistroC405(lDvEquipamentoECF.Item(lIndice).Item("Numero do Caixa"), lDataRegistroC405)
                                lDataRegistroC405 = lDataRegistroC405.AddDays(1)
                            End While
                        End If

                        ' Assigning the textbox string to a Date here, and comparing against it in
                        ' the loop, relies on implicit conversion with the current culture.
                        lDataRegistroC405 = txtDataInicial.Text

                        ' The loop is inclusive, so a period of days 1–31 gives 31 calls for this
                        ' register.
                        While lDataRegistroC405 <= txtDataFinal.Text
                            GeraRegistroC405(lDvEquipamentoECF.Item(lIndice).Item("Numero do Caixa"), lDataRegistroC405)
                            lDataRegistroC405 = lDataRegistroC405.AddDays(1)
                        End While
                    End If
                Next
            End If
            lDvEquipamentoECF.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            ' lSbSQL is logged as context, but a failure inside the loop leaves it holding the
            ' last row filter rather than a query.
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistroC400 Erro ao gerar registro C400.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
        End Try
    End Sub
End Class
