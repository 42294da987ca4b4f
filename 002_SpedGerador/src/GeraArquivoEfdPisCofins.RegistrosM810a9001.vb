' Writes the M810, M990, 1001, 1600, 1990 and 9001 records of the EFD PIS/COFINS file as
' pipe-delimited lines through the shared writer lArquivoGravacao, rebuilding each line in the
' shared lLinha and each query in the shared lSbSQL. Every written line adds one to its block
' counter (lTotalBlocoM, lTotalBloco1 or lTotalBloco9) and to a per-record counter. The closing
' records M990 and 1990 write their block counter after counting themselves, so they must run
' after every other record of their block. No method rethrows: a failure sets lErroGerarArquivo,
' logs through CriaLog, and lets the caller go on to the next record.
Imports System.IO
Imports System.Text
Imports System.Data

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

#Region "Declaracoes"

#End Region


#Region "Bloco M"

    ''' <summary>
    ''' Sums invoice-item and coupon-item sales for one CST COFINS code, merges them into one row
    ''' per NAT_REC, and writes one M810 line per NAT_REC. The invoice query puts pCST into the SQL
    ''' as is, while the coupon query passes it through PreparaTexto.
    ''' </summary>
    Private Sub GeraRegistroM810(pCST As String)
        Dim lDsMovimentoNotaFiscalItem, lDsMovimentoCupomFiscalItem As DataView
        Dim lNAT_REC As String
        Dim lDsItens As DataSet
        Dim lDtItens As DataTable
        Dim lAdicionou As Boolean
        Dim lRegistroNaDt As DataRow
        Dim I, J As Short

        lDsMovimentoNotaFiscalItem = New DataView
        lDsMovimentoCupomFiscalItem = New DataView
        lNAT_REC = ""
        lAdicionou = False

        lDsItens = New DataSet
        ' Each NAT_REC gets one row here; Codigo do Produto and Tipo de Combustivel keep the
        ' values of the first source row that created it, and later rows only add to Total and
        ' TotalDesconto.
        lDtItens = New DataTable  ' Tabela temporária para guardar os dados e totalizar por CST de PIS +  NAT_REC

        ' A second DataSet replaces the one created above, and the table and its columns are
        ' attached to this one.
        lDsItens = New DataSet
        lDsItens.Tables.Add(lDtItens)
        lDsItens.Tables(0).Columns.Add("NAT_REC", GetType(String))
        lDsItens.Tables(0).Columns.Add("Codigo do Produto", GetType(Integer))
        lDsItens.Tables(0).Columns.Add("Tipo de Combustivel", GetType(String))
        lDsItens.Tables(0).Columns.Add("Total", GetType(Decimal))
        lDsItens.Tables(0).Columns.Add("TotalDesconto", GetType(Decimal))

        lblMensagem.Text = "Aguarde... Gerando Registro M810"
        ' DoEvents lets the label repaint before the queries hold the UI thread.
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo do Produto], SUBSTRING(Produto.[Tipo de Combustivel], 1, 1) AS [Tipo de Combustivel], SUM(MovimentoNotaFiscalItem.[Valor Total]) AS Total, ")
            lSbSQL.Append("SUM(MovimentoNotaFiscalItem.[Valor Desconto]) AS TotalDesconto ")
            lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
            lSbSQL.Append("  LEFT JOIN Produto ON ( MovimentoNotaFiscalItem.Empresa = Produto.Empresa")
            lSbSQL.Append("                   AND MovimentoNotaFiscalItem.[Codigo do Produto] = Produto.Codigo )")
            ' When the company is 77, company 78 is queried together with the companies in
            ' lEmpresas.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE MovimentoNotaFiscalItem.Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE MovimentoNotaFiscalItem.Empresa IN ( " & lEmpresas & " )")
            End If
            ' Both bounds are inclusive; a text box that CDate cannot parse raises an exception
            ' that ends in the Catch before any M810 line is written.
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Only outgoing, non-cancelled invoice items count, and items of model "02" are
            ' excluded.
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[CST COFINS] = " & pCST.ToString)
            lSbSQL.Append("   AND [Codigo do Modelo] NOT IN ( " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure) & " )")
            ' Grouping is by product and the first letter of the fuel type; through the LEFT JOIN
            ' a product with no Produto row has a null fuel type.
            lSbSQL.Append(" GROUP BY [Codigo do Produto], SUBSTRING(Produto.[Tipo de Combustivel], 1, 1)")
            lSbSQL.Append(" ORDER BY [Codigo do Produto], SUBSTRING(Produto.[Tipo de Combustivel], 1, 1)")

            lDsMovimentoNotaFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDsMovimentoNotaFiscalItem.Count > 0 Then
                For I = 0 To CShort(lDsMovimentoNotaFiscalItem.Count - 1)
                    lNAT_REC = ""
                    ' Under CST 04 the fuel letter chooses NAT_REC: A gives 113, D gives 102, G
                    ' gives 101, and anything else, including a null type (ToString gives ""),
                    ' gives 302. A product whose type starts with "D" therefore lands in 102.
                    If pCST = "04" Then  ' Monofasico
                        If lDsMovimentoNotaFiscalItem(I)("Tipo de Combustivel").ToString = "A" Then
                            lNAT_REC = "113"
                        ElseIf lDsMovimentoNotaFiscalItem(I)("Tipo de Combustivel").ToString = "D" Then
                            lNAT_REC = "102"
                        ElseIf lDsMovimentoNotaFiscalItem(I)("Tipo de Combustivel").ToString = "G" Then
                            lNAT_REC = "101"
                        Else
                            lNAT_REC = "302"
                        End If
                    ElseIf pCST = "08" Then
                        ' CST 08 rows are zeroed before merging, so they still create a 999 row
                        ' but add nothing to it; the M810 line then shows 0.00 unless coupon rows
                        ' add to it.
                        lNAT_REC = "999"
                        lDsMovimentoNotaFiscalItem(I)("Total") = 0
                        lDsMovimentoNotaFiscalItem(I)("TotalDesconto") = 0
                    Else
                        lNAT_REC = "999"
                    End If
                    lAdicionou = False

                    ' Linear search for an existing row with this NAT_REC; on a match J keeps its
                    ' index, and on an empty table the loop does not run and lAdicionou stays
                    ' False.
                    For J = 0 To CShort(lDsItens.Tables(0).DefaultView.Count - 1)
                        If lDsItens.Tables(0).DefaultView(J)("NAT_REC") = lNAT_REC Then
                            lAdicionou = True
                            Exit For
                        End If
                    Next

                    If lAdicionou Then
                        ' The J-th row is read in table order and written through the unsorted
                        ' DefaultView, so both point at the same row. Example: a 999 row with
                        ' Total 100 and TotalDesconto 5 plus a source row of 50 and 0 becomes 150
                        ' and 5.
                        lDsItens.Tables(0).DefaultView(J)("Total") = lDsItens.Tables(0).AsEnumerable()(J)("Total") + lDsMovimentoNotaFiscalItem(I)("Total")
                        lDsItens.Tables(0).DefaultView(J)("TotalDesconto") = lDsItens.Tables(0).AsEnumerable()(J)("TotalDesconto") + lDsMovimentoNotaFiscalItem(I)("TotalDesconto")
                        ' AcceptChanges commits each edit or insert right away, so the table
                        ' always holds only Unchanged rows.
                        lDsItens.AcceptChanges()
                    Else
                        lRegistroNaDt = lDsItens.Tables(0).NewRow
                        lRegistroNaDt("NAT_REC") = lNAT_REC
                        lRegistroNaDt("Codigo do Produto") = lDsMovimentoNotaFiscalItem(I)("Codigo do Produto")
                        lRegistroNaDt("Tipo de Combustivel") = lDsMovimentoNotaFiscalItem(I)("Tipo de Combustivel")
                        lRegistroNaDt("Total") = lDsMovimentoNotaFiscalItem(I)("Total")
                        lRegistroNaDt("TotalDesconto") = lDsMovimentoNotaFiscalItem(I)("TotalDesconto")
                        lDsItens.Tables(0).Rows.Add(lRegistroNaDt)
                        lDsItens.AcceptChanges()
                    End If
                Next
            End If
            ' The invoice view is released before the same builder is reused for the coupon query.
            lDsMovimentoNotaFiscalItem.Dispose()

            lSbSQL.Clear()
            ' Coupon items carry their own fuel type column, so this query needs no join with
            ' Produto.
            lSbSQL.Append("SELECT [Codigo do Produto], SUBSTRING([Tipo de Combustivel], 1, 1) AS [Tipo de Combustivel], ")
            lSbSQL.Append("SUM([Valor Total]) AS Total, SUM([Valor PIS]) AS TotalPis, SUM([Valor COFINS]) AS TotalCofins, SUM([Valor do Desconto]) AS TotalDesconto ")
            lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & ", 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
            End If
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Only non-cancelled coupon items in the same inclusive date range are summed.
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [CST COFINS] = " & gFuncoesDiversas.PreparaTexto(pCST, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [Codigo do Produto], SUBSTRING([Tipo de Combustivel], 1, 1)")
            lSbSQL.Append(" ORDER BY [Codigo do Produto], SUBSTRING([Tipo de Combustivel], 1, 1)")

            lDsMovimentoCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView

            If lDsMovimentoCupomFiscalItem.Count > 0 Then
                For I = 0 To CShort(lDsMovimentoCupomFiscalItem.Count - 1)
                    'Buscar o NAT_REC, lembrando que se for combustível
                    lNAT_REC = ""
                    ' Same fuel-letter mapping as for invoices; every CST other than 04 goes to
                    ' 999, and there is no CST 08 zeroing on this path, so coupon totals are
                    ' summed as they come.
                    If pCST = "04" Then  ' Monofasico
                        If lDsMovimentoCupomFiscalItem(I)("Tipo de Combustivel") = "A" Then
                            lNAT_REC = "113"
                        ElseIf lDsMovimentoCupomFiscalItem(I)("Tipo de Combustivel") = "D" Then
                            lNAT_REC = "102"
                        ElseIf lDsMovimentoCupomFiscalItem(I)("Tipo de Combustivel") = "G" Then
                            lNAT_REC = "101"
                        Else
                            lNAT_REC = "302"
                        End If
                    Else
                        lNAT_REC = "999"
                    End If
                    lAdicionou = False

                    ' Coupon rows merge into the NAT_REC rows that invoice rows may already have
                    ' created, so one NAT_REC yields one line covering both sources.
                    For J = 0 To CShort(lDsItens.Tables(0).DefaultView.Count - 1)
                        If lDsItens.Tables(0).DefaultView(J)("NAT_REC") = lNAT_REC Then
                            lAdicionou = True
                            Exit For
                        End If
                    Next

                    If lAdicionou Then
                        lDsItens.Tables(0).DefaultView(J)("Total") = lDsItens.Tables(0).AsEnumerable()(J)("Total") + lDsMovimentoCupomFiscalItem(I)("Total")
                        lDsItens.Tables(0).DefaultView(J)("TotalDesconto") = lDsItens.Tables(0).AsEnumerable()(J)("TotalDesconto") + lDsMovimentoCupomFiscalItem(I)("TotalDesconto")
                        lDsItens.AcceptChanges()
                    Else
                        lRegistroNaDt = lDsItens.Tables(0).NewRow
                        lRegistroNaDt("NAT_REC") = lNAT_REC
                        lRegistroNaDt("Codigo do Produto") = lDsMovimentoCupomFiscalItem(I)("Codigo do Produto")
                        lRegistroNaDt("Tipo de Combustivel") = lDsMovimentoCupomFiscalItem(I)("Tipo de Combustivel")
                        lRegistroNaDt("Total") = lDsMovimentoCupomFiscalItem(I)("Total")
                        lRegistroNaDt("TotalDesconto") = lDsMovimentoCupomFiscalItem(I)("TotalDesconto")
                        lDsItens.Tables(0).Rows.Add(lRegistroNaDt)
                        lDsItens.AcceptChanges()
                    End If
                Next
            End If

            ' If neither query returned rows the table is empty and no M810 line is written.
            For J = 0 To CShort(lDsItens.Tables(0).DefaultView.Count - 1)
                lLinha.Clear()
                lLinha.Append("|M810|")
                lLinha.Append(lDsItens.Tables(0).DefaultView(J)("NAT_REC"))
                lLinha.Append("|")
                ' The value is net of discount and has two decimals, with the separator taken from
                ' the current culture. Example: Total 150 and TotalDesconto 5 under 999 give
                ' |M810|999|145.00|||.
                lLinha.Append(Format(lDsItens.Tables(0).DefaultView(J)("Total") - lDsItens.Tables(0).DefaultView(J)("TotalDesconto"), "#########0.00"))
                lLinha.Append("|")
                lLinha.Append("|")
                lLinha.Append("|")
                lArquivoGravacao.WriteLine(lLinha.ToString)
                ' Each M810 line also counts toward the M990 total.
                lTotalBlocoM += 1
                lTotalM810 += 1
            Next

        Catch ex As Exception
            lErroGerarArquivo = True
            ' Err.Description carries the message of the caught exception into the log.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroM810 Erro ao gerar registro M810.", Err.Description, "")
        End Try

    End Sub

    ''' <summary>
    ''' Closes block M; the counter is incremented before being written, so the count includes this
    ''' line. Example: five earlier M lines leave the counter at 5, and this writes |M990|6|.
    ''' </summary>
    Private Sub GeraRegistroM990()
        lblMensagem.Text = "Aguarde... Gerando Registro M990"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|M990|")
            lTotalBlocoM += 1
            lLinha.Append(lTotalBlocoM)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalM990 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroM990 Erro ao gerar registro M990.", Err.Description, "")
        End Try
    End Sub

#End Region

#Region "Bloco 1"

    ''' <summary>
    ''' Always writes |1001|1|; the card total is queried first, so a failing query ends in the
    ''' Catch and no 1001 line is written.
    ''' </summary>
    Private Sub GeraRegistro1001()
        Dim lvTotal As Decimal

        lblMensagem.Text = "Aguarde... Gerando Registro 1001"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|1001|")

            lSbSQL.Clear()
            lSbSQL.Append("SELECT SUM(Valor) AS Total")
            lSbSQL.Append("  FROM MovimentoCartao")
            ' This filter uses the current company alone rather than lEmpresas, adding company 78
            ' when it is 77.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))

            lvTotal = gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "Total")

            lLinha.Append("1|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBloco1 += 1
            lTotal1001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro1001 Erro ao gerar registro 1001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' For each card administrator of the company, sums period card movements split into debit
    ''' (Credito false) and credit (Credito true) and writes a 1600 line only when one of the sums
    ''' is above zero.
    ''' </summary>
    Private Sub GeraRegistro1600()
        Dim lDsAdministradoraCartao As DataView
        Dim lTotalCredito, lTotalDebito As Decimal
        Dim I As Short

        lDsAdministradoraCartao = New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro 1600"
        Application.DoEvents()
        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo")
            lSbSQL.Append(" FROM AdministradoraCartao")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            lSbSQL.Append(" ORDER BY Codigo")

            ' The administrators come ordered by Codigo, so the 1600 lines come out in that order.
            lDsAdministradoraCartao = gConexaoAzure.MontaDS(lSbSQL.ToString, "AdministradoraCartao").Tables(0).DefaultView

            If lDsAdministradoraCartao.Count > 0 Then
                ' As in M810, the Short index limits the loop to 32768 administrators before
                ' CShort overflows.
                For I = 0 To CShort(lDsAdministradoraCartao.Count - 1)

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT SUM(Valor) AS TotalDebito")
                    lSbSQL.Append("  FROM MovimentoCartao")
                    If gFuncoesDiversas.gEmpresaAzure = 77 Then
                        lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                        lSbSQL.Append("    OR Empresa = 78 )")
                    Else
                        lSbSQL.Append(" WHERE MovimentoCartao.Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                    End If
                    ' The administrator code is put into the SQL as is, without PreparaTexto.
                    lSbSQL.Append("   AND [Codigo da ADM] = " & lDsAdministradoraCartao(I)("Codigo").ToString)
                    lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND Credito = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))

                    lTotalDebito = gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "TotalDebito")

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT SUM(Valor) AS TotalCredito")
                    lSbSQL.Append("  FROM MovimentoCartao")
                    If gFuncoesDiversas.gEmpresaAzure = 77 Then
                        lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                        lSbSQL.Append("    OR Empresa = 78 )")
                    Else
                        lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                    End If
                    lSbSQL.Append("   AND [Codigo da ADM] = " & lDsAdministradoraCartao(I)("Codigo").ToString)
                    lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND Credito = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))

                    lTotalCredito = gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "TotalCredito")

                    ' When both sums are zero or below, the administrator is skipped and nothing
                    ' is counted.
                    If lTotalDebito > 0 Or lTotalCredito > 0 Then

                        lLinha.Clear()

                        lLinha.Append("|1600|")
                        lLinha.Append(lDsAdministradoraCartao(I)("Codigo"))
                        lLinha.Append("|")
                        ' Credit comes before debit on the line. Example: debit 200 and credit 0
                        ' give |1600|code|0.00|200.00|.
                        lLinha.Append(Format(lTotalCredito, "#########0.00"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lTotalDebito, "#########0.00"))
                        lLinha.Append("|")

                        lArquivoGravacao.WriteLine(lLinha.ToString)
                        lTotalBloco1 += 1
                        lTotal1600 += 1
                    End If
                Next
            End If
            lDsAdministradoraCartao.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            ' The log includes the SQL in lSbSQL at the moment of failure, which is the query
            ' being built or run.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro1600 Erro ao gerar registro 1600.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Closes block 1 the same way M990 closes block M, counting itself before writing
    ''' lTotalBloco1.
    ''' </summary>
    Private Sub GeraRegistro1990()
        lblMensagem.Text = "Aguarde... Gerando Registro 1990"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|1990|")
            lTotalBloco1 += 1
            lLinha.Append(lTotalBloco1)
            lTotal1990 += 1
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro1990 Erro ao gerar registro 1990.", Err.Description, "")
        End Try
    End Sub

#End Region

#Region "Bloco 9"

    ''' <summary>
    ''' Always writes |9001|0| and counts it in block 9; here the label update also sits inside the
    ''' Try.
    ''' </summary>
    Private Sub GeraRegistro9001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 9001"
            Application.DoEvents()
            lLinha.Clear()
            lLinha.Append("|9001|")
            lLinha.Append("0|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBloco9 += 1
            lTotal9001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro9001 Erro ao gerar registro 9001.", Err.Description, "")
        End Try
    End Sub
#End Region

End Class
