' Writes pipe-delimited C180, C181, C185 and C300 lines for the PIS/COFINS tax file from invoice
' rows fetched through gConexaoAzure. GeraRegistroC180 groups the period's output invoice items by
' product and, right after each product's line, calls GeraRegistroC181 and GeraRegistroC185, so
' that product's PIS and COFINS breakdowns follow it in the file. All methods share the form's
' lSbSQL and lLinha builders, the open writer lArquivoGravacao and the running line counters, so
' each line must be written before the next call clears the builders. Errors are not rethrown:
' each method sets lErroGerarArquivo and logs the query text instead.
Imports System.Text
Imports System.IO
Imports BrabeRio

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Emits one C180 line per product sold between txtDataInicial and txtDataFinal, each followed
    ''' by its C181 and C185 children; both text boxes must hold dates CDate can parse, otherwise
    ''' the Catch below records the failure before any line is written.
    ''' </summary>
    Private Sub GeraRegistroC180(ByVal pEmpresa As Int16)

        ' Int16 index caps the loop at 32767 rows; a larger result would overflow and end in the
        ' Catch.
        Dim lRegistro As Int16
        Dim lDSItensNFe As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C180"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo do Produto], ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor Desconto]) AS VL_DESC")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            ' Company 77 also takes in the rows of company 78, so both are reported under one set
            ' of records; every query here except the C300 one repeats this rule, and they must
            ' stay in step or the parent and child totals stop matching.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If
            ' Both period bounds are inclusive, and the remaining filters keep only non-cancelled
            ' output items of models 01, 1B, 04 and 55, leaving out CFOPs 5929 and 6929. C181 and
            ' C185 apply the same filter, so their groups add up to this product's totals.
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("01", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("1B", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("04", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("55", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append("   AND CFOP NOT IN ( " & gFuncoesDiversas.PreparaTexto("5929", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("6929", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append(" GROUP BY [Codigo do Produto]")
            lSbSQL.Append(" ORDER BY [Codigo do Produto]")
            ' Grouping by product yields one row per product code in ascending order, with item
            ' value and discount summed over the whole period.
            lDSItensNFe = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDSItensNFe.Count > 0 Then

                For lRegistro = 0 To lDSItensNFe.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C180|")
                    ' The model field is written as 55 whatever mix of the four queried models the
                    ' product's items came from.
                    lLinha.Append("55|")
                    lLinha.Append(Format(CDate(txtDataInicial.Text), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(CDate(txtDataFinal.Text), "ddMMyyyy"))
                    lLinha.Append("|")
                    ' Prints the code as plain digits with no group separators, e.g. 1234 as 1234.
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("Codigo do Produto"), "#########0"))
                    lLinha.Append("|")
                    ' LocalizarCodigo loads the shared lProduto so CodigoNCM can be read; CShort
                    ' limits the code to 32767 here, while the children receive it as Int32. A
                    ' product that is not found gets the literal **ERRO** in the NCM field, which
                    ' keeps the field count intact.
                    If lProduto.LocalizarCodigo(pEmpresa, CShort(lDSItensNFe(lRegistro)("Codigo do Produto"))) = True Then
                        lLinha.Append(lProduto.CodigoNCM)
                        lLinha.Append("|")
                    Else
                        lLinha.Append("**ERRO**|")
                    End If
                    ' This extra separator leaves an empty field between the NCM and the net
                    ' value.
                    lLinha.Append("|")
                    ' Net value is summed item total minus summed discount: VL_OPR 1500.50 and
                    ' VL_DESC 50.25 give 1450.25, printed with two decimals and the current
                    ' culture's decimal separator.
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_OPR") - lDSItensNFe(lRegistro)("VL_DESC"), "#########0.00"))
                    lLinha.Append("|")

                    ' The line has to be written before the child calls, because GeraRegistroC181
                    ' and GeraRegistroC185 clear and reuse lLinha.
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    ' lTotalBlocoC counts every Block C line, while lTotalC180 counts only this
                    ' record type; the children raise their own counters.
                    lTotalBlocoC += 1
                    lTotalC180 += 1

                    ' Children run once per product, C181 before C185, so the file order is C180,
                    ' its C181 lines, then its C185 lines.
                    GeraRegistroC181(pEmpresa, CInt(lDSItensNFe(lRegistro)("Codigo do Produto")))
                    GeraRegistroC185(pEmpresa, CInt(lDSItensNFe(lRegistro)("Codigo do Produto")))
                Next
            End If

            lDSItensNFe.Dispose()

        Catch ex As Exception
            ' An exception stops the remaining products of this run; the flag records that the
            ' file is incomplete.
            lErroGerarArquivo = True
            ' lSbSQL is shared, so after a child call the logged text is the last query built,
            ' which may be the C185 one rather than the C180 one.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC180 Erro ao gerar registro C180.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one C181 line per combination of PIS CST and CFOP for the given product, using the
    ''' same company, period, model and CFOP filter as GeraRegistroC180 plus the product code.
    ''' </summary>
    Private Sub GeraRegistroC181(ByVal pEmpresa As Int16, ByVal pCodigoProduto As Int32)

        Dim lRegistro As Int16
        Dim lDSItensNFe As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C181"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [CST PIS], CFOP, ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_ITEM, ")
            lSbSQL.Append("SUM([Valor Desconto]) AS VL_DESC, ")
            lSbSQL.Append("SUM([Valor BC PIS]) AS VL_BC_PIS, ")
            ' MAX reports the highest PIS rate when one CST/CFOP group mixes rates, e.g. rows at
            ' 0.65 and 1.65 give 1.65, while the values and bases are summed.
            lSbSQL.Append("MAX([Aliquota PIS]) AS ALIQ_PIS, ")
            lSbSQL.Append("SUM([Quantidade BC PIS]) AS QUANT_BC_PIS, ")
            lSbSQL.Append("SUM([Valor PIS]) AS VL_PIS")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Restricting to the product passed by GeraRegistroC180 ties every C181 line to the
            ' C180 line just written.
            lSbSQL.Append("   AND [Codigo do Produto] = " & pCodigoProduto.ToString)
            lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("01", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("1B", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("04", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("55", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append("   AND CFOP NOT IN ( " & gFuncoesDiversas.PreparaTexto("5929", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("6929", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append(" GROUP BY [CST PIS], CFOP")
            lSbSQL.Append(" ORDER BY [CST PIS], CFOP")
            lDSItensNFe = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDSItensNFe.Count > 0 Then

                For lRegistro = 0 To lDSItensNFe.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C181|")
                    ' CST is zero-padded to two digits, e.g. 1 becomes 01.
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("CST PIS"), "00"))
                    lLinha.Append("|")
                    ' CFOP goes out exactly as stored, without formatting.
                    lLinha.Append(lDSItensNFe(lRegistro)("CFOP"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_ITEM"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_DESC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_BC_PIS"), "#########0.00"))
                    lLinha.Append("|")
                    ' The rate uses ##0.00, so it always shows two decimals, e.g. 0 prints as
                    ' 0.00.
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("ALIQ_PIS"), "##0.00"))
                    lLinha.Append("|")
                    ' These two separators leave two empty fields between the rate and VL_PIS.
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_PIS"), "#########0.00"))
                    lLinha.Append("|")
                    ' Closes the line with a final empty field after VL_PIS.
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC181 += 1
                Next
            End If

            lDSItensNFe.Dispose()

        Catch ex As Exception
            ' Only this call ends early; GeraRegistroC180 goes on with C185 for the same product.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC181 Erro ao gerar registro C181.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors GeraRegistroC181 for COFINS: same filters and grouping, with the COFINS CST, base,
    ''' rate and value columns and the lTotalC185 counter.
    ''' </summary>
    Private Sub GeraRegistroC185(ByVal pEmpresa As Int16, ByVal pCodigoProduto As Int32)

        Dim lRegistro As Int16
        Dim lDSItensNFe As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C185"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [CST COFINS], CFOP, ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_ITEM, ")
            lSbSQL.Append("SUM([Valor Desconto]) AS VL_DESC, ")
            lSbSQL.Append("SUM([Valor BC COFINS]) AS VL_BC_COFINS, ")
            ' As in C181, MAX takes the highest COFINS rate of a group while the amounts are
            ' summed.
            lSbSQL.Append("MAX([Aliquota COFINS]) AS ALIQ_COFINS, ")
            lSbSQL.Append("SUM([Quantidade BC COFINS]) AS QUANT_BC_COFINS, ")
            lSbSQL.Append("SUM([Valor COFINS]) AS VL_COFINS")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Produto] = " & pCodigoProduto.ToString)
            lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("01", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("1B", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("04", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("55", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append("   AND CFOP NOT IN ( " & gFuncoesDiversas.PreparaTexto("5929", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("6929", gFuncoesDiversas.bdEnumAzure) & " )")
            lSbSQL.Append(" GROUP BY [CST COFINS], CFOP")
            lSbSQL.Append(" ORDER BY [CST COFINS], CFOP")
            lDSItensNFe = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDSItensNFe.Count > 0 Then

                For lRegistro = 0 To lDSItensNFe.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C185|")
                    ' Zero-padded to two digits, as the PIS CST in C181.
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("CST COFINS"), "00"))
                    lLinha.Append("|")
                    lLinha.Append(lDSItensNFe(lRegistro)("CFOP"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_ITEM"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_DESC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_BC_COFINS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("ALIQ_COFINS"), "##0.00"))
                    lLinha.Append("|")
                    ' Two empty fields between the rate and VL_COFINS, matching the C181 layout.
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSItensNFe(lRegistro)("VL_COFINS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC185 += 1
                Next
            End If

            lDSItensNFe.Dispose()

        Catch ex As Exception
            ' Only this call ends early; control returns to GeraRegistroC180's loop for the next
            ' product.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC185 Erro ao gerar registro C185.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Reports whether one output document, identified by emission date, model, series, number and
    ''' participant, carries CFOP 5929 or 6929. Only the first item row returned decides, since both
    ''' branches leave the loop at once; no rows or an error leave the result False.
    ''' </summary>
    Private Function NFeSaidaPorCupom(ByVal pEmpresa As Int16, ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Int32) As Boolean

        Dim lRegistro As Int16
        Dim lDSCabecalho As New DataView

        ' Default result covers the no-rows and error paths.
        NFeSaidaPorCupom = False

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT CFOP")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If
            ' Matches a single emission day exactly, unlike the period bounds of the C180 queries.
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lDSCabecalho = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDSCabecalho.Count > 0 Then
                For lRegistro = 0 To lDSCabecalho.Count - 1
                    ' Or evaluates both comparisons; the CFOP is compared against the text values
                    ' 5929 and 6929.
                    If lDSCabecalho(lRegistro)("CFOP") = "5929" Or lDSCabecalho(lRegistro)("CFOP") = "6929" Then
                        NFeSaidaPorCupom = True
                        Exit For
                    Else
                        NFeSaidaPorCupom = False
                        Exit For
                    End If
                Next
            End If

            lDSCabecalho.Dispose()

        Catch ex As Exception
            ' Besides returning False, an error here also flags the whole file generation as
            ' failed.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".NFeSaidaPorCupom Erro não identificado.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Writes one C300 summary line per model and series for model 02 output documents of the
    ''' single day pData, read from the invoice header table rather than the item table.
    ''' </summary>
    Private Sub oldGeraRegistroC300(ByVal pData As Date)

        Dim lRegistro As Int16
        Dim lDSResumoDiario As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C300 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            ' MIN and MAX of Numero give the first and last document number of the day for each
            ' series, alongside summed document, PIS and COFINS values.
            lSbSQL.Append("SELECT [Codigo do Modelo], Serie, MIN(Numero) AS [Numero Inicial], MAX(Numero) AS [Numero Final], ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_DOC, SUM([Valor PIS]) AS VL_PIS, SUM([Valor COFINS]) AS VL_COFINS ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' Filters on gEmpresaAzure directly, with no company-78 merge and no company
            ' parameter, and on [Data da Entrada ou Saida] rather than the emission date.
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure)
            lSbSQL.Append("   AND [Data da Entrada ou Saida] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [Codigo do Modelo], Serie")
            lSbSQL.Append(" ORDER BY [Codigo do Modelo], Serie")
            lDSResumoDiario = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            If lDSResumoDiario.Count > 0 Then
                For lRegistro = 0 To lDSResumoDiario.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|C300|")
                    lLinha.Append(lDSResumoDiario(lRegistro)("Codigo do Modelo"))
                    lLinha.Append("|")
                    lLinha.Append(lDSResumoDiario(lRegistro)("Serie"))
                    lLinha.Append("|")
                    ' Second separator leaves an empty field between the series and the first
                    ' number.
                    lLinha.Append("|")
                    lLinha.Append(lDSResumoDiario(lRegistro)("Numero Inicial"))
                    lLinha.Append("|")
                    lLinha.Append(lDSResumoDiario(lRegistro)("Numero Final"))
                    lLinha.Append("|")
                    ' The date field is the single summarised day in ddMMyyyy form, repeated on
                    ' every line of the call.
                    lLinha.Append(Format(pData, "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSResumoDiario(lRegistro)("VL_DOC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSResumoDiario(lRegistro)("VL_PIS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDSResumoDiario(lRegistro)("VL_COFINS"), "#########0.00"))
                    lLinha.Append("|")
                    ' Closes the line with a final empty field after VL_COFINS.
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC300 += 1
                Next
            End If

            lDSResumoDiario.Dispose()

        Catch ex As Exception
            ' Errors leave this day's remaining series unwritten and flag the file as incomplete.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC300 Erro ao gerar registro C300.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
        End Try

    End Sub

End Class
