' Writes the C310, C320, C321, C370 and C390 lines of the pipe-delimited output file from the note
' header and item tables, filtered by company, date, model "02" and output notes. Each generator
' shows progress on the form, rebuilds SQL in the shared lSbSQL builder, loads rows through
' gConexaoAzure.MontaDS, and formats each row into the shared lLinha buffer. It then writes that
' line to lArquivoGravacao and increments lTotalBlocoC plus its own per-record counter. The writer
' must already be open before any generator runs. C320 and C390 also add ICMS into lVlTotDebitos,
' and any failure sets lErroGerarArquivo, logs the SQL and returns without rethrowing.
Imports System.Text
Imports System.IO
Imports BrabeRio

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form


#Region "Campos"

#End Region

#Region "Geração do Registro C310"

    ''' <summary>
    ''' Writes one C310 line per matching header row, carrying only the note number; for example,
    ''' Numero 123 becomes |C310|123|. Rows are selected by company, exact entry or exit date,
    ''' output flag, Cancelada true and model 02, in number order.
    ''' </summary>
    Private Sub oldGeraRegistroC310(ByVal pData As Date)

        Dim x As Int16
        Dim lDataViewNF As New DataView

        ' Updating the label and calling DoEvents lets the form repaint during a long run. It also
        ' lets other queued UI events run before the query starts.
        lblMensagem.Text = "Aguarde... Gerando Registro C310 (" & Format(pData, "dd/MM/yyyy") & ")"
        System.Windows.Forms.Application.DoEvents()

        Try

            ' The builder is shared by every generator, so it is cleared before use. The catch
            ' block logs its text, so a failure records this method's SQL.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Numero ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' Values are spliced into the SQL text through PreparaData, PreparaBooleano and
            ' PreparaTexto, each given bdEnumAzure to choose the literal format.
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure)
            lSbSQL.Append("   AND [Data da Entrada ou Saida] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" ORDER BY Numero")


            ' Only the first table of the returned dataset is read; its DefaultView keeps the
            ' ORDER BY sequence for the loop.
            lDataViewNF = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            If lDataViewNF.Count > 0 Then

                For x = 0 To lDataViewNF.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C310|")
                    lLinha.Append(lDataViewNF(x).Item("Numero"))
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    ' Each written line increments the block C total and this record's counter,
                    ' keeping both equal to the lines actually written.
                    lTotalBlocoC += 1
                    lTotalC310 += 1

                Next x

            End If

            lDataViewNF.Dispose()


        Catch ex As Exception

            ' The exception is swallowed after raising the flag and logging Err.Description with
            ' the SQL. Lines written before the failure remain in the file.
            lErroGerarArquivo = True

            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC310 Erro ao gerar registro C310.", Err.Description, "lSbSQ=" & lSbSQL.ToString())

        End Try

    End Sub

#End Region

#Region "Geração do Registro C320"

    ''' <summary>
    ''' Writes one C320 line per group of non-cancelled output items of model 02 issued on pData,
    ''' grouped by CST, CFOP and ICMS rate. Each group carries summed operation, base and ICMS
    ''' values, and qualifying ICMS is added to lVlTotDebitos.
    ''' </summary>
    Private Sub oldGeraRegistroC320(ByVal pData As Date)

        Dim x As Int16
        Dim lDataViewNF As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C320 (" & Format(pData, "dd/MM/yyyy") & ")"
        System.Windows.Forms.Application.DoEvents()

        Try

            lSbSQL.Clear()

            lSbSQL.Append("SELECT [CST do ICMS], CFOP, [Aliquota ICMS], ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM(0) AS VL_RED_BC")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [CST do ICMS], CFOP, [Aliquota ICMS]")
            lSbSQL.Append(" ORDER BY [CST do ICMS], CFOP, [Aliquota ICMS]")

            lDataViewNF = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDataViewNF.Count > 0 Then

                For x = 0 To lDataViewNF.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C320|")
                    lLinha.Append(lDataViewNF(x).Item("CST do ICMS"))
                    lLinha.Append("|")
                    lLinha.Append(lDataViewNF(x).Item("CFOP"))
                    lLinha.Append("|")
                    ' The rate uses at least one integer digit and three decimals, with the
                    ' current culture's separator; for example, 18 becomes 18.000.
                    lLinha.Append(Format(lDataViewNF(x).Item("Aliquota ICMS"), "#########0.000"))
                    lLinha.Append("|")

                    Dim lVL_ICMS_ST As Decimal = 0
                    Dim lVL_IPI As Decimal = 0

                    ' ST and IPI are held at zero, so this field equals the summed Valor Total;
                    ' for example, 150.5 is written as 150.50.
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_OPR") + lVL_ICMS_ST + lVL_IPI, "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_BC_ICMS"), "#########0.00"))

                    lLinha.Append("|")

                    ' ICMS counts as a debit when the CFOP starts with 5 or 6, or equals 1605,
                    ' except for 5605. For example, 5102 and 1605 are added, while 5605 and 1102
                    ' are not.
                    If Mid$(CStr(lDataViewNF(x).Item("CFOP")), 1, 1) = "5" Or Mid$(CStr(lDataViewNF(x).Item("CFOP")), 1, 1) = "6" Or lDataViewNF(x).Item("CFOP") = "1605" Then
                        If lDataViewNF(x).Item("CFOP") <> "5605" Then
                            lVlTotDebitos += lDataViewNF(x).Item("VL_ICMS")
                        End If
                    End If

                    lLinha.Append(Format(lDataViewNF(x).Item("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")

                    Dim lVL_ICMS_RET As Decimal = 0

                    ' VL_RED_BC comes from SUM(0) and the retained amount is zero, so this field
                    ' is 0.00 for every group.
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_RED_BC") + lVL_ICMS_RET, "#########0.00"))
                    lLinha.Append("|")
                    ' The extra pipe closes one more field and leaves it empty at the end of the
                    ' line.
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC320 += 1

                Next x

            End If

            lDataViewNF.Dispose()

        Catch ex As Exception

            lErroGerarArquivo = True

            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC320 Erro ao gerar registro C320.", Err.Description, "lSbSQ=" & lSbSQL.ToString())

        End Try

    End Sub

#End Region

#Region "Geração do Registro C321"

    ''' <summary>
    ''' Writes one C321 line per product across non-cancelled output items of model 02 issued on
    ''' pData. Each line holds the product's summed quantity, item value, discount, ICMS base, ICMS,
    ''' PIS and COFINS, in product-code order.
    ''' </summary>
    Private Sub oldGeraRegistroC321(ByVal pData As Date)

        Dim x As Int16
        Dim lDataViewNF As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C321 (" & Format(pData, "dd/MM/yyyy") & ")"
        System.Windows.Forms.Application.DoEvents()

        Try

            lSbSQL.Clear()

            lSbSQL.Append("SELECT [Codigo do Produto], ")
            lSbSQL.Append("SUM(Quantidade) AS QTD, ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_ITEM, ")
            lSbSQL.Append("SUM([Valor Desconto]) AS VL_DESC, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor PIS]) AS VL_PIS, ")
            lSbSQL.Append("SUM([Valor COFINS]) AS VL_COFINS ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [Codigo do Produto]")
            lSbSQL.Append(" ORDER BY [Codigo do Produto]")

            lDataViewNF = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDataViewNF.Count > 0 Then

                For x = 0 To lDataViewNF.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C321|")
                    lLinha.Append(lDataViewNF(x).Item("Codigo do Produto"))
                    lLinha.Append("|")
                    ' Quantity is written with three decimals; for example, 2.5 becomes 2.500.
                    lLinha.Append(Format(lDataViewNF(x).Item("QTD"), "#########0.000"))
                    lLinha.Append("|")

                    ' The product code is converted with CShort before the lookup. A code that
                    ' cannot convert throws and ends the method through the catch block. A
                    ' successful lookup supplies lProduto.Unidade for the unit field.
                    If lProduto.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, CShort(lDataViewNF(x).Item("Codigo do Produto"))) Then
                        lLinha.Append(lProduto.Unidade)
                        lLinha.Append("|")
                    Else
                        ' When no product is found, the marker still ends with a pipe, so the
                        ' later value fields keep their column positions.
                        lLinha.Append("**ERRO**|")
                    End If

                    lLinha.Append(Format(lDataViewNF(x).Item("VL_ITEM"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_DESC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_PIS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataViewNF(x).Item("VL_COFINS"), "#########0.00"))
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC321 += 1

                Next x

            End If

            lDataViewNF.Dispose()

        Catch ex As Exception

            lErroGerarArquivo = True

            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC321 Erro ao gerar registro C321.", Err.Description, "lSbSQ=" & lSbSQL.ToString())

        End Try

    End Sub

#End Region

#Region "Geração do Registro C350 - NOTAL FISCAL DE VENDA A CONSUMIDOR"

    Private Sub GeraRegistroC350(ByVal pEmpresa As Int16, ByVal pData As Date)

        Dim x As Int16
        Dim lDataView As New DataView
        Dim lTeveCupom As Boolean
        Dim lCFOP As Int16

        Try


        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Geração do Registro C370"

    ''' <summary>
    ''' Writes one C370 line per item of a single note, identified by company, date, model, series,
    ''' number and participant passed by the caller. Lines come out in ascending Ordem, each with
    ''' product, quantity, unit, total and discount.
    ''' </summary>
    Private Sub GeraRegistroC370(ByVal pEmpresa As Int16, ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)

        Dim x As Int16
        Dim lDataView As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C370 (" & Format(pData, "dd/MM/yyyy") & ")"
        System.Windows.Forms.Application.DoEvents()

        Try

            lSbSQL.Clear()

            lSbSQL.Append("SELECT Ordem, [Codigo do Produto], Quantidade, [Valor Total], [Valor Desconto] ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            ' Together with the earlier model filter, rows match only when pCodigoModelo is "02";
            ' any other model yields no lines.
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" ORDER BY Ordem")

            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDataView.Count > 0 Then

                For x = 0 To lDataView.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C370|")
                    lLinha.Append(lDataView(x).Item("Ordem"))
                    lLinha.Append("|")
                    lLinha.Append(lDataView(x).Item("Codigo do Produto"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(x).Item("Quantidade"), "#########0.000"))
                    lLinha.Append("|")

                    ' The unit lookup works as in C321. An unknown product writes the **ERRO**
                    ' marker in place of the unit, and the remaining fields are unchanged.
                    If lProduto.LocalizarCodigo(pEmpresa, CShort(lDataView(x).Item("Codigo do Produto"))) Then
                        lLinha.Append(lProduto.Unidade)
                        lLinha.Append("|")
                    Else
                        lLinha.Append("**ERRO**|")
                    End If

                    lLinha.Append(Format(lDataView(x).Item("Valor Total"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(x).Item("Valor Desconto"), "#########0.00"))
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC370 += 1

                Next x

            End If

            lDataView.Dispose()

        Catch ex As Exception

            lErroGerarArquivo = True

            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC370 Erro ao gerar registro C370.", Err.Description, "lSbSQ=" & lSbSQL.ToString())

        End Try

    End Sub

#End Region

#Region "Geração do Registro C390"

    ''' <summary>
    ''' Builds the same CST, CFOP and rate grouping and debit accumulation as C320, writing C390
    ''' lines with two differences. The CST is padded to three digits, and the rate is left empty
    ''' when it is not positive.
    ''' </summary>
    Private Sub GeraRegistroC390(ByVal pEmpresa As Int16, ByVal pData As Date)

        Dim x As Int16
        Dim lDataView As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C390"
        System.Windows.Forms.Application.DoEvents()

        Try

            lSbSQL.Clear()

            lSbSQL.Append("SELECT [CST do ICMS], CFOP, [Aliquota ICMS], ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM(0) AS VL_RED_BC")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [CST do ICMS], CFOP, [Aliquota ICMS]")
            lSbSQL.Append(" ORDER BY [CST do ICMS], CFOP, [Aliquota ICMS]")

            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDataView.Count > 0 Then

                For x = 0 To lDataView.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|C390|")
                    ' A numeric CST is padded to three digits; for example, 60 becomes 060 and 0
                    ' becomes 000.
                    lLinha.Append(Format(lDataView(x).Item("CST do ICMS"), "000"))
                    lLinha.Append("|")
                    lLinha.Append(lDataView(x).Item("CFOP"))
                    lLinha.Append("|")

                    ' A zero rate writes nothing here, and the pipe below still closes the field.
                    ' A 0% group therefore shows an empty field, as in |5102||.
                    If lDataView(x).Item("Aliquota ICMS") > 0 Then
                        lLinha.Append(Format(lDataView(x).Item("Aliquota ICMS"), "#########0.000"))
                    End If
                    lLinha.Append("|")

                    Dim lVL_ICMS_ST As Decimal = 0
                    Dim lVL_IPI As Decimal = 0

                    lLinha.Append(Format(lDataView(x).Item("VL_OPR") + lVL_ICMS_ST + lVL_IPI, "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(x).Item("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")

                    ' The debit rule matches C320: CFOPs starting with 5 or 6, plus 1605, add
                    ' their ICMS to lVlTotDebitos, except 5605.
                    If Mid$(CStr(lDataView(x).Item("CFOP")), 1, 1) = "5" Or Mid$(CStr(lDataView(x).Item("CFOP")), 1, 1) = "6" Or lDataView(x).Item("CFOP") = "1605" Then
                        If lDataView(x).Item("CFOP") <> "5605" Then
                            lVlTotDebitos += lDataView(x).Item("VL_ICMS")
                        End If
                    End If

                    lLinha.Append(Format(lDataView(x).Item("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")

                    Dim lVL_ICMS_RET As Decimal = 0

                    lLinha.Append(Format(lDataView(x).Item("VL_RED_BC") + lVL_ICMS_RET, "#########0.00"))
                    lLinha.Append("|")
                    ' This second pipe leaves the last field of the line empty.
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC390 += 1

                Next x

            End If

            lDataView.Dispose()

        Catch ex As Exception

            lErroGerarArquivo = True

            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC390 Erro ao gerar registro C390.", Err.Description, "lSbSQ=" & lSbSQL.ToString())

        End Try

    End Sub

#End Region

End Class
