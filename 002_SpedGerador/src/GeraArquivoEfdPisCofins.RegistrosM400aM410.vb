' Writes the M400 and M410 lines of an EFD PIS/COFINS text file from sales data. GeraRegistroM400
' adds up sales values by PIS tax situation code for codes 04 to 09. It reads outgoing,
' non-cancelled invoice items first and then non-cancelled coupon items, all within the form's
' date range, and keeps the sums in an in-memory table. It writes one |M400| line for each code
' and then calls GeraRegistroM410 for that code. GeraRegistroM410 queries both sources again for
' that single code and writes its detail lines under a nature code, so each M410 group follows its
' M400 parent. Both methods share the class fields for the SQL builder, the line buffer, the open
' output writer, the company list and the line counters, and on error they set a flag and log
' instead of throwing.
Imports BrabeRio
Imports System.IO
Imports System.Text

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Produces the M400 lines. It first merges the invoice and coupon sums into one row per tax
    ''' code, then writes those rows and their M410 children. The output writer must already be open
    ''' when this runs.
    ''' </summary>
    Private Sub GeraRegistroM400()

        Dim lDvNotaFiscalItem As New DataView
        Dim lDvCupomFiscalItem As New DataView
        Dim lDsSomaTotalizador As New DataSet
        Dim lDtSomaTotalizador As New DataTable
        Dim lDrSomaTotalizador As DataRow
        Dim lItemAdicionado As Boolean = False
        Dim lIndex As Short
        Dim lIndice As Short
        Dim lCSTPIS As String

        ' The accumulator holds one row per CST code with gross total and discount, so a code
        ' found in both sources yields a single M400 line. The CST column is Integer, so a value
        ' such as "08" from the query is stored as 8.
        lDsSomaTotalizador = New DataSet
        lDsSomaTotalizador.Tables.Add(lDtSomaTotalizador)
        lDsSomaTotalizador.Tables(0).Columns.Add("CST PIS", GetType(Integer))
        lDsSomaTotalizador.Tables(0).Columns.Add("Total", GetType(Decimal))
        lDsSomaTotalizador.Tables(0).Columns.Add("TotalDesconto", GetType(Decimal))

        ' Builds the IN-list of codes 04 to 09. Each code is quoted by PreparaTexto for the
        ' database in use and joined with ", ". Only these codes can reach M400 and M410.
        lCSTPIS = gFuncoesDiversas.PreparaTexto("04", gFuncoesDiversas.bdEnumAzure) & ", "
        lCSTPIS = lCSTPIS & gFuncoesDiversas.PreparaTexto("05", gFuncoesDiversas.bdEnumAzure) & ", "
        lCSTPIS = lCSTPIS & gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure) & ", "
        lCSTPIS = lCSTPIS & gFuncoesDiversas.PreparaTexto("07", gFuncoesDiversas.bdEnumAzure) & ", "
        lCSTPIS = lCSTPIS & gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure) & ", "
        lCSTPIS = lCSTPIS & gFuncoesDiversas.PreparaTexto("09", gFuncoesDiversas.bdEnumAzure)

        ' DoEvents lets the form repaint the progress text while the long-running queries block
        ' the thread.
        lblMensagem.Text = "Aguarde... Gerando Registro M400"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [CST PIS], SUM([Valor Total]) AS Total, SUM([Valor Desconto]) AS TotalDesconto")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            ' When the current company is 77, company 78 is also included in the filter. The same
            ' rule appears in every query in this file, so all of them must be kept in step.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
            End If
            ' The date range from the two text boxes is inclusive at both ends.
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [CST PIS] IN ( " & lCSTPIS & " )")
            ' Items with model code 02 are left out of the invoice source. The coupon query has no
            ' such filter.
            lSbSQL.Append("   AND [Codigo do Modelo] NOT IN ( " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append(" GROUP BY [CST PIS]")
            lSbSQL.Append(" ORDER BY [CST PIS]")
            ' GROUP BY returns at most one row per CST, so every lookup in this first pass misses
            ' and simply adds a new accumulator row.
            lDvNotaFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDvNotaFiscalItem.Count > 0 Then

                For lIndex = 0 To lDvNotaFiscalItem.Count - 1

                    lItemAdicionado = False

                    ' Linear search of the accumulator. On a match, Exit For leaves lIndice
                    ' pointing at that row. The view has no sort or filter, so the same index also
                    ' addresses Tables(0) directly.
                    For lIndice = 0 To lDsSomaTotalizador.Tables(0).DefaultView.Count - 1
                        If lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("CST PIS") = lDvNotaFiscalItem(lIndex).Item("CST PIS") Then
                            lItemAdicionado = True
                            Exit For
                        End If
                    Next

                    If lItemAdicionado Then

                        ' Invoice values for CST 08 are forced to zero, but the row is still
                        ' created, so an 08 line appears even when its invoice value is 0.00.
                        ' Coupon values for 08 are added normally in the second pass.
                        If lDvNotaFiscalItem(lIndex).Item("CST PIS") = 8 Then
                            lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("Total") = lDsSomaTotalizador.Tables(0)(lIndice).Item("Total") + 0
                            lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("TotalDesconto") = lDsSomaTotalizador.Tables(0)(lIndice).Item("TotalDesconto") + 0
                        Else
                            lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("Total") = lDsSomaTotalizador.Tables(0)(lIndice).Item("Total") + lDvNotaFiscalItem(lIndex).Item("Total")
                            lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("TotalDesconto") = lDsSomaTotalizador.Tables(0)(lIndice).Item("TotalDesconto") + lDvNotaFiscalItem(lIndex).Item("TotalDesconto")
                        End If

                        lDsSomaTotalizador.AcceptChanges()

                    Else
                        lDrSomaTotalizador = lDsSomaTotalizador.Tables(0).NewRow

                        lDrSomaTotalizador.Item("CST PIS") = lDvNotaFiscalItem(lIndex).Item("CST PIS")

                        If lDvNotaFiscalItem(lIndex).Item("CST PIS") = 8 Then
                            lDrSomaTotalizador.Item("Total") = 0
                            lDrSomaTotalizador.Item("TotalDesconto") = 0
                        Else
                            lDrSomaTotalizador.Item("Total") = lDvNotaFiscalItem(lIndex).Item("Total")
                            lDrSomaTotalizador.Item("TotalDesconto") = lDvNotaFiscalItem(lIndex).Item("TotalDesconto")
                        End If

                        lDsSomaTotalizador.Tables(0).Rows.Add(lDrSomaTotalizador)
                        lDsSomaTotalizador.AcceptChanges()
                    End If

                Next

            End If

            ' The invoice view is no longer needed once its sums are held in the accumulator.
            lDvNotaFiscalItem.Dispose()

            ' The coupon query uses the same CST list but has its own column names: Data, [Item
            ' Cancelado] and [Valor do Desconto]. It has no Saida filter.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [CST PIS], SUM([Valor Total]) AS Total, SUM([Valor PIS]) AS TotalPis, ")
            lSbSQL.Append("SUM([Valor COFINS]) AS TotalCofins, SUM([Valor do Desconto]) AS TotalDesconto ")
            lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
            End If
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [CST PIS] IN ( " & lCSTPIS & " )")
            lSbSQL.Append(" GROUP BY [CST PIS]")
            lSbSQL.Append(" ORDER BY [CST PIS]")
            lDvCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView

            If lDvCupomFiscalItem.Count > 0 Then

                For lIndex = 0 To lDvCupomFiscalItem.Count - 1

                    lItemAdicionado = False

                    ' A lookup can now succeed, because the invoice pass has already created rows.
                    ' For example, invoice CST 04 with total 1000 and discount 50, plus coupon CST
                    ' 04 with total 300 and discount 10, gives one row with Total 1300 and
                    ' TotalDesconto 60.
                    For lIndice = 0 To lDsSomaTotalizador.Tables(0).DefaultView.Count - 1
                        If lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("CST PIS") = lDvCupomFiscalItem(lIndex).Item("CST PIS") Then
                            lItemAdicionado = True
                            Exit For
                        End If
                    Next

                    If lItemAdicionado Then

                        lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("Total") = lDsSomaTotalizador.Tables(0)(lIndice).Item("Total") + lDvCupomFiscalItem(lIndex).Item("Total")
                        lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("TotalDesconto") = lDsSomaTotalizador.Tables(0)(lIndice).Item("TotalDesconto") + lDvCupomFiscalItem(lIndex).Item("TotalDesconto")
                        lDsSomaTotalizador.AcceptChanges()

                    Else
                        ' A code that exists only in coupons gets a new row at the end of the
                        ' accumulator. Because of this, output order is not strictly ascending:
                        ' invoice codes 04 and 06 with a coupon-only code 05 are written as 04,
                        ' 06, 05.
                        lDrSomaTotalizador = lDsSomaTotalizador.Tables(0).NewRow

                        lDrSomaTotalizador.Item("CST PIS") = lDvCupomFiscalItem(lIndex).Item("CST PIS")
                        lDrSomaTotalizador.Item("Total") = lDvCupomFiscalItem(lIndex).Item("Total")
                        lDrSomaTotalizador.Item("TotalDesconto") = lDvCupomFiscalItem(lIndex).Item("TotalDesconto")
                        lDsSomaTotalizador.Tables(0).Rows.Add(lDrSomaTotalizador)
                        lDsSomaTotalizador.AcceptChanges()
                    End If

                Next

            End If

            lDvCupomFiscalItem.Dispose()

            ' Writes one M400 line per accumulator row, in the order the rows were added.
            For lIndex = 0 To lDsSomaTotalizador.Tables(0).DefaultView.Count - 1

                lLinha.Clear()

                lLinha.Append("|M400|")
                ' Format "00" restores the two-digit code from the Integer column, so 4 is written
                ' as 04.
                lLinha.Append(Format(lDsSomaTotalizador.Tables(0).DefaultView.Item(lIndex).Item("CST PIS"), "00"))
                lLinha.Append("|")
                ' Writes the net value, total minus discount, with at least one integer digit, two
                ' decimals and no grouping separator. The decimal separator comes from the current
                ' culture. From the example above the line reads |M400|04|1240.00||| followed by
                ' nothing, with the last two fields left empty.
                lLinha.Append(Format(lDsSomaTotalizador.Tables(0).DefaultView.Item(lIndex).Item("Total") - lDsSomaTotalizador.Tables(0).DefaultView.Item(lIndex).Item("TotalDesconto"), "#########0.00"))
                lLinha.Append("|")
                lLinha.Append("|")
                lLinha.Append("|")

                lArquivoGravacao.WriteLine(lLinha.ToString)

                ' Both counters go up once per written line, so they must be incremented again if
                ' more lines are ever written here.
                lTotalBlocoM += 1
                lTotalM400 += 1
                ' The M410 lines for this code are written immediately after its M400 line. The
                ' code is passed as two-digit text because GeraRegistroM410 compares it with "04"
                ' and "08" and also places it in its SQL.
                GeraRegistroM410(Format(lDsSomaTotalizador.Tables(0).DefaultView.Item(lIndex).Item("CST PIS"), "00"))

            Next

        Catch ex As Exception
            ' Any failure stops the remaining M400 and M410 output. Lines already written stay in
            ' the file, and the caller learns of the failure only through lErroGerarArquivo.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM400 Erro ao gerar registro M400.", Err.Description, "")
        End Try


    End Sub

    ''' <summary>
    ''' Writes the M410 detail lines for one CST code given as two-digit text. Item sums are grouped
    ''' into nature codes derived from the product's fuel type letter, and invoices are merged with
    ''' coupons the same way GeraRegistroM400 does. Both methods use the same filters and the same
    ''' rule for code 08. So when each item joins to at most one product, the lines written here add
    ''' up to the parent M400 value.
    ''' </summary>
    Private Sub GeraRegistroM410(ByVal pCST As String)

        Dim lDvNotaFiscalItem As New DataView
        Dim lDvCupomFiscalItem As New DataView
        Dim lNatRelacao As String = ""
        Dim lDsSomaTotalizador As New DataSet
        Dim lDtSomaTotalizador As New DataTable
        Dim lDrSomaTotalizador As DataRow
        Dim lItemAdicionado As Boolean = False
        Dim lIndex As Short
        Dim lIndice As Short

        lDsSomaTotalizador = New DataSet
        lDsSomaTotalizador.Tables.Add(lDtSomaTotalizador)
        ' The accumulator is keyed by NAT_REC. The product code and fuel type are copied from the
        ' first row that creates each key and are never written to the file.
        lDsSomaTotalizador.Tables(0).Columns.Add("NAT_REC", GetType(String))
        lDsSomaTotalizador.Tables(0).Columns.Add("Codigo do Produto", GetType(Integer))
        lDsSomaTotalizador.Tables(0).Columns.Add("Tipo de Combustivel", GetType(String))
        lDsSomaTotalizador.Tables(0).Columns.Add("Total", GetType(Decimal))
        lDsSomaTotalizador.Tables(0).Columns.Add("TotalDesconto", GetType(Decimal))

        lblMensagem.Text = "Aguarde... Gerando Registro M410"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            ' LEFT JOIN keeps items that have no matching product. For those items the fuel type
            ' is null, and SUBSTRING reduces it to its first letter for the mapping below.
            lSbSQL.Append("SELECT [Codigo do Produto], SUBSTRING(Produto.[Tipo de Combustivel], 1, 1) AS [Tipo de Combustivel], SUM(MovimentoNotaFiscalItem.[Valor Total]) AS Total, ")
            lSbSQL.Append("SUM(MovimentoNotaFiscalItem.[Valor Desconto]) AS TotalDesconto ")
            lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
            lSbSQL.Append("  LEFT JOIN Produto ON ( MovimentoNotaFiscalItem.Empresa = Produto.Empresa")
            lSbSQL.Append("                   AND MovimentoNotaFiscalItem.[Codigo do Produto] = Produto.Codigo )")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE MovimentoNotaFiscalItem.Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE MovimentoNotaFiscalItem.Empresa IN ( " & lEmpresas & " )")
            End If
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Data da Emissao] >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Data da Emissao] <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Only the single code passed in is selected, compared as text.
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[CST PIS] = " & gFuncoesDiversas.PreparaTexto(pCST, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] NOT IN ( " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure) & " )")
            ' Grouping by product and fuel letter gives several rows per nature code. The loop
            ' below merges them into one row each.
            lSbSQL.Append(" GROUP BY [Codigo do Produto], SUBSTRING(Produto.[Tipo de Combustivel], 1, 1)")
            lSbSQL.Append(" ORDER BY [Codigo do Produto], SUBSTRING(Produto.[Tipo de Combustivel], 1, 1)")
            lDvNotaFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDvNotaFiscalItem.Count > 0 Then
                For lIndex = 0 To lDvNotaFiscalItem.Count - 1

                    ' The nature code must be reset for every row, because it drives the
                    ' accumulator lookup.
                    lNatRelacao = ""

                    ' Only code 04 is split by fuel letter: A gives 113, D gives 102, G gives 101,
                    ' and anything else gives 302. ToString turns a null fuel type into an empty
                    ' string, so items without a product fall into 302.
                    If pCST = "04" Then

                        If lDvNotaFiscalItem.Item(lIndex).Item("Tipo de Combustivel").ToString = "A" Then
                            lNatRelacao = "113"
                        ElseIf lDvNotaFiscalItem.Item(lIndex).Item("Tipo de Combustivel").ToString = "D" Then
                            lNatRelacao = "102"
                        ElseIf lDvNotaFiscalItem.Item(lIndex).Item("Tipo de Combustivel").ToString = "G" Then
                            lNatRelacao = "101"
                        Else
                            lNatRelacao = "302"
                        End If

                    ElseIf pCST = "08" Then
                        ' For code 08 the query row itself is zeroed before accumulation. This
                        ' mirrors the zeroing in GeraRegistroM400, so the 08 detail keeps matching
                        ' its parent.
                        lNatRelacao = "999"
                        lDvNotaFiscalItem.Item(lIndex).Item("Total") = 0
                        lDvNotaFiscalItem.Item(lIndex).Item("TotalDesconto") = 0
                    Else
                        ' Every code other than 04 and 08 maps to 999, so it produces a single
                        ' M410 line.
                        lNatRelacao = "999"
                    End If

                    lItemAdicionado = False

                    ' Linear search by nature code. For example, under CST 04 the rows for product
                    ' 10 and product 11, both fuel G, with totals 500 and 200, merge into one 101
                    ' row with Total 700.
                    For lIndice = 0 To lDsSomaTotalizador.Tables(0).DefaultView.Count - 1
                        If lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("NAT_REC") = lNatRelacao Then
                            lItemAdicionado = True
                            Exit For
                        End If
                    Next

                    If lItemAdicionado Then
                        lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("Total") = lDsSomaTotalizador.Tables(0)(lIndice).Item("Total") + lDvNotaFiscalItem(lIndex).Item("Total")
                        lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("TotalDesconto") = lDsSomaTotalizador.Tables(0)(lIndice).Item("TotalDesconto") + lDvNotaFiscalItem(lIndex).Item("TotalDesconto")
                        lDsSomaTotalizador.AcceptChanges()

                    Else

                        lDrSomaTotalizador = lDsSomaTotalizador.Tables(0).NewRow
                        lDrSomaTotalizador.Item("NAT_REC") = lNatRelacao
                        lDrSomaTotalizador.Item("Codigo do Produto") = lDvNotaFiscalItem(lIndex).Item("Codigo do Produto")
                        lDrSomaTotalizador.Item("Tipo de Combustivel") = lDvNotaFiscalItem(lIndex).Item("Tipo de Combustivel")
                        lDrSomaTotalizador.Item("Total") = lDvNotaFiscalItem(lIndex).Item("Total")
                        lDrSomaTotalizador.Item("TotalDesconto") = lDvNotaFiscalItem(lIndex).Item("TotalDesconto")
                        lDsSomaTotalizador.Tables(0).Rows.Add(lDrSomaTotalizador)
                        lDsSomaTotalizador.AcceptChanges()
                    End If

                Next

            End If

            lDvNotaFiscalItem.Dispose()

            lSbSQL.Clear()
            ' Coupon items carry their own fuel type column, so this query needs no join with
            ' Produto. It also has no model filter.
            lSbSQL.Append("SELECT [Codigo do Produto], SUBSTRING([Tipo de Combustivel], 1, 1) AS [Tipo de Combustivel], ")
            lSbSQL.Append("SUM([Valor Total]) AS Total, SUM([Valor PIS]) AS TotalPis, SUM([Valor COFINS]) AS TotalCofins, SUM([Valor do Desconto]) AS TotalDesconto ")
            lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
            End If
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(txtDataInicial.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(txtDataFinal.Text, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [CST PIS] = " & gFuncoesDiversas.PreparaTexto(pCST, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [Codigo do Produto], SUBSTRING([Tipo de Combustivel], 1, 1)")
            lSbSQL.Append(" ORDER BY [Codigo do Produto], SUBSTRING([Tipo de Combustivel], 1, 1)")
            lDvCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView

            If lDvCupomFiscalItem.Count > 0 Then
                For lIndex = 0 To lDvCupomFiscalItem.Count - 1

                    lNatRelacao = ""

                    ' These comparisons are made on the raw value without ToString, unlike the
                    ' invoice pass.
                    If pCST = "04" Then

                        If lDvCupomFiscalItem.Item(lIndex).Item("Tipo de Combustivel") = "A" Then
                            lNatRelacao = "113"
                        ElseIf lDvCupomFiscalItem.Item(lIndex).Item("Tipo de Combustivel") = "D" Then
                            lNatRelacao = "102"
                        ElseIf lDvCupomFiscalItem.Item(lIndex).Item("Tipo de Combustivel") = "G" Then
                            lNatRelacao = "101"
                        Else
                            lNatRelacao = "302"
                        End If

                    Else
                        lNatRelacao = "999"
                    End If

                    lItemAdicionado = False

                    For lIndice = 0 To lDsSomaTotalizador.Tables(0).DefaultView.Count - 1
                        If lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("NAT_REC") = lNatRelacao Then
                            lItemAdicionado = True
                            Exit For
                        End If
                    Next

                    If lItemAdicionado Then
                        ' Coupon sums are added to a nature row that an invoice may already have
                        ' created. Otherwise a new row is appended, so output order follows first
                        ' appearance.
                        lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("Total") = lDsSomaTotalizador.Tables(0)(lIndice).Item("Total") + lDvCupomFiscalItem.Item(lIndex).Item("Total")
                        lDsSomaTotalizador.Tables(0).DefaultView(lIndice).Item("TotalDesconto") = lDsSomaTotalizador.Tables(0)(lIndice).Item("TotalDesconto") + lDvCupomFiscalItem.Item(lIndex).Item("TotalDesconto")
                        lDsSomaTotalizador.AcceptChanges()

                    Else

                        lDrSomaTotalizador = lDsSomaTotalizador.Tables(0).NewRow
                        lDrSomaTotalizador.Item("NAT_REC") = lNatRelacao
                        lDrSomaTotalizador.Item("Codigo do Produto") = lDvCupomFiscalItem.Item(lIndex).Item("Codigo do Produto")
                        lDrSomaTotalizador.Item("Tipo de Combustivel") = lDvCupomFiscalItem.Item(lIndex).Item("Tipo de Combustivel")
                        lDrSomaTotalizador.Item("Total") = lDvCupomFiscalItem.Item(lIndex).Item("Total")
                        lDrSomaTotalizador.Item("TotalDesconto") = lDvCupomFiscalItem.Item(lIndex).Item("TotalDesconto")
                        lDsSomaTotalizador.Tables(0).Rows.Add(lDrSomaTotalizador)
                        lDsSomaTotalizador.AcceptChanges()
                    End If

                Next

            End If

            ' Writes one M410 line per nature code, for example |M410|101|700.00||| with the last
            ' two fields empty.
            For lIndice = 0 To lDsSomaTotalizador.Tables(0).DefaultView.Count - 1

                lLinha.Clear()

                lLinha.Append("|M410|")
                lLinha.Append(lDsSomaTotalizador.Tables(0).DefaultView.Item(lIndice).Item("NAT_REC"))
                lLinha.Append("|")
                ' The net value uses the same format and culture-dependent decimal separator as
                ' the M400 value.
                lLinha.Append(Format(lDsSomaTotalizador.Tables(0).DefaultView.Item(lIndice).Item("Total") - lDsSomaTotalizador.Tables(0).DefaultView.Item(lIndice).Item("TotalDesconto"), "#########0.00"))
                lLinha.Append("|")
                lLinha.Append("|")
                lLinha.Append("|")

                lArquivoGravacao.WriteLine(lLinha.ToString)

                ' The block counter is shared with GeraRegistroM400, so it counts M400 and M410
                ' lines together, while lTotalM410 counts only these lines.
                lTotalBlocoM += 1
                lTotalM410 += 1

            Next

        Catch ex As Exception
            ' The error is logged under this method's name and the shared flag is set. The
            ' exception is not rethrown, so GeraRegistroM400 moves on to its next code.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM410 Erro ao gerar registro M410.", Err.Description, "")
        End Try

    End Sub

End Class
