' Builds the SPED Fiscal ECF lines C405 to C460 and writes them one per line through the shared
' writer lArquivoGravacao. GeraRegistroC405 reads each Z reduction of one ECF and day. For each
' one it writes the C405 line, then calls GeraRegistroC410, GeraRegistroC420 once per positive
' totalizer, GeraRegistroC460 (which calls GeraRegistroC470 per coupon) and GeraRegistroC490, so
' child lines always follow their parent. All methods share the form's lLinha and lSbSQL buffers,
' clear them before use, and write their own line before calling a child that reuses them. When a
' day has more than one reduction, the children narrow their data to that reduction's
' coupon-number range; the methods with a Try block turn failures into lErroGerarArquivo = True
' plus a log entry instead of rethrowing.
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient
Imports mGeradorFuncoesDiversas

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

#Region "Registro C405"
    ''' <summary>
    ''' Emits the whole C405 group for one ECF (pNumeroCaixa) and day; if no Z reduction row
    ''' matches, nothing is written.
    ''' </summary>
    Private Sub GeraRegistroC405(ByVal pNumeroCaixa As Int16, ByVal pData As Date)

        Dim i As Int16
        Dim lDvUnicaReducaoZ As New DataView
        Dim lDvUnicaReducaoZC490 As DataView
        ' True when this ECF has two or more Z reductions on the day; the children then filter by
        ' each reduction's coupon-number range instead of taking the whole day.
        Dim lMaisUmaReducaoZ As Boolean

        lDvUnicaReducaoZC490 = lDsCupomFiscalResumoC490.Tables(0).DefaultView
        lMaisUmaReducaoZ = False

        lblMensagem.Text = "Aguarde... Gerando Registro C405 ( ECF:" & pNumeroCaixa.ToString & " " & Format(pData, "dd/MM/yyyy") & ")"
        ' Lets the label repaint while the long generation runs on the UI thread.
        Application.DoEvents()

        Try

            lSbSQL.Clear()

            lSbSQL.Append("SELECT [ECF Numero], [Contagem de Reinicio de Operacao], [Contador de Reducoes Z], Numero, ")
            lSbSQL.Append("[Totalizador Geral Final], [Valor Contabil], ")
            ' VL_BRT adds item cancellations and discounts back onto the accounting value, e.g.
            ' Valor Contabil 1000.00, Cancelamento de Item 20.00 and Desconto 5.00 give 1025.00.
            lSbSQL.Append("([Valor Contabil] + [Cancelamento de Item] + Desconto) AS [VL_BRT], ")
            lSbSQL.Append("([Valor Contabil] + [Cancelamento de Item]) AS [VL_BRT_SEM_DESCONTO], ")

            lSbSQL.Append("[ICMS 3], [ICMS 7], [ICMS 12], [ICMS 13], [ICMS 17], [ICMS 19], [ICMS 25], ")
            lSbSQL.Append("[Substituicao Tributaria], [Isentas], [Nao Incidencia], Desconto, Acrescimo, ")
            lSbSQL.Append("[Cancelamento de Item], [Contagem de Operacao Inicial], [Contagem de Operacao Final] ")
            lSbSQL.Append(" FROM MovimentoReducaoZ")
            ' Company code 77 also reads the rows stored under code 78, so the reductions of both
            ' codes for this ECF and day are merged into one result.
            If (gFuncoesDiversas.gEmpresaAzure = 77) Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            lSbSQL.Append("   AND [ECF Numero] = " & pNumeroCaixa.ToString)
            ' The date literal is formatted by PreparaData for the bdEnumAzure database type and
            ' concatenated into the SQL text.
            lSbSQL.Append("   AND Data = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            ' Ordering by Numero makes the C405 groups appear in reduction order.
            lSbSQL.Append(" ORDER BY Numero")


            lDvUnicaReducaoZ = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoReducaoZ").Tables(0).DefaultView

            If lDvUnicaReducaoZ.Count > 0 Then

                ' The flag is set once before the loop, so every reduction of the day uses the
                ' same filtering mode in its children.
                If lDvUnicaReducaoZ.Count > 1 Then
                    lMaisUmaReducaoZ = True
                End If

                ' The row values are read as Object and compared with numbers below, so VB late
                ' binding converts them; a DBNull in a compared column raises an error that lands
                ' in the Catch.
                For i = 0 To lDvUnicaReducaoZ.Count - 1

                    lLinha.Clear()

                    ' Field order: date as ddMMyyyy, restart counter, Z-reduction counter, final
                    ' operation counter, then grand total and VL_BRT, both with two decimals.
                    lLinha.Append("|C405|")
                    lLinha.Append(Format(pData, "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(lDvUnicaReducaoZ.Item(i).Item("Contagem de Reinicio de Operacao"))
                    lLinha.Append("|")
                    lLinha.Append(lDvUnicaReducaoZ.Item(i).Item("Contador de Reducoes Z"))
                    lLinha.Append("|")
                    lLinha.Append(lDvUnicaReducaoZ.Item(i).Item("Contagem de Operacao Final"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvUnicaReducaoZ.Item(i).Item("Totalizador Geral Final"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvUnicaReducaoZ.Item(i).Item("VL_BRT"), "#########0.00"))
                    lLinha.Append("|")

                    ' The line must be written here, before the children run, because they clear
                    ' and refill the shared lLinha.
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    ' Each written line increments both the block-wide count and this register's
                    ' own count.
                    lTotalBlocoC += 1
                    lTotalC405 += 1

                    ' C410 -> Registro alteraçao PVA 2.0.10
                    GeraRegistroC410(lDvUnicaReducaoZ.Item(i).Item("ECF Numero"), pData, lMaisUmaReducaoZ, _
                                     lDvUnicaReducaoZ.Item(i).Item("Contagem de Operacao Inicial"), _
                                     lDvUnicaReducaoZ.Item(i).Item("Contagem de Operacao Final"))

                    lblMensagem.Text = "Aguarde... Gerando Registro C420 (" & Format(pData, "dd/MM/yyyy") & ")"
                    Application.DoEvents()

                    ' Each positive tax totalizer becomes one C420 line; GeraRegistroC420 writes
                    ' the code's first two characters as the type field when the third is 'T',
                    ' e.g. '01T1200' gives '01'.
                    If lDvUnicaReducaoZ.Item(i).Item("ICMS 12") > 0 Then
                        ' For company code 52 on two fixed dates, the ICMS 12 amount is reported
                        ' under code 01T0700 instead of 01T1200; the literal dates are parsed with
                        ' the current culture.
                        If (gFuncoesDiversas.gEmpresaAzure = 52 And (pData = CType("11/08/2011", Date) Or pData = CType("24/08/2011", Date))) Then
                            GeraRegistroC420("01T0700", lDvUnicaReducaoZ.Item(i).Item("ICMS 12"))
                        Else
                            GeraRegistroC420("01T1200", lDvUnicaReducaoZ.Item(i).Item("ICMS 12"))
                        End If
                    End If
                    ' The other rates use the 02 prefix followed by the rate, e.g. ICMS 17 becomes
                    ' 02T1700.
                    If lDvUnicaReducaoZ.Item(i).Item("ICMS 3") > 0 Then
                        GeraRegistroC420("02T0300", lDvUnicaReducaoZ.Item(i).Item("ICMS 3"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("ICMS 7") > 0 Then
                        GeraRegistroC420("02T0700", lDvUnicaReducaoZ.Item(i).Item("ICMS 7"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("ICMS 13") > 0 Then
                        GeraRegistroC420("02T1300", lDvUnicaReducaoZ.Item(i).Item("ICMS 13"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("ICMS 17") > 0 Then
                        GeraRegistroC420("02T1700", lDvUnicaReducaoZ.Item(i).Item("ICMS 17"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("ICMS 19") > 0 Then
                        GeraRegistroC420("02T1900", lDvUnicaReducaoZ.Item(i).Item("ICMS 19"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("ICMS 25") > 0 Then
                        GeraRegistroC420("02T2500", lDvUnicaReducaoZ.Item(i).Item("ICMS 25"))
                    End If
                    ' The codes for substitution, exempt and non-incidence totals have no 'T' in
                    ' position 3, so their C420 lines leave the type field empty.
                    If lDvUnicaReducaoZ.Item(i).Item("Substituicao Tributaria") > 0 Then
                        GeraRegistroC420("F1", lDvUnicaReducaoZ.Item(i).Item("Substituicao Tributaria"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("Isentas") > 0 Then
                        GeraRegistroC420("I1", lDvUnicaReducaoZ.Item(i).Item("Isentas"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("Nao Incidencia") > 0 Then
                        GeraRegistroC420("N1", lDvUnicaReducaoZ.Item(i).Item("Nao Incidencia"))
                    End If
                    If lDvUnicaReducaoZ.Item(i).Item("Desconto") > 0 Then
                        GeraRegistroC420("DT", lDvUnicaReducaoZ.Item(i).Item("Desconto"))
                    End If
                    ' Surcharges are never reported for company codes 69 and 83. For the others an
                    ' AT line is written only when the surcharge is above zero and at most 0.5, so
                    ' 0.30 produces a line and 0.80 produces none.
                    If (gFuncoesDiversas.gEmpresaAzure <> 69) And (gFuncoesDiversas.gEmpresaAzure <> 83) Then
                        If lDvUnicaReducaoZ.Item(i).Item("Acrescimo") > 0 And lDvUnicaReducaoZ.Item(i).Item("Acrescimo") <= 0.5 Then
                            GeraRegistroC420("AT", lDvUnicaReducaoZ.Item(i).Item("Acrescimo"))
                        End If
                    End If
                    ' 'Can-T' has 'n' as its third character, so its C420 line carries no type.
                    If lDvUnicaReducaoZ.Item(i).Item("Cancelamento de Item") > 0 Then
                        GeraRegistroC420("Can-T", lDvUnicaReducaoZ.Item(i).Item("Cancelamento de Item"))
                    End If

                    ' C460 -> Registro alteraçao PVA 2.0.10
                    GeraRegistroC460(lDvUnicaReducaoZ.Item(i).Item("ECF Numero"), pData, lMaisUmaReducaoZ, _
                                     lDvUnicaReducaoZ.Item(i).Item("Contagem de Operacao Inicial"), _
                                     lDvUnicaReducaoZ.Item(i).Item("Contagem de Operacao Final"))

                    ' C490 runs after C460 and its C470 items, so the reduction's C490 lines come
                    ' last in its group.
                    GeraRegistroC490(lDvUnicaReducaoZ.Item(i).Item("ECF Numero"), pData, lMaisUmaReducaoZ, _
                                     lDvUnicaReducaoZ.Item(i).Item("Contagem de Operacao Inicial"), _
                                     lDvUnicaReducaoZ.Item(i).Item("Contagem de Operacao Final"))

                    ' Puts the C405 progress text back after the children overwrote the label.
                    lblMensagem.Text = "Aguarde... Gerando Registro C405 ( ECF:" & pNumeroCaixa.ToString & " " & Format(pData, "dd/MM/yyyy") & ")"

                Next

            End If

            lDvUnicaReducaoZ.Dispose()

        Catch ex As Exception
            ' A failure stops the remaining reductions for this ECF and day, but lines already
            ' written stay in the file. Errors from GeraRegistroC420, which has no Try, also land
            ' here. Because the children reuse lSbSQL, the logged text is whatever statement or
            ' filter was built last.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC405 Erro ao gerar registro C405.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
        End Try

    End Sub
#End Region

#Region "Registro C410 - Resumo - (PIS/COFINS)"
    ''' <summary>
    ''' Writes at most one C410 line per reduction, holding PIS and COFINS totals summed over the
    ''' rows that have a positive PIS or COFINS rate.
    ''' </summary>
    Private Sub GeraRegistroC410(ByVal pEcfNumero As Int16, ByVal pData As Date, ByVal pMaisUmaReducaoZ As Boolean, _
                                 ByVal pContadorOperacaoInicial As Integer, ByVal pContadorOperacaoFinal As Integer)

        Dim i As Int16
        Dim lDvPisCofins As DataView
        Dim lVlrTotalPis As Decimal = 0
        Dim lVlrTotalCOFINS As Decimal = 0

        lblMensagem.Text = "Aguarde... Gerando Registro C410 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        ' lLinha is cleared up front; the C410 line is built only after the loop has finished
        ' accumulating.
        lLinha.Clear()

        Try

            ' With a single reduction, the rows come from the preloaded lDsCupomFiscalResumoC410
            ' and are filtered in memory by ECF and date; the filter stays set on that table's
            ' DefaultView after this call.
            If pMaisUmaReducaoZ = False Then
                lDvPisCofins = lDsCupomFiscalResumoC410.Tables(0).DefaultView
                lSbSQL.Clear()
                lSbSQL.Append("[Codigo da ECF] = ")
                lSbSQL.Append(pEcfNumero.ToString)
                lSbSQL.Append(" AND Data = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
                lDvPisCofins.RowFilter = lSbSQL.ToString
            Else
                '  <Quantidade Variavel="1"  Nome="Qtd">Valor de quantidades vendidas do produto. Não é utilizado na implantação.</Quantidade>
                '  <TotalPISCofins    Variavel="1"  Nome="Valor Total">Este está sempre zerado. </TotalPISCofins>
                '  <BaseCalculo       Variavel="1"  Nome="Base de Calculo  (1) "> Está fazendo a conta Valor Total x Aliquota/100.</BaseCalculo>
                lSbSQL.Clear()
                ' With several reductions, the rows are summed from the items table for each
                ' PIS/COFINS rate pair. Only non-cancelled items are counted, they are filtered on
                ' the fuel-type column, and they must fall within this reduction's coupon-number
                ' range.
                lSbSQL.Append("SELECT [Codigo da Ecf], Data, [Aliquota PIS], [Aliquota COFINS], SUM([Valor Total]) AS [Total Venda], SUM([Valor PIS]) AS [Total PIS], SUM([Valor COFINS]) AS [Total COFINS]")
                lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("   AND [Codigo da Ecf] = " & pEcfNumero.ToString)
                lSbSQL.Append("   AND Data = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto("", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Numero do Cupom] >= " & pContadorOperacaoInicial.ToString)
                lSbSQL.Append("   AND [Numero do Cupom] <= " & pContadorOperacaoFinal.ToString)
                lSbSQL.Append(" GROUP BY [Codigo da Ecf], Data, [Aliquota PIS], [Aliquota COFINS]")
                lSbSQL.Append(" ORDER BY [Codigo da Ecf], Data, [Aliquota PIS], [Aliquota COFINS]")
                lDvPisCofins = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView
            End If

            ' An empty view writes no C410 line.
            If lDvPisCofins.Count > 0 Then

                For i = 0 To lDvPisCofins.Count - 1

                    'C410 – REGISTROS DE INTERVALO DE EMISSÃO DE DOCUMENTOS – RESUMO (PIS/COFINS) 
                    '================================================================================================
                    If Not IsDBNull(lDvPisCofins.Item(i).Item("Total Venda")) Then

                        ' GERAR SOMENTE SUPERMERCADOS
                        If (lDvPisCofins.Item(i).Item("Aliquota PIS") > 0 Or lDvPisCofins.Item(i).Item("Aliquota COFINS") > 0) Then

                            'Criado trunca para a rotina gerar o arquivo texto do SPED com 2 casas decimais.
                            lVlrTotalPis = lVlrTotalPis + Format(((lDvPisCofins.Item(i).Item("Total PIS") * lDvPisCofins.Item(i).Item("Aliquota PIS")) / 100), "#########0.00")
                            ' Each rate row adds (Total × rate / 100), rounded to two decimals
                            ' through Format and converted back to Decimal; e.g. 10.00 × 1.65 /
                            ' 100 = 0.165 is added as 0.17. The PIS line above works the same way.
                            lVlrTotalCOFINS = lVlrTotalCOFINS + Format(((lDvPisCofins.Item(i).Item("Total COFINS") * lDvPisCofins.Item(i).Item("Aliquota COFINS")) / 100), "#########0.00")

                        End If

                    Else
                        ' A null sales total shows a blocking message box with the date, and that
                        ' row adds nothing; the loop then continues.
                        MessageBox.Show("Data=" & CType(pData, String), "Erro! Total Venda Zerado.", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                Next

                ' The line is written only when either total is positive, so a day whose rows all
                ' have zero rates produces no C410.
                If lVlrTotalPis > 0 Or lVlrTotalCOFINS > 0 Then

                    lLinha.Append("|C410|")
                    ' The totals are appended with Decimal's default string form rather than the
                    ' #########0.00 pattern used elsewhere.
                    lLinha.Append(lVlrTotalPis)
                    lLinha.Append("|")
                    lLinha.Append(lVlrTotalCOFINS)
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC410 += 1

                End If

            End If

        Catch ex As Exception
            ' Sets the file-wide error flag and logs the last SQL or filter text, then returns to
            ' GeraRegistroC405, which continues with C420.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC410 Erro ao gerar registro C410.", Err.Description, "lSbSQL= " & lSbSQL.ToString)
        End Try

    End Sub
#End Region

#Region "Registro C420 - Resumo - Totalizador Parcial"
    ''' <summary>
    ''' Writes one C420 line: the code, the value with two decimals, the type field, then two empty
    ''' fields. For example ('02T1700', 55.5) gives |C420|02T1700|55.50|02||, with the current
    ''' culture's decimal separator.
    ''' </summary>
    Private Sub GeraRegistroC420(pCodigoTotalizador As String, ByVal pValor As Decimal)

        lLinha.Clear()

        lLinha.Append("|C420|")
        lLinha.Append(pCodigoTotalizador)
        lLinha.Append("|")
        lLinha.Append(Format(pValor, "#########0.00"))
        lLinha.Append("|")

        ' Mid is 1-based, so position 3 is the character right after the two-character prefix.
        If Mid(pCodigoTotalizador, 3, 1) = "T" Then
            lLinha.Append(Mid(pCodigoTotalizador, 1, 2))
        End If

        lLinha.Append("|")
        lLinha.Append("|")

        lArquivoGravacao.WriteLine(lLinha.ToString)

        lTotalBlocoC += 1
        lTotalC420 += 1

    End Sub
#End Region

#Region "Registro C425 - Itens do Resumo"
    ''' <summary>
    ''' Writes one C425 line for each combination of product, unit and fuel type sold on the ECF and
    ''' day, using the whole day's non-cancelled items with no coupon-number range.
    ''' </summary>
    Private Sub GeraRegistroC425(ByVal pEcfNumero As Int16, ByVal pData As Date)

        Dim i As Int16
        Dim lDvCupomFiscalItem As DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C425 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            lSbSQL.Clear()

            ' Fuel type is part of the grouping, so a product whose items carry different fuel
            ' types yields more than one line.
            lSbSQL.Append("Select [Codigo Do Produto], [Unidade de Medida], [Tipo de Combustivel], SUM(Quantidade) As QuantidadeTotal, ")
            lSbSQL.Append("SUM([Valor Total]) As ValorTotal, SUM([Valor PIS]) As [Total PIS], SUM([Valor COFINS]) As [Total COFINS]")
            lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   And [Codigo da Ecf] = " & pEcfNumero.ToString)
            lSbSQL.Append("   And Data = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   And [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [Codigo Do Produto], [Unidade de Medida], [Tipo de Combustivel]")
            lSbSQL.Append(" ORDER BY [Codigo Do Produto]")

            lDvCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView


            If lDvCupomFiscalItem.Count > 0 Then
                '  <Quantidade Variavel="1"  Nome="Qtd">Valor de quantidades vendidas do produto. Não é utilizado na implantação.</Quantidade>
                '  <TotalPISCofins    Variavel="1"  Nome="Valor Total">Este está sempre zerado. </TotalPISCofins>
                '  <BaseCalculo       Variavel="1"  Nome="Base de Calculo  (1) "> Está fazendo a conta Valor Total x Aliquota/100.</BaseCalculo>

                For i = 0 To lDvCupomFiscalItem.Count - 1

                    lLinha.Clear()

                    lLinha.Append("|C425|")
                    lLinha.Append(lDvCupomFiscalItem.Item(i).Item("Codigo Do Produto"))
                    lLinha.Append("|")
                    ' The quantity is written with three decimals; the monetary values use two.
                    lLinha.Append(Format(lDvCupomFiscalItem.Item(i).Item("QuantidadeTotal"), "#########0.000"))
                    lLinha.Append("|")
                    lLinha.Append(lDvCupomFiscalItem.Item(i).Item("Unidade de Medida"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvCupomFiscalItem.Item(i).Item("ValorTotal"), "#########0.00"))
                    lLinha.Append("|")

                    ' Items with a non-blank fuel type get 0.00 for both PIS and COFINS; the
                    ' others get their summed PIS and COFINS.
                    If lDvCupomFiscalItem.Item(i).Item("Tipo de Combustivel").ToString.Trim <> "" Then
                        lLinha.Append(Format(0, "#########0.00"))
                    Else
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(i).Item("Total PIS"), "#########0.00"))
                    End If

                    lLinha.Append("|")

                    If lDvCupomFiscalItem.Item(i).Item("Tipo de Combustivel").ToString.Trim <> "" Then
                        lLinha.Append(Format(0, "#########0.00"))
                    Else
                        lLinha.Append(Format(lDvCupomFiscalItem.Item(i).Item("Total COFINS"), "#########0.00"))
                    End If

                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC425 += 1

                Next

            End If

            lDvCupomFiscalItem.Dispose()

        Catch ex As Exception
            ' Sets the error flag and logs the statement; any lines already written for earlier
            ' products stay in the file.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC425 Erro ao gerar registro C425.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub
#End Region

#Region "Registro C460 - Documentos Fiscais - ECF (Código 02 e 2D)"
    ''' <summary>
    ''' Writes one C460 line per coupon header of the ECF and day, limited to the reduction's coupon
    ''' range when the day has several reductions. Each non-cancelled coupon is followed by its C470
    ''' item lines.
    ''' </summary>
    Private Sub GeraRegistroC460(ByVal pEcfNumero As Int16, ByVal pData As Date, ByVal pMaisUmaReducaoZ As Boolean, _
                                 ByVal pContadorOperacaoInicial As Integer, ByVal pContadorOperacaoFinal As Integer)

        Dim i As Int16
        Dim lDvCupomFiscalCabecalho As DataView
        Dim lDvCupomFiscalResumoC410 As DataView
        Dim lVlrTotalPis As Decimal
        Dim lVlrTotalCOFINS As Decimal
        Dim lNumeroDocumento As String

        ' Both views are the DefaultViews of preloaded shared datasets, so the RowFilter set here
        ' stays on those tables after the call.
        lDvCupomFiscalCabecalho = lDsCupomFiscalCabecalho.Tables(0).DefaultView
        lDvCupomFiscalResumoC410 = lDsCupomFiscalResumoC460.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro C460 ( ECF:" & pEcfNumero.ToString & " " & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("[Codigo da ECF] = ")
            lSbSQL.Append(pEcfNumero.ToString)
            lSbSQL.Append(" AND Data = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))

            ' The coupon range is applied only when there are several reductions; with one, every
            ' header of the day belongs to it.
            If pMaisUmaReducaoZ = True Then
                lSbSQL.Append(" AND [Numero do Cupom] >= ")
                lSbSQL.Append(pContadorOperacaoInicial.ToString)
                lSbSQL.Append(" AND [Numero do Cupom] <= ")
                lSbSQL.Append(pContadorOperacaoFinal.ToString)
            End If

            ' The filter text is copied into RowFilter here, so lSbSQL can be cleared and reused
            ' for the per-coupon lookups inside the loop.
            lDvCupomFiscalCabecalho.RowFilter = lSbSQL.ToString

            If lDvCupomFiscalCabecalho.Count > 0 Then

                ' i is Int16, so a view with more than 32,767 rows overflows the loop counter; the
                ' Catch turns that overflow into lErroGerarArquivo.
                For i = 0 To lDvCupomFiscalCabecalho.Count - 1
                    lLinha.Clear()

                    lLinha.Append("|C460|")
                    ' The document model is always 2D; the situation is 02 for a cancelled coupon
                    ' and 00 otherwise.
                    lLinha.Append("2D|")

                    If lDvCupomFiscalCabecalho.Item(i).Item("Cupom Cancelado") Then
                        lLinha.Append("02")
                    Else
                        lLinha.Append("00")
                    End If

                    lLinha.Append("|")
                    lLinha.Append(lDvCupomFiscalCabecalho.Item(i).Item("Numero do Cupom"))
                    lLinha.Append("|")

                    ' A cancelled coupon gets six empty fields, matching the six fields (date,
                    ' amount, PIS, COFINS, document, name) written for a normal coupon, so both
                    ' kinds of line have the same field count.
                    If lDvCupomFiscalCabecalho.Item(i).Item("Cupom Cancelado") Then
                        lLinha.Append("|")
                        lLinha.Append("|")
                        lLinha.Append("|")
                        lLinha.Append("|")
                        lLinha.Append("|")
                        lLinha.Append("|")
                    Else

                        lLinha.Append(Format(pData, "ddMMyyyy"))
                        lLinha.Append("|")
                        ' The amount received is written with two decimals.
                        lLinha.Append(Format(lDvCupomFiscalCabecalho.Item(i).Item("Valor Recebido"), "#########0.00"))
                        lLinha.Append("|")

                        lSbSQL.Clear()
                        lSbSQL.Append("[Codigo da ECF] = ")
                        lSbSQL.Append(pEcfNumero.ToString)
                        lSbSQL.Append(" AND Data = ")
                        lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
                        lSbSQL.Append(" AND [Numero do Cupom] = ")
                        lSbSQL.Append(lDvCupomFiscalCabecalho.Item(i).Item("Numero do Cupom"))

                        lDvCupomFiscalResumoC410.RowFilter = lSbSQL.ToString

                        lVlrTotalPis = 0
                        If lDvCupomFiscalResumoC410.Count > 0 Then
                            If Not IsDBNull(lDvCupomFiscalResumoC410.Item(0).Item("Total")) Then
                                lVlrTotalPis = lDvCupomFiscalResumoC410.Item(0).Item("Total")
                            End If
                        End If

                        If (lEmpresa.TipoEmpresaConveniencia = True) Then
                            lVlrTotalPis = 0
                            lVlrTotalCOFINS = 0
                        End If

                        ' CalculaValorPisCofinsCupomFiscal leaves its results in the form fields
                        ' lVlrPisCupomFiscal and lVlrCofinsCupomFiscal; those fields are read
                        ' right after the call and are the values written to the line.
                        CalculaValorPisCofinsCupomFiscal(pEcfNumero, pData, lDvCupomFiscalCabecalho.Item(i).Item("Numero do Cupom"), "TUDO")
                        lVlrTotalPis = lVlrPisCupomFiscal
                        lLinha.Append(Format(lVlrTotalPis, "#########0.00"))
                        lLinha.Append("|")

                        lVlrTotalCOFINS = lVlrCofinsCupomFiscal
                        lLinha.Append(Format(lVlrTotalCOFINS, "#########0.00"))
                        lLinha.Append("|")

                        'Só imprimir quando houver CPF ou CNPJ válido
                        lNumeroDocumento = ""
                        ' The document is kept only if, after RetiraCacacter, it has exactly 11 or
                        ' 14 characters; any other length, such as 10, leaves the field empty.
                        If lDvCupomFiscalCabecalho.Item(i).Item("CPF CNPJ").ToString.Trim.Length > 0 Then
                            lNumeroDocumento = gFuncoesDiversas.RetiraCacacter(lDvCupomFiscalCabecalho.Item(i).Item("CPF CNPJ"))
                            If lNumeroDocumento.Length <> 11 And lNumeroDocumento.Length <> 14 Then
                                lNumeroDocumento = ""
                            End If
                        End If
                        lLinha.Append(lNumeroDocumento)
                        lLinha.Append("|")
                        If lDvCupomFiscalCabecalho.Item(i).Item("NOME").ToString.Length > 0 Then
                            ' The name is written trimmed unless its first ten characters parse as
                            ' a date, in which case the field stays empty.
                            If Not IsDate(Mid(lDvCupomFiscalCabecalho.Item(i).Item("NOME").ToString, 1, 10)) Then
                                'Nome do Emitente ou Destinatário ou Adquirente.
                                lLinha.Append(lDvCupomFiscalCabecalho.Item(i).Item("NOME").ToString.Trim)
                            End If
                        End If
                        lLinha.Append("|")

                    End If

                    ' The line is written before GeraRegistroC470 runs, because that call can
                    ' reuse the shared lLinha.
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC460 += 1

                    ' Cancelled coupons get no C470 lines and no progress update.
                    If Not lDvCupomFiscalCabecalho.Item(i).Item("Cupom Cancelado") Then
                        'C470 – REGISTROS DE ITENS DE DOCUMENTOS ECF (COD 02 e 2D)
                        GeraRegistroC470(pEcfNumero, pData, lDvCupomFiscalCabecalho.Item(i).Item("Numero do Cupom"))

                        ' Shows progress as the 1-based position of the coupon out of the filtered
                        ' header count.
                        lblMensagem.Text = "Aguarde... Gerando Registro C460 ( ECF:" & pEcfNumero.ToString & " " & Format(pData, "dd/MM/yyyy") & ") " & (i + 1).ToString & " de " & lDvCupomFiscalCabecalho.Count.ToString
                        Application.DoEvents()

                    End If

                Next

            End If

        Catch ex As Exception
            ' A failure stops the remaining coupons of this reduction; GeraRegistroC405 then
            ' continues with C490.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC460 Erro ao gerar registro C460.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub
#End Region

End Class
