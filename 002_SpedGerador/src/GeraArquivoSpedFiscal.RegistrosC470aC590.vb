' Writes pipe-delimited lines for the C470, C490, C500 and C590 records of a SPED Fiscal file into
' the shared writer lArquivoGravacao, one line per row of a DataView. C470 and C500 filter
' datasets already loaded on the form through their DefaultView RowFilter. C490 either filters a
' loaded summary or, when pMaisUmaReducaoZ is set, queries the database, and C590 always queries
' the database. GeraRegistroC500 calls GeraRegistroC590 inside its loop, so each C500 line is
' followed at once by its C590 lines. All four methods share lSbSQL, lLinha, the block and record
' counters and lErroGerarArquivo, and a failure is logged and flagged without stopping the caller.
Imports mGeradorFuncoesDiversas
Imports mGeradorFuncoesDiversas.gFuncoesDiversas
Imports System.Text
Imports System.IO

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    'Indice no Array que contem o Estado da Filial Local

    Private Sub GeraRegistroC470(ByVal pEcfNumero As Short, ByVal pData As Date, ByVal pNumeroCupom As Integer)


        ' Writes one C470 line for every item of a single receipt, matched by ECF code, date and
        ' receipt number.
        Dim lIndice As Short

        Dim lVlrPIS, lvlrcofins As Decimal

        Dim lDv As DataView

        ' The DefaultView of the loaded item dataset is reused, so the filter set below replaces
        ' any earlier one and stays on the view after the method returns.
        lDv = lDsCupomFiscalItem.Tables(0).DefaultView

        Try

            ' Here lSbSQL holds a RowFilter expression, not a query; the same builder is reused by
            ' the other methods and is the text logged on failure.
            lSbSQL.Clear()
            lSbSQL.Append("[Codigo da ECF] = ")
            lSbSQL.Append(pEcfNumero.ToString)
            lSbSQL.Append(" AND Data = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" AND [Numero do Cupom] = ")
            lSbSQL.Append(pNumeroCupom.ToString)
            lDv.RowFilter = lSbSQL.ToString

            If lDv.Count > 0 Then

                ' lIndice is a Short, so a loop walks at most 32767 rows.
                For lIndice = 0 To lDv.Count - 1


                    lLinha.Clear()
                    lLinha.Append("|C470|")
                    lLinha.Append(lDv.Item(lIndice)("Codigo do Produto"))
                    lLinha.Append("|")
                    ' Quantity keeps three decimals with no thousands separator, e.g. 2.5 becomes
                    ' 2.500 with the current culture's decimal mark.
                    lLinha.Append(Format(lDv.Item(lIndice)("Quantidade"), "#########0.000"))
                    lLinha.Append("|")
                    ' The cancelled-quantity field repeats the whole quantity for a cancelled item
                    ' and is left empty otherwise; the pipe after it is always written so later
                    ' fields keep their positions.
                    If lDv.Item(lIndice)("Item Cancelado") Then
                        lLinha.Append(Format(lDv.Item(lIndice)("Quantidade"), "#########0.000"))
                    End If
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("Unidade de Medida").ToString.Trim)
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("Valor Total"), "#########0.00"))
                    lLinha.Append("|")
                    ' CST is zero-padded to three digits, e.g. 60 becomes 060.
                    lLinha.Append(Format(lDv.Item(lIndice)("CST ICMS"), "000"))
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("CFOP"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("Aliquota ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    ' The item's own PIS and COFINS, worked out as CalculaValorPisCofinsCupomFiscal
                    ' does for each item of the receipt: the Valor column is the base of the rate.
                    lVlrPIS = 0
                    ' Both the base and the rate must be positive or the field stays 0.00; the
                    ' product is rounded to two places through Format and parsed back to Decimal,
                    ' e.g. 100.00 at 1.65 gives 1.65.
                    If lDv.Item(lIndice)("Valor PIS") > 0 And lDv.Item(lIndice)("Aliquota PIS") > 0 Then lVlrPIS = Convert.ToDecimal(Format((lDv.Item(lIndice)("Valor PIS") * lDv.Item(lIndice)("Aliquota PIS")) / 100, "#########0.00"))
                    lLinha.Append(Format(lVlrPIS, "#########0.00"))
                    lLinha.Append("|")
                    lvlrcofins = 0
                    If lDv.Item(lIndice)("Valor COFINS") > 0 And lDv.Item(lIndice)("Aliquota COFINS") > 0 Then lvlrcofins = Convert.ToDecimal(Format((lDv.Item(lIndice)("Valor COFINS") * lDv.Item(lIndice)("Aliquota COFINS")) / 100, "#########0.00"))
                    lLinha.Append(Format(lvlrcofins, "#########0.00"))
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    ' lTotalBlocoC counts every line of block C across all four methods, while
                    ' lTotalC470 counts only this record.
                    lTotalBlocoC += 1
                    lTotalC470 += 1

                Next

            Else

                ' lErroGerarArquivo is not set here, so a receipt with no items is logged but does
                ' not mark the file as failed.
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC470 Nao foi possivel gerar registro C470.", "", "Numero do Cupom=" & pNumeroCupom.ToString)

            End If

        Catch ex As Exception

            ' Any exception ends this receipt's loop, marks the file as failed and logs the filter
            ' text; the caller carries on with its next receipt.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC470 Erro ao gerar registro C470.", Err.Description, "lSbSQL=" & lSbSQL.ToString)

        End Try

    End Sub

    Private Sub GeraRegistroC490(ByVal pEcfNumero As Short, ByVal pData As Date, ByVal pMaisUmaReducaoZ As Boolean, ByVal pContadorOperacaoInicial As Integer, ByVal pContadorOperacaoFinal As Integer)

        ' Writes one C490 line per row, each row being one CST, CFOP and ICMS rate combination for
        ' an ECF on a date. Without pMaisUmaReducaoZ the rows come from the preloaded summary
        ' filtered by ECF and date; with it they are summed from the database over only the
        ' receipt numbers in the given counter range.
        Dim lIndice As Short

        Dim lDv As DataView
        Dim lVlTotDebitos_Item As Decimal


        ' DoEvents lets the form repaint the progress label before the work starts.
        lblMensagem.Text = "Aguarde... Gerando Registro C490 ( ECF:" & pEcfNumero.ToString & " " & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            If Not pMaisUmaReducaoZ Then

                ' The loop reads CST ICMS, CFOP, Aliquota ICMS and VL_OPR by name in both
                ' branches, so this summary must expose the same columns as the query below.
                lDv = lDsCupomFiscalResumoC490.Tables(0).DefaultView

                lSbSQL.Clear()
                lSbSQL.Append("[Codigo da ECF] = ")
                lSbSQL.Append(pEcfNumero.ToString)
                lSbSQL.Append(" AND Data = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
                lDv.RowFilter = lSbSQL.ToString

            Else

                lSbSQL.Clear()
                ' VL_OPR is the item total minus the discount plus the surcharge, counting only
                ' non-cancelled items.
                lSbSQL.Append("SELECT [Codigo da Ecf], Data, [CST ICMS], CFOP, [Aliquota ICMS], SUM([Valor Total] - [Valor do Desconto] + [Valor do Acrescimo]) AS VL_OPR")
                lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("   AND [Codigo da Ecf] = " & pEcfNumero.ToString)
                lSbSQL.Append("   AND Data = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
                ' Both bounds are inclusive, e.g. 120 to 135 takes receipts 120 through 135.
                lSbSQL.Append("   AND [Numero do Cupom] >= " & pContadorOperacaoInicial.ToString)
                lSbSQL.Append("   AND [Numero do Cupom] <= " & pContadorOperacaoFinal.ToString)
                lSbSQL.Append(" GROUP BY [Codigo da Ecf], Data, [CST ICMS], CFOP, [Aliquota ICMS]")
                lSbSQL.Append(" ORDER BY [Codigo da Ecf], Data, [CST ICMS], CFOP, [Aliquota ICMS] ")

                lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView

            End If

            If lDv.Count > 0 Then

                For lIndice = 0 To lDv.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C490|")

                    lLinha.Append(Format(lDv.Item(lIndice)("CST ICMS"), "000"))
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("CFOP"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("Aliquota ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("VL_OPR"), "#########0.00"))
                    lLinha.Append("|")
                    ' The base field equals VL_OPR only when the rate is positive; a zero rate
                    ' writes 0.00 both here and in the tax field.
                    If lDv.Item(lIndice)("Aliquota ICMS") > 0 Then
                        lLinha.Append(Format(lDv.Item(lIndice)("VL_OPR"), "#########0.00"))
                    Else
                        lLinha.Append(Format(0, "#########0.00"))
                    End If
                    lLinha.Append("|")
                    If lDv.Item(lIndice)("Aliquota ICMS") > 0 Then
                        ' Tax is VL_OPR times the rate over 100, rounded to two places, e.g.
                        ' 250.00 at 18 gives 45.00.
                        lVlTotDebitos_Item = CDec(Format(lDv.Item(lIndice)("VL_OPR") * lDv.Item(lIndice)("Aliquota ICMS") / 100, "0000000000.00"))
                        ' Only CFOPs starting with 5 or 6, plus 1605, and never 5605, add the tax
                        ' to lVlTotDebitos, which keeps growing across every call; the line itself
                        ' shows the tax for any positive rate.
                        If Mid(lDv.Item(lIndice)("CFOP"), 1, 1) = "5" Or Mid(lDv.Item(lIndice)("CFOP"), 1, 1) = "6" Or lDv.Item(lIndice)("CFOP") = "1605" Then
                            If lDv.Item(lIndice)("CFOP") <> "5605" Then
                                lVlTotDebitos = lVlTotDebitos + lVlTotDebitos_Item
                            End If
                        End If
                        lLinha.Append(Format(lVlTotDebitos_Item, "#########0.00"))
                    Else
                        lLinha.Append(Format(0, "#########0.00"))
                    End If

                    ' The first pipe closes the tax field and the second closes a last field that
                    ' is always empty.
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoC += 1
                    lTotalC490 += 1

                Next

            End If

        Catch ex As Exception

            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC490 Erro ao gerar registro C490.", Err.Description, "lSbSQL=" & lSbSQL.ToString)

        End Try

    End Sub

    Private Sub GeraRegistroC500(ByVal pData As Date)

        ' Writes a C500 line for each loaded document of model 06, 28 or 29; pData is used only in
        ' the progress label.
        Dim lIndice As Short
        Dim lDv As DataView

        lDv = lDsAguaEnergiaTelefone.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro C500 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("[Codigo do Modelo] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" OR [Codigo do Modelo] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto("28", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" OR [Codigo do Modelo] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure))
            ' The filter has only OR terms on the model code, so it takes every such row of the
            ' loaded dataset whatever its date.
            lDv.RowFilter = lSbSQL.ToString

            If lDv.Count > 0 Then

                For lIndice = 0 To lDv.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C500|")
                    ' These leading fields are constant for every row; only participant, model,
                    ' series, consumption code and number come from the data.
                    lLinha.Append("0")
                    lLinha.Append("|")
                    '1-Saida
                    lLinha.Append("1")
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("Codigo do Participante"))
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("Codigo do Modelo"))
                    lLinha.Append("|")
                    '00-NF REGULAR
                    lLinha.Append("00")
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("Serie"))
                    lLinha.Append("|")
                    'Subserie
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("Codigo de Consumo"))
                    lLinha.Append("|")
                    lLinha.Append(lDv.Item(lIndice)("Numero"))
                    lLinha.Append("|")
                    ' The emission date fills both date fields, formatted as two-digit day,
                    ' two-digit month and four-digit year with no separators.
                    lLinha.Append(Format(lDv.Item(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("Valor Total"), "#########0.00"))
                    lLinha.Append("|")
                    ' Pipes with nothing between them emit empty fields; their count must stay as
                    ' it is so the following values land in the right positions.
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("Valor Produtos"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    ' Only model 06 fills the connection type and the voltage group; other models
                    ' leave both fields empty but keep their pipes.
                    If lDv.Item(lIndice)("Codigo do Modelo") = "06" Then
                        'Tipo de Ligacao
                        lLinha.Append(lDv.Item(lIndice)("Tipo de Ligacao da Energia"))
                    End If
                    lLinha.Append("|")
                    If lDv.Item(lIndice)("Codigo do Modelo") = "06" Then
                        'Codigo de Grupo de Tensao
                        lLinha.Append(lDv.Item(lIndice)("Codigo Grupo Tensao da Energia"))
                    End If
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoC += 1
                    lTotalC500 += 1

                    ' Called after the C500 line is written so its C590 lines follow it in the
                    ' file; the call overwrites lSbSQL, so a later failure in this loop logs the
                    ' C590 query rather than this filter.
                    GeraRegistroC590(lDv.Item(lIndice)("Data da Emissao"), lDv.Item(lIndice)("Codigo do Modelo"), lDv.Item(lIndice)("Serie"), lDv.Item(lIndice)("Numero"), lDv.Item(lIndice)("Codigo do Participante"))

                Next

            End If

            lDv.Dispose()

        Catch ex As Exception

            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC500 Erro ao gerar registro C500.", Err.Description, "lSbSQL=" & lSbSQL.ToString)

        End Try

    End Sub

    Private Sub GeraRegistroC590(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)

        ' Sums one non-cancelled document's values per utility type, matched by emission date,
        ' model, series, number and participant, and writes one C590 line per type. Each row's ST
        ' ICMS is also added to form-wide arrays by CFOP, where index 0 takes codes starting with
        ' 2 or 6 and lIndiceUfLocal takes codes starting with 1 or 5.
        Dim lIndice As Short
        Dim lDv As New DataView
        Dim lCodigoFiscalOperacao As String = ""

        lblMensagem.Text = "Aguarde... Gerando Registro C590 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Agua Energia Gas Telefone], ")
            ' VL_OPR adds the discount back onto the total, and VL_RED_BC is always zero.
            lSbSQL.Append("SUM([Valor Total] + [Valor Desconto]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor BC ICMS ST]) AS VL_BC_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor ICMS ST]) AS VL_ICMS_ST, ")
            lSbSQL.Append("SUM(0) AS VL_RED_BC, ")
            lSbSQL.Append("SUM([Valor IPI]) AS VL_IPI")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' For company 77 the query also matches company 78; every other company matches only
            ' itself.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [Agua Energia Gas Telefone]")
            lSbSQL.Append(" ORDER BY [Agua Energia Gas Telefone]")
            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            If lDv.Count > 0 Then

                For lIndice = 0 To lDv.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C590|")
                    ' The CST is 090 only for company 83 and 000 for all others.
                    If gFuncoesDiversas.gEmpresaAzure = 83 Then
                        lLinha.Append("090")
                        lLinha.Append("|")
                    Else
                        lLinha.Append("000")
                        lLinha.Append("|")
                    End If

                    ' Energy (E) takes 1253; water, gas and telephone take 1949.
                    If lDv.Item(lIndice)("Agua Energia Gas Telefone") = "E" Then
                        lCodigoFiscalOperacao = "1253"
                    End If

                    ' The two tests together set a code for any value of the type column, so no
                    ' code from an earlier row is carried into this one.
                    If lDv.Item(lIndice)("Agua Energia Gas Telefone") <> "E" Then
                        lCodigoFiscalOperacao = "1949"
                    End If

                    lLinha.Append(lCodigoFiscalOperacao)
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("VL_OPR"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("VL_BC_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("VL_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv.Item(lIndice)("VL_RED_BC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|") 'Observacao

                    ' Return-type codes route the ST amount into lVlDevolST and other codes
                    ' starting with 1 or 2 into lVlOutCredST; with 1253 or 1949 set above, the
                    ' amount lands in lVlOutCredST at lIndiceUfLocal.
                    If lCodigoFiscalOperacao = "1410" Or lCodigoFiscalOperacao = "1411" Or lCodigoFiscalOperacao = "1414" Or lCodigoFiscalOperacao = "1415" Or lCodigoFiscalOperacao = "1600" Or lCodigoFiscalOperacao = "1661" Or lCodigoFiscalOperacao = "1662" Then
                        lVlDevolST(lIndiceUfLocal) += lDv.Item(lIndice)("VL_ICMS_ST")
                    End If

                    If lCodigoFiscalOperacao = "2410" Or lCodigoFiscalOperacao = "2411" Or lCodigoFiscalOperacao = "2414" Or lCodigoFiscalOperacao = "2415" Or lCodigoFiscalOperacao = "2660" Or lCodigoFiscalOperacao = "2661" Or lCodigoFiscalOperacao = "2662" Then
                        lVlDevolST(0) += lDv.Item(lIndice)("VL_ICMS_ST")
                    End If

                    If Mid(lCodigoFiscalOperacao, 1, 1) = "1" Then
                        If lCodigoFiscalOperacao <> "1410" And lCodigoFiscalOperacao <> "1411" And lCodigoFiscalOperacao <> "1414" And lCodigoFiscalOperacao <> "1415" And lCodigoFiscalOperacao <> "1600" And lCodigoFiscalOperacao <> "1661" And lCodigoFiscalOperacao <> "1662" Then
                            lVlOutCredST(lIndiceUfLocal) += lDv.Item(lIndice)("VL_ICMS_ST")
                        End If
                    ElseIf Mid(lCodigoFiscalOperacao, 1, 1) = "2" Then
                        If lCodigoFiscalOperacao <> "2410" And lCodigoFiscalOperacao <> "2411" And lCodigoFiscalOperacao <> "2414" And lCodigoFiscalOperacao <> "2415" And lCodigoFiscalOperacao <> "2660" And lCodigoFiscalOperacao <> "2661" And lCodigoFiscalOperacao <> "2662" Then
                            lVlOutCredST(0) += lDv.Item(lIndice)("VL_ICMS_ST")
                        End If
                    End If

                    ' These checks are independent of the ones above, so a single amount can add
                    ' to more than one array, e.g. 1603 adds to both lVlOutCredST and
                    ' lVlRessarcST.
                    If lCodigoFiscalOperacao = "1603" Then
                        lVlRessarcST(lIndiceUfLocal) += lDv.Item(lIndice)("VL_ICMS_ST")
                    ElseIf lCodigoFiscalOperacao = "2603" Then
                        lVlRessarcST(0) += lDv.Item(lIndice)("VL_ICMS_ST")
                    End If

                    If Mid(lCodigoFiscalOperacao, 1, 1) = "5" Then
                        lVlRetencaoST(lIndiceUfLocal) += lDv.Item(lIndice)("VL_ICMS_ST")
                    ElseIf Mid(lCodigoFiscalOperacao, 1, 1) = "6" Then
                        lVlRetencaoST(0) += lDv.Item(lIndice)("VL_ICMS_ST")
                    End If

                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoC += 1
                    lTotalC590 += 1

                Next

            End If

            lDv.Dispose()

        Catch ex As Exception

            ' A failure flags the file and logs this query, then control returns to the loop in
            ' GeraRegistroC500, which goes on to its next document.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC590 Erro ao gerar registro C590.", Err.Description, "lSbSQL=" & lSbSQL.ToString)

        End Try

    End Sub

End Class
