' Checks, for one fiscal printer and the period from lDataInicial to lDataFinal, that the sales
' recorded item by item in MovimentoCupomFiscalItem agree, per date and ICMS rate, with that day's
' Reduction Z row in lDsReducaoZ, and writes one text line per mismatch to lArquivoGravacao. Three
' grouped queries run first: all non-cancelled items per date and rate, zero-rate non-embedded
' discounts per date and aliquota code, and zero-rate totals per date and aliquota code. The first
' result drives a loop that filters the Reduction Z view to the same printer and date. Rated rows
' are compared exactly with the matching ICMSnn column, and once per date the zero-rate codes 1, 2
' and 3 are compared with Isentas, Substituicao and NaoIncidencia within a 0.05 tolerance. The
' form fields lSbSQL and lLinha are reused as scratch buffers, and lDsReducaoZ and
' lArquivoGravacao must be loaded and ready before the call.
Imports System.IO
Imports System.Text
Imports BrabeRio

Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

#Region "Métodos Private"

    ''' <summary>
    ''' pNumeroECF is matched against [Codigo da ECF] in the SQL and against [ECF Numero] in the
    ''' Reduction Z filter, so both stores must number the printers the same way.
    ''' </summary>
    Private Sub ComparaTributacao(ByVal pNumeroECF As Int16)

        ' DefaultView is the table's single shared view, so the RowFilter set in the loop replaces
        ' any filter other code put there and is still in place after this method returns.
        Dim lDvReducaoZ As DataView = lDsReducaoZ.Tables(0).DefaultView

        Dim lDsCupomFiscalItem As DataSet
        Dim lDsCupomFiscalItemSemAliquota As DataSet
        Dim lDsCupomFiscalItemAliquotaSemCupom As DataSet
        Dim lDvCupomFiscalItem As DataView
        Dim lDvCupomFiscalItemSemAliquota As DataView
        Dim lDvCupomFiscalItemAliquotaSemCupom As DataView

        ' Holds the item-side amount for the current rate row, and later for the current zero-rate
        ' code; it is overwritten before each comparison.
        Dim lValorCupomFiscal As Decimal = 0
        ' Item-side amount minus the Reduction Z amount, so a positive value means the items
        ' exceed the Reduction Z.
        Dim lValorComplementar As Decimal = 0

        Dim lCount As Int16
        Dim lCount2 As Int16

        Me.lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem por Data e Aliquota > 0..."
        ' Lets the label repaint before the blocking query runs on the UI thread.
        Application.DoEvents()

        ' lSbSQL is shared with the rest of the form and also serves as the RowFilter text below,
        ' so it must be cleared before each new statement.
        lSbSQL.Clear()

        lSbSQL.Append("SELECT Data, [Aliquota ICMS], SUM([Valor Total]) AS Total, SUM([Valor do Desconto]) AS TotalDesconto, SUM([Valor do Acrescimo]) AS TotalAcrescimo")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        lSbSQL.Append("   AND [Codigo da ECF] = " & pNumeroECF.ToString)
        ' Rate 0 is read too, so a day with only zero-rate items is still visited by the loop
        ' below, which compares its zero-rate totals.
        lSbSQL.Append("   AND [Aliquota ICMS] >= 0")
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gFuncoesDiversas.bdEnumAzure))
        ' Cancelled items are left out of all three queries, so they never count against the
        ' Reduction Z.
        lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY Data, [Aliquota ICMS]")
        ' Ordering by Data first keeps all rows of one date adjacent, which the previous-row test
        ' before the zero-rate check depends on.
        lSbSQL.Append(" ORDER BY Data, [Aliquota ICMS]")

        lDsCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        ' With no items in the period there is nothing to compare.
        If lDsCupomFiscalItem.Tables(0).Rows.Count = 0 Then
            ' Leaves without writing any line; the label keeps its last message.
            Exit Sub
        End If

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem (Desconto) por Data e Aliquota = 0..."
        Application.DoEvents()

        lSbSQL.Clear()

        ' This set has no Total column; it supplies only the discount to subtract for each
        ' zero-rate code.
        lSbSQL.Append("SELECT Data, [Codigo da Aliquota], SUM([Valor do Desconto]) AS TotalDesconto, SUM([Valor do Acrescimo]) AS TotalAcrescimo")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        lSbSQL.Append("   AND [Codigo da ECF] = " & pNumeroECF.ToString)
        lSbSQL.Append("   AND [Aliquota ICMS] = 0")
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        ' Only discounts not embedded in the price are summed here, so the zero-rate comparison
        ' subtracts just these, while the rated path subtracts every discount.
        lSbSQL.Append("   AND [Desconto Embutido] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY Data, [Codigo da Aliquota]")
        lSbSQL.Append(" ORDER BY Data, [Codigo da Aliquota]")

        lDsCupomFiscalItemSemAliquota = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        ' Both views start on the discount table. The reassignment after the third query then
        ' points lDvCupomFiscalItemSemAliquota at the totals, so afterwards it reads totals per
        ' code and lDvCupomFiscalItemAliquotaSemCupom reads discounts per code.
        lDvCupomFiscalItemSemAliquota = lDsCupomFiscalItemSemAliquota.Tables(0).DefaultView
        lDvCupomFiscalItemAliquotaSemCupom = lDsCupomFiscalItemSemAliquota.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem por Data e Aliquota = 0..."
        Application.DoEvents()

        lSbSQL.Clear()

        ' These totals cover every non-cancelled zero-rate item, whether or not its discount is
        ' embedded.
        lSbSQL.Append("SELECT Data, [Codigo da Aliquota], SUM([Valor Total]) AS Total, SUM([Valor do Desconto]) AS TotalDesconto, SUM([Valor do Acrescimo]) AS TotalAcrescimo")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        lSbSQL.Append("   AND [Codigo da ECF] = " & pNumeroECF.ToString)
        lSbSQL.Append("   AND [Aliquota ICMS] = 0")
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" GROUP BY Data, [Codigo da Aliquota]")
        lSbSQL.Append(" ORDER BY Data, [Codigo da Aliquota]")

        lDsCupomFiscalItemAliquotaSemCupom = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        lDvCupomFiscalItem = lDsCupomFiscalItem.Tables(0).DefaultView
        lDvCupomFiscalItemSemAliquota = lDsCupomFiscalItemAliquotaSemCupom.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Comparando Tributação de Redução Z x Cupom Fiscal Item..."
        Application.DoEvents()

        ' One pass per (date, rate) row of the first query.
        For lCount = 0 To lDvCupomFiscalItem.Count - 1

            ' Example: Total 200.00, TotalDesconto 10.00 and TotalAcrescimo 2.50 give 192.50.
            lValorCupomFiscal = (lDvCupomFiscalItem.Item(lCount)("Total") - lDvCupomFiscalItem.Item(lCount)("TotalDesconto")) + lDvCupomFiscalItem.Item(lCount)("TotalAcrescimo")

            lSbSQL.Clear()
            lSbSQL.Append("[ECF Numero] = ")
            lSbSQL.Append(pNumeroECF.ToString)
            lSbSQL.Append(" AND Data = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaData(lDvCupomFiscalItem.Item(lCount)("Data"), gFuncoesDiversas.bdEnumAzure))
            ' Only the first matching Reduction Z row, Item(0), is read from here on, for both the
            ' rated and the zero-rate checks.
            lDvReducaoZ.RowFilter = lSbSQL.ToString

            ' A date with no Reduction Z row for this printer is skipped with no message, for both
            ' kinds of check.
            If lDvReducaoZ.Count > 0 Then
                ' Cleared once per row, because each branch below appends at most one message.
                lLinha.Clear()
                ' The rate is compared numerically, and each of the rates 7, 12, 13, 17, 25 and 19
                ' has its own ICMSnn column in the Reduction Z row.
                If lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS") = 7 Then
                    ' The comparison is exact, with no tolerance: 100.00 against 100.01 is
                    ' reported, unlike the 0.05 margin used for zero-rate codes.
                    If lValorCupomFiscal <> lDvReducaoZ.Item(0)("ICMS7") Then
                        lLinha.Append("DIVERGÊNCIA ICMS 7% EM: ")
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                        lLinha.Append(" Reducao Z = ")
                        lLinha.Append(Format(lDvReducaoZ.Item(0)("ICMS7"), "##,###,##0.00"))
                        lLinha.Append(" - Cupom Fiscal = ")
                        lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                    End If
                ElseIf lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS") = 12 Then
                    If lValorCupomFiscal <> lDvReducaoZ.Item(0)("ICMS12") Then
                        lLinha.Append("DIVERGÊNCIA ICMS 12% EM: ")
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                        lLinha.Append(" Reducao Z = ")
                        lLinha.Append(Format(lDvReducaoZ.Item(0)("ICMS12"), "##,###,##0.00"))
                        lLinha.Append(" - Cupom Fiscal = ")
                        lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                    End If
                ElseIf lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS") = 13 Then
                    If lValorCupomFiscal <> lDvReducaoZ.Item(0)("ICMS13") Then
                        lLinha.Append("DIVERGÊNCIA ICMS 13% EM: ")
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                        lLinha.Append(" Reducao Z = ")
                        lLinha.Append(Format(lDvReducaoZ.Item(0)("ICMS13"), "##,###,##0.00"))
                        lLinha.Append(" - Cupom Fiscal = ")
                        lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                    End If
                ElseIf lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS") = 17 Then
                    If lValorCupomFiscal <> lDvReducaoZ.Item(0)("ICMS17") Then
                        lLinha.Append("DIVERGÊNCIA ICMS 17% EM: ")
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                        lLinha.Append(" Reducao Z = ")
                        lLinha.Append(Format(lDvReducaoZ.Item(0)("ICMS17"), "##,###,##0.00"))
                        lLinha.Append(" - Cupom Fiscal = ")
                        lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                    End If
                ElseIf lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS") = 25 Then
                    If lValorCupomFiscal <> lDvReducaoZ.Item(0)("ICMS25") Then
                        lLinha.Append("DIVERGÊNCIA ICMS 25% EM: ")
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                        lLinha.Append(" Reducao Z = ")
                        lLinha.Append(Format(lDvReducaoZ.Item(0)("ICMS25"), "##,###,##0.00"))
                        lLinha.Append(" - Cupom Fiscal = ")
                        lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                    End If
                ElseIf lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS") = 19 Then
                    If lValorCupomFiscal <> lDvReducaoZ.Item(0)("ICMS19") Then
                        lLinha.Append("DIVERGÊNCIA ICMS 19% EM: ")
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                        lLinha.Append(" Reducao Z = ")
                        lLinha.Append(Format(lDvReducaoZ.Item(0)("ICMS19"), "##,###,##0.00"))
                        lLinha.Append(" - Cupom Fiscal = ")
                        lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                    End If
                ElseIf lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS") = 0 Then
                    ' Zero-rate items are compared by aliquota code below.
                Else
                    ' Any rate other than the listed ones and 0 is reported whatever its amount. A
                    ' rate of 18 appears twice: once formatted with two decimals and once as its
                    ' raw text.
                    lLinha.Append("Aliquota inexistente na Reducao Z EM: ")
                    lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                    lLinha.Append(" - ALIQUOTA DE: ")
                    lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS"), "##0.00"))
                    lLinha.Append("%")
                    lLinha.Append(" - Cupom Fiscal = ")
                    lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                    lLinha.Append(" - " & lDvCupomFiscalItem.Item(lCount)("Aliquota ICMS").ToString)
                    lLinha.Append("%")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                End If


                ' Filters by date only, because these data sets were already limited to this ECF.
                ' The zero-rate check sits inside the per-rate loop, so it runs only on the first
                ' rate row of each date.
                lSbSQL.Clear()
                ' After this, lSbSQL holds only the date filter, and every inner iteration below
                ' extends it with the aliquota code.
                lSbSQL.Append("Data = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaData(lDvCupomFiscalItem.Item(lCount)("Data"), gFuncoesDiversas.bdEnumAzure))
                lDvCupomFiscalItemSemAliquota.RowFilter = lSbSQL.ToString
                lDvCupomFiscalItemAliquotaSemCupom.RowFilter = lSbSQL.ToString

                ' The check also needs at least one zero-rate code on that date; otherwise the
                ' inner loop is skipped.
                If lDvCupomFiscalItemSemAliquota.Count > 0 AndAlso (lCount = 0 OrElse lDvCupomFiscalItem.Item(lCount)("Data") <> lDvCupomFiscalItem.Item(lCount - 1)("Data")) Then

                    ' One pass per aliquota code that has zero-rate items on this date.
                    For lCount2 = 0 To lDvCupomFiscalItemSemAliquota.Count - 1

                        ' The discount row is looked up by date and aliquota code; a code with no
                        ' discount row has no discount. As in the rated path, the surcharge is
                        ' added. Example: Total 100.00 minus TotalDesconto 3.00 gives 97.00.
                        lDvCupomFiscalItemAliquotaSemCupom.RowFilter = lSbSQL.ToString & " AND [Codigo da Aliquota] = " & lDvCupomFiscalItemSemAliquota.Item(lCount2)("Codigo da Aliquota").ToString
                        ' This row comes from the totals view, so its Total and TotalAcrescimo
                        ' include all zero-rate items of the code.
                        lValorCupomFiscal = lDvCupomFiscalItemSemAliquota.Item(lCount2)("Total") + lDvCupomFiscalItemSemAliquota.Item(lCount2)("TotalAcrescimo")
                        ' With no non-embedded discount for this code, the amount stays as Total
                        ' plus TotalAcrescimo.
                        If lDvCupomFiscalItemAliquotaSemCupom.Count > 0 Then
                            lValorCupomFiscal = lValorCupomFiscal - lDvCupomFiscalItemAliquotaSemCupom.Item(0)("TotalDesconto")
                        End If

                        ' Code 1 is checked against the Isentas column, code 2 against
                        ' Substituicao and code 3 against NaoIncidencia; any other code is passed
                        ' over silently.
                        If lDvCupomFiscalItemSemAliquota.Item(lCount2)("Codigo da Aliquota") = 1 Then
                            ' Example: an item-side amount of 97.00 against Isentas 96.90 gives
                            ' 0.10.
                            lValorComplementar = lValorCupomFiscal - lDvReducaoZ.Item(0)("Isentas")

                            ' A gap of less than 0.05 either way is accepted: 97.00 against 96.97
                            ' gives 0.03 and writes nothing, while 0.10 is reported.
                            If lValorComplementar >= 0.05 Or lValorComplementar <= -0.05 Then
                                lLinha.Clear()
                                lLinha.Append("DIVERGÊNCIA (ISENTAS) EM: ")
                                lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                                lLinha.Append(" Reducao Z = ")
                                lLinha.Append(Format(lDvReducaoZ.Item(0)("Isentas"), "##,###,##0.00"))
                                lLinha.Append(" - Cupom Fiscal = ")
                                lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                                lLinha.Append(" - Diferença = ")
                                ' The second format section writes a negative difference with a
                                ' trailing minus, so -0.10 prints as 0.10-.
                                lLinha.Append(Format(lValorComplementar, "##,###,##0.00;##,###,##0.00-"))
                                lArquivoGravacao.WriteLine(lLinha.ToString)
                            End If
                        ElseIf lDvCupomFiscalItemSemAliquota.Item(lCount2)("Codigo da Aliquota") = 2 Then
                            ' The same tolerance and layout as code 1, here measured against the
                            ' Substituicao total.
                            lValorComplementar = lValorCupomFiscal - lDvReducaoZ.Item(0)("Substituicao")

                            If lValorComplementar >= 0.05 Or lValorComplementar <= -0.05 Then
                                lLinha.Clear()
                                lLinha.Append("DIVERGÊNCIA (SUBSTITUIÇÃO) EM: ")
                                lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                                lLinha.Append(" Reducao Z = ")
                                lLinha.Append(Format(lDvReducaoZ.Item(0)("Substituicao"), "##,###,##0.00"))
                                lLinha.Append(" - Cupom Fiscal = ")
                                lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                                lLinha.Append(" - Diferença = ")
                                lLinha.Append(Format(lValorComplementar, "##,###,##0.00;##,###,##0.00-"))
                                lArquivoGravacao.WriteLine(lLinha.ToString)
                            End If
                        ElseIf lDvCupomFiscalItemSemAliquota.Item(lCount2)("Codigo da Aliquota") = 3 Then
                            ' The same tolerance and layout again, here measured against the
                            ' NaoIncidencia total.
                            lValorComplementar = lValorCupomFiscal - lDvReducaoZ.Item(0)("NaoIncidencia")

                            If lValorComplementar >= 0.05 Or lValorComplementar <= -0.05 Then
                                lLinha.Clear()
                                lLinha.Append("DIVERGÊNCIA (NÃO INCIDÊNCIA) EM: ")
                                lLinha.Append(Format(lDvCupomFiscalItem.Item(lCount)("Data"), "dd/MM/yyyy"))
                                lLinha.Append(" Reducao Z = ")
                                lLinha.Append(Format(lDvReducaoZ.Item(0)("NaoIncidencia"), "##,###,##0.00"))
                                lLinha.Append(" - Cupom Fiscal = ")
                                lLinha.Append(Format(lValorCupomFiscal, "##,###,##0.00"))
                                lLinha.Append(" - Diferença = ")
                                lLinha.Append(Format(lValorComplementar, "##,###,##0.00;##,###,##0.00-"))
                                ' Each code on a date writes at most one line, so a date can
                                ' produce up to three zero-rate lines.
                                lArquivoGravacao.WriteLine(lLinha.ToString)
                            End If
                        End If

                    Next

                End If

            End If

        Next

    End Sub

#End Region

End Class
