' Writes the COFINS lines of block M (M500, M505, M600, M605, M610, M800) to the output file
' shared by the form, choosing values and codes from the company's tax regime letter and from
' credit, debit and base totals held in class fields. Each method clears the shared StringBuilder
' lLinha, appends pipe-delimited fields, writes one line with lArquivoGravacao, then increments
' lTotalBlocoM and its own per-record counter. Child records are written by calls made after the
' parent line is written (M500 to M505, M600 to M605, M800 to M810), because the child clears and
' reuses the same buffer. Each method catches its own errors, sets lErroGerarArquivo and logs
' Err.Description, so generation goes on.
Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    Private Sub GeraRegistroM500()

        ' Método que grava o registro M500 do arquivo.

        Dim lVlTotCreditoCofinsNaoNumerado As Decimal = 0

        ' With a zero or negative credit base, the method returns before the Try, so no M500 or
        ' M505 line is written and no counter changes.
        If lBcCreditoCofins <= 0 Then
            Exit Sub
        End If

        Try

            ' DoEvents lets the form repaint the progress label while the file is being generated
            ' on the UI thread.
            lblMensagem.Text = "Aguarde... Gerando Registro M500"
            Application.DoEvents()

            ' lLinha is shared by every record method, so it must be emptied before each new line
            ' is built.
            lLinha.Clear()

            ' Any regime other than "P" gets an M500 line; for "P" nothing is written and M505 is
            ' never reached.
            If lEmpresa.TipoRegimeTributario.Trim <> "P" Then

                lLinha.Append("|M500|")
                lLinha.Append("101")
                lLinha.Append("|")
                lLinha.Append("0")
                lLinha.Append("|")
                ' The pattern "#########0.00" always gives at least one integer digit and exactly
                ' two decimals, so 1234.5 becomes 1234.50 and 0 becomes 0.00; the decimal
                ' separator follows the current culture.
                lLinha.Append(Format(lBcCreditoCofins, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(7.6, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append("|")
                lLinha.Append(Format(lVlTotCreditoCofins, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(lVlTotCreditoCofins, "#########0.00"))
                lLinha.Append("|")

                ' When credit exceeds debit, indicator 1 is written, the debit is reported as the
                ' amount used, and the rest is carried to M505; for example credit 100.00 and
                ' debit 60.00 give 1, 60.00 and a remainder of 40.00.
                If lVlTotCreditoCofins > lVlTotDebitoCofins Then
                    lLinha.Append("1")
                    lLinha.Append("|")
                    lLinha.Append(Format(lVlTotDebitoCofins, "#########0.00"))
                    lLinha.Append("|")
                    lVlTotCreditoCofinsNaoNumerado = lVlTotCreditoCofins - lVlTotDebitoCofins
                    If lVlTotCreditoCofinsNaoNumerado < 0 Then
                        lVlTotCreditoCofinsNaoNumerado = 0
                    End If
                Else
                    ' When credit does not exceed debit, the whole credit is used and nothing is
                    ' left over; credit 50.00 and debit 80.00 give 0, 50.00 and a remainder of
                    ' 0.00.
                    lLinha.Append("0")
                    lLinha.Append("|")
                    lLinha.Append(Format(lVlTotCreditoCofins, "#########0.00"))
                    lLinha.Append("|")
                    lVlTotCreditoCofinsNaoNumerado = 0
                End If

                lLinha.Append(Format(lVlTotCreditoCofinsNaoNumerado, "#########0.00"))
                lLinha.Append("|")

                ' The line must be written before M505 is called, because M505 clears lLinha.
                lArquivoGravacao.WriteLine(lLinha.ToString)

                lTotalBlocoM += 1
                lTotalM500 += 1

                ' The remainder is passed as pValorCofinsRecolher; exceptions raised inside M505,
                ' including those outside its own Try, reach the Catch below.
                GeraRegistroM505(lVlTotCreditoCofinsNaoNumerado)

            End If

        Catch lException As Exception

            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM500 Erro ao gerar registro M500.", Err.Description, "")

        End Try

    End Sub

    ''' <summary>
    ''' Writes one M505 line after its M500 parent, filling three fields with the COFINS credit base
    ''' lBcCreditoCofins.
    ''' </summary>
    Private Sub GeraRegistroM505(pValorCofinsRecolher As Decimal)

        Dim lDataVencimento As Date

        ' This date conversion sits outside the Try, so an unreadable final date in txtDataFinal
        ' throws to the caller, and GeraRegistroM500 logs it as an M500 error.
        lDataVencimento = CDate(txtDataFinal.Text).AddDays(10)

        Try

            lblMensagem.Text = "Aguarde... Gerando Registro M505"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|M505|")
            lLinha.Append("01|")
            lLinha.Append("50|")
            lLinha.Append(Format(lBcCreditoCofins, "#########0.00"))
            lLinha.Append("|")
            lLinha.Append("|")
            lLinha.Append(Format(lBcCreditoCofins, "#########0.00"))
            lLinha.Append("|")
            lLinha.Append(Format(lBcCreditoCofins, "#########0.00"))
            lLinha.Append("|")
            lLinha.Append("|")
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            lLinha.Append("|")

            ' Counters change only after a successful write, so a failure while building the line
            ' leaves the totals untouched.
            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBlocoM += 1
            lTotalM505 += 1

        Catch lException As Exception

            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM505 Erro ao gerar registro M505.", Err.Description, "")

        End Try


    End Sub

    ''' <summary>
    ''' Writes the M600 COFINS summary line from the debit and credit totals and, when it yields a
    ''' positive adjustment, follows it with an M605 line.
    ''' </summary>
    Private Sub GeraRegistroM600()

        ' Método que grava o registro M600 do arquivo.

        Dim lVlCofinsRecolherArrecadar As Decimal = 0
        Dim lVlCofinsRecolher As Decimal = 0
        Dim lVlTotalAjusteAcrescimo As Decimal = 0

        Try

            lblMensagem.Text = "Aguarde... Gerando Registro M600"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|M600|")

            ' Regime "R" offsets debit with credit: the amount used is the smaller of the two, and
            ' the rest of the debit is what remains to pay.
            If lEmpresa.TipoRegimeTributario.Trim = "R" Then
                lLinha.Append(Format(lVlTotDebitoCofins, "#########0.00"))
                lLinha.Append("|")
                ' For example debit 80.00 and credit 50.00 give 50.00 used and 30.00 remaining;
                ' debit 40.00 and credit 70.00 give 40.00 used and 0.00 remaining.
                If lVlTotCreditoCofins < lVlTotDebitoCofins Then
                    lVlCofinsRecolherArrecadar = lVlTotCreditoCofins
                Else
                    lVlCofinsRecolherArrecadar = lVlTotDebitoCofins
                End If
                lLinha.Append(Format(lVlCofinsRecolherArrecadar, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lVlCofinsRecolher = lVlTotDebitoCofins - lVlCofinsRecolherArrecadar
                lLinha.Append(Format(lVlCofinsRecolher, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                ' The remaining amount is written again in two later fields and decides whether
                ' M605 follows.
                lVlTotalAjusteAcrescimo = lVlCofinsRecolher
                lLinha.Append(Format(lVlTotalAjusteAcrescimo, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(lVlTotalAjusteAcrescimo, "#########0.00"))
                lLinha.Append("|")
            ElseIf lEmpresa.TipoRegimeTributario.Trim = "P" Then
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(lVlTotDebitoCofins, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(lVlTotDebitoCofins, "#########0.00"))
                lLinha.Append("|")
                lVlTotalAjusteAcrescimo = lVlTotDebitoCofins
                lLinha.Append(Format(lVlTotalAjusteAcrescimo, "#########0.00"))
                lLinha.Append("|")
            End If

            ' Any regime other than "R" or "P" writes just "|M600|" with no fields, and the
            ' adjustment stays 0, so no M605 is written.
            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBlocoM += 1
            lTotalM600 += 1

            ' M605 is written only for a positive result, for example 30.00 in the "R" case above,
            ' but not when credit covers the whole debit.
            If lVlTotalAjusteAcrescimo > 0 Then
                GeraRegistroM605()
            End If

        Catch lException As Exception

            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM600 Erro ao gerar registro M600.", Err.Description, "")

        End Try

    End Sub

    ''' <summary>
    ''' Writes one M605 line, right after M600, with two fixed literal codes followed by one amount
    ''' that depends on the regime.
    ''' </summary>
    Private Sub GeraRegistroM605()

        ' Método que grava o registro M605 do arquivo.

        Dim lVlContribuicaoRecolher As Decimal = 0
        Dim lVlTotalAjusteAcrescimo As Decimal = 0

        Try

            lblMensagem.Text = "Aguarde... Gerando Registro M605"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|M605|")
            lLinha.Append("08")
            lLinha.Append("|")
            lLinha.Append("585601")
            lLinha.Append("|")
            ' For regime "P" the amount is the full COFINS debit, the same value M600 used for its
            ' adjustment in that case.
            If lEmpresa.TipoRegimeTributario.Trim = "P" Then
                lVlTotalAjusteAcrescimo = lVlTotDebitoCofins
                lLinha.Append(Format(lVlTotalAjusteAcrescimo, "#########0.00"))
                lLinha.Append("|")
            ElseIf lEmpresa.TipoRegimeTributario.Trim <> "P" Then
                ' For any other regime the starting amount is debit minus credit, for example
                ' 80.00 minus 50.00 giving 30.00, which matches the M600 remaining amount in the
                ' "R" case.
                lVlContribuicaoRecolher = lVlTotDebitoCofins - lVlTotCreditoCofins
                If lVlTotCreditoCofins > lVlTotDebitoCofins Then
                    lVlContribuicaoRecolher = lVlTotDebitoCofins - (lVlTotCreditoCofins - lVlTotDebitoCofins)
                End If
                lLinha.Append(Format(lVlContribuicaoRecolher, "#########0.00"))
                lLinha.Append("|")
            End If

            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBlocoM += 1
            lTotalM605 += 1

        Catch lException As Exception

            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM605 Erro ao gerar registro M605.", Err.Description, "")

        End Try

    End Sub

    ''' <summary>
    ''' Writes one M610 line describing the COFINS debit, with the situation code and rate text
    ''' chosen from the regime letter.
    ''' </summary>
    Private Sub GeraRegistroM610()

        ' Método que grava o registro M610 do arquivo.

        Try

            lblMensagem.Text = "Aguarde... Gerando Registro M610"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|M610|")

            ' "R" writes "01", "P" writes "51", and any other letter writes no code, so that field
            ' is left empty.
            If lEmpresa.TipoRegimeTributario.Trim = "R" Then
                lLinha.Append("01")
            ElseIf lEmpresa.TipoRegimeTributario.Trim = "P" Then
                lLinha.Append("51")
            ElseIf lEmpresa.TipoRegimeTributario.Trim = "?" Then
                lLinha.Append("3|")
            End If

            lLinha.Append("|")
            ' The debit base lBcDebitoCofins fills two fields in a row.
            lLinha.Append(Format(lBcDebitoCofins, "#########0.00"))
            lLinha.Append("|")
            lLinha.Append(Format(lBcDebitoCofins, "#########0.00"))
            lLinha.Append("|")

            ' The rate is appended as literal text with a comma separator, not passed through
            ' Format, so it does not follow the culture; other regimes get an empty rate field.
            If lEmpresa.TipoRegimeTributario.Trim = "R" Then
                lLinha.Append("7,6")
            ElseIf lEmpresa.TipoRegimeTributario.Trim = "P" Then
                lLinha.Append("3,00")
            End If

            lLinha.Append("|")
            lLinha.Append("0")
            lLinha.Append("|")
            lLinha.Append("|")
            ' The COFINS debit total appears twice, with four literal zero fields between the two
            ' copies.
            lLinha.Append(Format(lVlTotDebitoCofins, "#########0.00"))
            lLinha.Append("|")
            lLinha.Append("0")
            lLinha.Append("|")
            lLinha.Append("0")
            lLinha.Append("|")
            lLinha.Append("0")
            lLinha.Append("|")
            lLinha.Append("0")
            lLinha.Append("|")
            lLinha.Append(Format(lVlTotDebitoCofins, "#########0.00"))
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBlocoM += 1
            lTotalM610 += 1

        Catch lException As Exception

            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM610 Erro ao gerar registro M610.", Err.Description, "")

        End Try

    End Sub

    ''' <summary>
    ''' Totals outgoing revenue by COFINS CST, for CSTs 04 to 09, from invoice items and receipt
    ''' items over the date range, and writes one M800 line for each CST, each followed by its M810
    ''' lines.
    ''' </summary>
    Private Sub GeraRegistroM800()

        ' Método que grava o registro M800 do arquivo.

        Dim lCount As Int16
        Dim lCount2 As Int16
        Dim lDataView1 As New DataView
        Dim lDataView2 As New DataView
        Dim lDataSet As New DataSet
        Dim lDataTable As New DataTable
        Dim lAchou As Boolean = False
        Dim lCST As String
        Dim lLinhaNota As DataRow

        lDataSet = New DataSet

        ' The in-memory table holds one row per CST with running totals of value and discount, so
        ' both queries can be merged by CST before anything is written.
        lDataSet.Tables.Add(lDataTable)

        lDataSet.Tables(0).Columns.Add("CST COFINS", GetType(Integer))
        lDataSet.Tables(0).Columns.Add("Total", GetType(Decimal))
        lDataSet.Tables(0).Columns.Add("TotalDesconto", GetType(Decimal))

        ' Each CST is formatted as a database text literal and the results are joined with commas
        ' for the IN filters of both queries.
        lCST = gFuncoesDiversas.PreparaTexto("04", gFuncoesDiversas.bdEnumAzure)
        lCST += ", " & gFuncoesDiversas.PreparaTexto("05", gFuncoesDiversas.bdEnumAzure)
        lCST += ", " & gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure)
        lCST += ", " & gFuncoesDiversas.PreparaTexto("07", gFuncoesDiversas.bdEnumAzure)
        lCST += ", " & gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure)
        lCST += ", " & gFuncoesDiversas.PreparaTexto("09", gFuncoesDiversas.bdEnumAzure)

        lblMensagem.Text = "Aguarde... Gerando Registro M800"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [CST COFINS], SUM([Valor Total]) AS Total, SUM([Valor Desconto]) AS TotalDesconto")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")

            ' When gEmpresaAzure is 77, company 78 is added to the lEmpresas list in the filter;
            ' the same rule is applied to the receipt query.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
            End If

            ' Invoice items count only if issued within the date range from the two text boxes,
            ' are outgoing and not cancelled, have one of the listed CSTs, and are not of model
            ' "02".
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [CST COFINS] IN ( " & lCST & " )")
            lSbSQL.Append("   AND [Codigo do Modelo] NOT IN ( " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append(" GROUP BY [CST COFINS]")
            lSbSQL.Append(" ORDER BY [CST COFINS]")

            ' The query groups by CST, so each CST appears at most once in lDataView1.
            lDataView1 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDataView1.Count > 0 Then

                For lCount = 0 To CShort(lDataView1.Count - 1)

                    lAchou = False

                    ' After Exit For, lCount2 holds the index of the matching row; without a match
                    ' the loop leaves it one past the last row and lAchou stays False.
                    For lCount2 = 0 To CShort(lDataSet.Tables(0).DefaultView.Count - 1)
                        If lDataSet.Tables(0).DefaultView(lCount2).Item("CST COFINS") = lDataView1(lCount).Item("CST COFINS") Then
                            lAchou = True
                            Exit For
                        End If
                    Next lCount2

                    If lAchou Then
                        ' A match adds this group's value and discount to the existing row,
                        ' reading the same position through the view and through the table rows,
                        ' which line up because the view has no sort or filter.
                        lDataSet.Tables(0).DefaultView.Item(lCount2).Item("Total") = lDataSet.Tables(0).AsEnumerable()(lCount2).Item("Total") + lDataView1(lCount).Item("Total")
                        lDataSet.Tables(0).DefaultView.Item(lCount2).Item("TotalDesconto") = lDataSet.Tables(0).AsEnumerable()(lCount2).Item("TotalDesconto") + lDataView1(lCount).Item("TotalDesconto")
                        lDataSet.AcceptChanges()
                    Else
                        lLinhaNota = lDataSet.Tables(0).NewRow
                        lLinhaNota("CST COFINS") = lDataView1(lCount).Item("CST COFINS")
                        ' An invoice group for CST 8 creates its row with zero totals, so invoice
                        ' values are left out for that CST, while receipt items with CST 8 are
                        ' still added by the second pass.
                        If lDataView1(lCount).Item("CST COFINS") = 8 Then
                            lLinhaNota("Total") = 0
                            lLinhaNota("TotalDesconto") = 0
                        Else
                            lLinhaNota("Total") = lDataView1(lCount).Item("Total")
                            lLinhaNota("TotalDesconto") = lDataView1(lCount).Item("TotalDesconto")
                        End If
                        lDataSet.Tables(0).Rows.Add(lLinhaNota)
                        lDataSet.AcceptChanges()
                    End If

                Next lCount

            End If

            lDataView1.Dispose()

            lSbSQL.Clear()
            ' The receipt query also sums PIS and COFINS values, but only the total and discount
            ' columns are copied into the merged table.
            lSbSQL.Append("SELECT [CST COFINS], SUM([Valor Total]) AS Total, SUM([Valor PIS]) AS TotalPis, ")
            lSbSQL.Append("SUM([Valor COFINS]) AS TotalCofins, SUM([Valor do Desconto]) AS TotalDesconto ")
            lSbSQL.Append(" FROM MovimentoCupomFiscalItem")

            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
            End If

            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Receipt items are filtered by their Data column and by the item-cancelled flag;
            ' there is no outgoing or model filter here.
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [CST COFINS] IN ( " & lCST & " )")
            lSbSQL.Append(" GROUP BY [CST COFINS]")
            lSbSQL.Append(" ORDER BY [CST COFINS]")

            lDataView2 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView

            If lDataView2.Count > 0 Then

                For lCount = 0 To CShort(lDataView2.Count - 1)

                    lAchou = False

                    For lCount2 = 0 To CShort(lDataSet.Tables(0).DefaultView.Count - 1)
                        If lDataSet.Tables(0).DefaultView(lCount2).Item("CST COFINS") = lDataView2(lCount).Item("CST COFINS") Then
                            lAchou = True
                            Exit For
                        End If
                    Next lCount2

                    ' A CST already found among invoice items is merged into its row; for example
                    ' an invoice total of 1000.00 with a discount of 50.00 plus a receipt total of
                    ' 200.00 with a discount of 10.00 gives 1200.00 and 60.00.
                    If lAchou Then
                        lDataSet.Tables(0).DefaultView.Item(lCount2).Item("Total") = lDataSet.Tables(0).AsEnumerable()(lCount2).Item("Total") + lDataView2(lCount).Item("Total")
                        lDataSet.Tables(0).DefaultView.Item(lCount2).Item("TotalDesconto") = lDataSet.Tables(0).AsEnumerable()(lCount2).Item("TotalDesconto") + lDataView2(lCount).Item("TotalDesconto")
                        lDataSet.AcceptChanges()
                    Else
                        ' A CST found only among receipt items is added as a new row after the
                        ' invoice rows, so the output lists invoice CSTs in ascending order and
                        ' then the receipt-only CSTs.
                        lLinhaNota = lDataSet.Tables(0).NewRow
                        lLinhaNota("CST COFINS") = lDataView2(lCount).Item("CST COFINS")
                        lLinhaNota("Total") = lDataView2(lCount).Item("Total")
                        lLinhaNota("TotalDesconto") = lDataView2(lCount).Item("TotalDesconto")
                        lDataSet.Tables(0).Rows.Add(lLinhaNota)
                        lDataSet.AcceptChanges()
                    End If

                Next lCount

            End If

            lDataView2.Dispose()

            ' When neither query returns rows, the table is empty and no M800 or M810 line is
            ' written.
            For lCount = 0 To CShort(lDataSet.Tables(0).DefaultView.Count - 1)

                lLinha.Clear()

                lLinha.Append("|M800|")
                lLinha.Append(Format(lDataSet.Tables(0).DefaultView(lCount).Item("CST COFINS"), "00"))
                lLinha.Append("|") ' Código da Situação Tributária (CST) da COFINS, conforme a Tabela 4.3.3
                ' The amount is total minus discount, so the example above writes 1140.00.
                lLinha.Append(Format(lDataSet.Tables(0).DefaultView(lCount).Item("Total") - lDataSet.Tables(0).DefaultView(lCount).Item("TotalDesconto"), "#########0.00"))
                lLinha.Append("|")
                lLinha.Append("|")
                lLinha.Append("|")

                lArquivoGravacao.WriteLine(lLinha.ToString)

                lTotalBlocoM += 1
                lTotalM800 += 1

                ' M810 gets the CST as two-digit text, for example 4 becomes "04"; the M800 line
                ' has already been written, so M810 is free to reuse lLinha.
                GeraRegistroM810(Format(lDataSet.Tables(0).DefaultView(lCount).Item("CST COFINS"), "00"))

            Next lCount

        Catch lException As Exception

            ' An exception stops the loop, so CSTs that come after the failure get no M800 line.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM800 Erro ao gerar registro M800.", Err.Description, "")

        End Try

    End Sub

End Class
