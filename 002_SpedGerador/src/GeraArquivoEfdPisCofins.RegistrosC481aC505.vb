' Writes the C481, C485, C500, C501 and C505 lines of the PIS/COFINS file from data sets already
' loaded on the form. Each line is pipe-delimited, built in the shared lLinha buffer and then
' written through lArquivoGravacao. C481 and C485 filter the same ECF summary view by company, ECF
' and date, and emit one PIS line and one COFINS line per matching row. For certain CST codes they
' also add debit bases and values to class-level totals. C500 filters the utility-document view
' and, for each row, writes its C500 line followed by a C501 and a C505 line taken from that same
' filtered row. Every written line increments lTotalBlocoC and a per-record counter, and any
' exception sets lErroGerarArquivo and is logged with the current filter text in lSbSQL.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Math

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    'Essa variável define se deve ser verificado erro ao gerar o arquivo

    Private Sub GeraRegistroC481(ByVal pEmpresa As Int16, ByVal pEcfNumero As Int16, ByVal pData As Date)

        Dim lNum As Int16
        Dim lDV As DataView
        Dim lValorTotalPis As Decimal
        Dim lBasePis As Decimal
        Dim lDVCancelados As DataView


        ' The form-level DefaultView is filtered in place, so its RowFilter stays set after this
        ' method returns; C485 later reapplies an identical filter on this same view.
        lDV = lDsCupomFiscalResumoC481.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro C481 ( ECF:" + pEcfNumero.ToString + " )"
        ' DoEvents lets the label repaint while the generation runs on the UI thread.
        Application.DoEvents()

        Try
            'Buscar os Produtos do Cupom Fiscal
            lSbSQL.Clear()
            ' When gEmpresaAzure is 77 and the date in txtDataInicial falls in 2013, the filter
            ' matches a company range from pEmpresa up to 78 instead of the single company; CDate
            ' throws if that text is not a date, which lands in the Catch.
            If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
                lSbSQL.Append("Empresa >= ")
                lSbSQL.Append(pEmpresa.ToString)
                lSbSQL.Append(" AND Empresa <= 78")
            Else
                lSbSQL.Append("Empresa = ")
                lSbSQL.Append(pEmpresa.ToString)
            End If
            lSbSQL.Append(" AND [Codigo da ECF] = ")
            lSbSQL.Append(pEcfNumero.ToString)
            lSbSQL.Append(" AND Data = ")
            ' PreparaData turns the date into a literal for the filter expression, so only summary
            ' rows of that single day match.
            lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lDV.RowFilter = lSbSQL.ToString

            ' With no matching rows nothing is written and no counter or debit total changes.
            If lDV.Count > 0 Then

                For lNum = 0 To CInt(lDV.Count - 1)

                    ' lLinha is shared by every record method, so it is cleared before each line
                    ' to keep text from the previous line out.
                    lLinha.Clear()
                    lLinha.Append("|C481|")
                    lLinha.Append(lDV(lNum)("CST PIS"))
                    lLinha.Append("|")
                    'PIS/COFINS de produtos normais / limitação de pis / isento
                    'Valor total do cupom somente dos produtos sem PIS/COFINS ou PIS/COFINS 5% + PIS/COFINS Isento / não incidente

                    'Verificar se os extratos estão cancelados
                    lSbSQL.Clear()
                    If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
                        lSbSQL.Append("Empresa >= ")
                        lSbSQL.Append(lDV(lNum)("Empresa").ToString)
                        lSbSQL.Append(" AND Empresa <= 78")
                    Else
                        lSbSQL.Append("Empresa = ")
                        lSbSQL.Append(lDV(lNum)("Empresa").ToString)
                    End If
                    lSbSQL.Append(" AND [Codigo da ECF] = ")
                    lSbSQL.Append(lDV(lNum)("Codigo da Ecf").ToString)
                    lSbSQL.Append(" AND Data = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaData(CDate(lDV(lNum)("Data")), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Codigo do Produto] = ")
                    lSbSQL.Append(lDV(lNum)("Codigo do Produto").ToString)
                    lSbSQL.Append(" AND [CST PIS] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(CStr(lDV(lNum)("CST PIS")), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [CST COFINS] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(CStr(lDV(lNum)("CST COFINS")), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Aliquota PIS] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(CStr(lDV(lNum)("Aliquota PIS")), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Aliquota COFINS] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(CStr(lDV(lNum)("Aliquota COFINS")), gFuncoesDiversas.bdEnumAzure))
                    lDVCancelados = lDsCupomFiscalResumoCanceladoC481.Tables(0).DefaultView
                    lDVCancelados.RowFilter = lSbSQL.ToString

                    'Campo 04 VL_ITEM
                    lValorTotalPis = CDec(lDV(lNum)("Total") - lDV(lNum)("TotalDesconto"))
                    ' VL_ITEM is Total minus TotalDesconto, printed as 0.00 when the discount
                    ' exceeds the total; e.g. Total 50.00 and TotalDesconto 60.00 give -10.00,
                    ' which prints 0.00.
                    If lValorTotalPis < 0 Then
                        lLinha.Append(Format(0, "#########0.00"))
                    Else
                        'Retirar os descontos
                        lLinha.Append(Format(lValorTotalPis, "#########0.00"))
                    End If
                    lLinha.Append("|")
                    'Campo 05 VL_BC_PIS
                    If lDV(lNum)("TotalPis") > lDV(lNum)("TotalDesconto") Then
                        ' The discount comes off the PIS base only when it is smaller than
                        ' TotalPis; e.g. TotalPis 10.00 with TotalDesconto 15.00 keeps a base of
                        ' 10.00 rather than going negative.
                        lBasePis = CDec(lDV(lNum)("TotalPis") - lDV(lNum)("TotalDesconto"))
                    Else
                        lBasePis = CDec(lDV(lNum)("TotalPis"))
                    End If
                    lLinha.Append(Format(lBasePis, "#########0.00"))
                    lLinha.Append("|")
                    'Campo 06 ALIQ_PIS
                    lLinha.Append(Format(lDV(lNum)("Aliquota PIS"), "##0.00"))
                    lLinha.Append("|")
                    'Campo 07 QUANT_BC_PIS
                    lLinha.Append("|")
                    'Campo 08 ALIQ_PIS
                    lLinha.Append("|")

                    'Campo 09 VL_PIS e campo 10 ou 11 - (COD_CTA
                    If lDV(lNum)("Aliquota PIS") > 0 And lDV(lNum)("TotalPis") > 0 Then
                        ' VL_PIS is the field 05 base * rate / 100, rounded to 2 places.
                        ' For example, 200.00 - 20.00 = 180.00, and 180.00 * 1.65 / 100 = 2.97.
                        lValorTotalPis = CDec(Math.Round((lBasePis * lDV(lNum)("Aliquota PIS")) / 100, 2))
                        lLinha.Append(Format(lValorTotalPis, "#########0.00"))

                        ' Only CST 01, 02, 31, 32, 51 and 52 feed lBcDebitoPis and
                        ' lVlTotDebitoPis; other CSTs still print the computed VL_PIS but stay out
                        ' of these class-level totals, which this method only adds to.
                        If lDV(lNum)("CST PIS") = "01" Or lDV(lNum)("CST PIS") = "02" Or lDV(lNum)("CST PIS") = "31" Or lDV(lNum)("CST PIS") = "32" Or lDV(lNum)("CST PIS") = "51" Or lDV(lNum)("CST PIS") = "52" Then
                            ' The base added here is the same base printed in field 05.
                            lBcDebitoPis += lBasePis
                            lVlTotDebitoPis += lValorTotalPis
                        End If
                    Else
                        ' Rows without a positive rate or a positive TotalPis print VL_PIS as 0.00
                        ' and add nothing to the debit totals.
                        lLinha.Append(Format(0, "#########0.00"))
                    End If
                    lLinha.Append("|")

                    'CAMPO 12 COD_ITEM
                    lLinha.Append(Format(lDV(lNum)("Codigo do Produto"), "####0"))
                    lLinha.Append("|")
                    'CAMPO 13 COD_CTA
                    lLinha.Append("|")

                    ' Each finished line raises both the block C counter and the C481 counter by
                    ' one.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoC += 1
                    lTotalC481 += 1
                Next
            End If

        Catch
            ' Lines already written before the failure stay in the output; the flag marks the run
            ' as failed and the log keeps the last filter text built.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroC481 Erro ao gerar registro C481.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors GeraRegistroC481 for COFINS. It reads the same summary view with the same filter, so
    ''' it emits one C485 line for each row that got a C481 line.
    ''' </summary>
    Private Sub GeraRegistroC485(ByVal pEmpresa As Int16, ByVal pEcfNumero As Int16, ByVal pData As Date)

        Dim lNum As Int16
        Dim lDV As DataView
        Dim lValTotalCofins, lTotalCofins As Decimal
        Dim lBaseCofins As Decimal

        lDV = lDsCupomFiscalResumoC481.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro C485 ( ECF:" + pEcfNumero.ToString + " )"
        Application.DoEvents()

        Try

            'Buscar os Produtos do Cupom Fiscal
            lSbSQL.Clear()
            If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
                lSbSQL.Append("Empresa >= ")
                lSbSQL.Append(pEmpresa.ToString)
                lSbSQL.Append(" AND Empresa <= 78")
            Else
                lSbSQL.Append("Empresa = ")
                lSbSQL.Append(pEmpresa.ToString)
            End If
            lSbSQL.Append(" AND [Codigo da ECF] = ")
            lSbSQL.Append(pEcfNumero.ToString)
            lSbSQL.Append(" AND Data = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lDV.RowFilter = lSbSQL.ToString

            If lDV.Count > 0 Then

                For lNum = 0 To CInt(lDV.Count - 1)

                    lLinha.Clear()
                    lLinha.Append("|C485|")
                    'CST_COFINS
                    lLinha.Append(lDV(lNum)("CST COFINS"))
                    lLinha.Append("|")
                    'VL_ITEM

                    lTotalCofins = CDec(Math.Round(lDV(lNum)("Total") - lDV(lNum)("TotalDesconto"), 2))
                    ' The item value is rounded to two places and clamped at zero before
                    ' formatting, giving the same printed VL_ITEM as C481; e.g. Total 30.00 with
                    ' TotalDesconto 35.00 prints 0.00.
                    If lTotalCofins < 0 Then lTotalCofins = 0
                    lLinha.Append(Format(lTotalCofins, "#########0.00"))
                    lLinha.Append("|")
                    'VL_BC_COFINS
                    If lDV(lNum)("TotalCofins") > lDV(lNum)("TotalDesconto") Then
                        ' Same base rule as PIS: the discount comes off only when TotalCofins
                        ' exceeds it.
                        lBaseCofins = CDec(lDV(lNum)("TotalCofins") - lDV(lNum)("TotalDesconto"))
                    Else
                        lBaseCofins = CDec(lDV(lNum)("TotalCofins"))
                    End If
                    lLinha.Append(Format(lBaseCofins, "#########0.00"))

                    lLinha.Append("|")
                    'ALIQ_COFINS
                    lLinha.Append(Format(lDV(lNum)("Aliquota COFINS"), "##0.00"))
                    lLinha.Append("|")
                    'QUANT_BC_COFINS
                    lLinha.Append("|")
                    'ALIQ_COFINS_QUANT
                    lLinha.Append("|")

                    'Campo 11 VL_COFINS e campo 12 ou 13 - (COD_CTA
                    If lDV(lNum)("Aliquota COFINS") > 0 And lDV(lNum)("TotalCofins") > 0 Then
                        ' VL_COFINS is the field base times the rate over 100, rounded to 2
                        ' places; e.g. a base of 180.00 at 7.60 gives 13.68.
                        lValTotalCofins = CDec(Math.Round((lBaseCofins * lDV(lNum)("Aliquota COFINS")) / 100, 2))
                        lLinha.Append(Format(lValTotalCofins, "#########0.00"))
                        ' The same six CST codes as in C481 decide whether the base and value join
                        ' lBcDebitoCofins and lVlTotDebitoCofins.
                        If lDV(lNum)("CST COFINS") = "01" Or lDV(lNum)("CST COFINS") = "02" Or lDV(lNum)("CST COFINS") = "31" Or lDV(lNum)("CST COFINS") = "32" Or lDV(lNum)("CST COFINS") = "51" Or lDV(lNum)("CST COFINS") = "52" Then
                            lBcDebitoCofins += lBaseCofins
                            lVlTotDebitoCofins += lValTotalCofins
                        End If
                    Else
                        lLinha.Append(Format(0, "#########0.00"))
                    End If
                    lLinha.Append("|")

                    'CAMPO 13 COD_ITEM
                    lLinha.Append(Format(lDV(lNum)("Codigo do Produto"), "####0"))
                    lLinha.Append("|")
                    'CAMPO 14 COD_CTA
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    ' The C485 counter advances in step with C481 when both run over the same
                    ' filtered view.
                    lTotalC485 += 1
                Next
            End If

        Catch
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroC485 Erro ao gerar registro C485.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try

    End Sub

    Private Sub GeraRegistroC490(ByVal pEmpresa As Int16)

        Dim lNum As Int16
        Dim lDV As DataView



        lDV = New DataView


        lLinha.Clear()
        lLinha.Append("|C490|")
        lLinha.Append(Format(CDate(txtDataInicial.Text), "ddMMyyyy"))
        lLinha.Append("|")
        lLinha.Append(Format(CDate(txtDataFinal.Text), "ddMMyyyy"))
        lLinha.Append("|")
        lLinha.Append(lDV(lNum)("Codigo do Modelo"))
        lLinha.Append("|")

    End Sub

    ''' <summary>
    ''' Writes one C500 line per utility document of model 06, 28 or 29, each immediately followed
    ''' by its C501 and C505 lines; pData only appears in the progress message, so the view is not
    ''' filtered by date here.
    ''' </summary>
    Private Sub GeraRegistroC500(ByVal pData As Date)

        Dim lNum As Int16
        Dim lDV As DataView

        lDV = lDsAguaEnergiaTelefone.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro C500 (" + Format(pData, "dd/MM/yyyy") + ")"
        Application.DoEvents()


        Try

            lSbSQL.Clear()
            lSbSQL.Append("[Codigo do Modelo] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" OR [Codigo do Modelo] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto("28", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" OR [Codigo do Modelo] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure))
            ' C501 and C505 read this same DefaultView by position, so they depend on this filter
            ' still being in place when they run.
            lDV.RowFilter = lSbSQL.ToString

            If lDV.Count > 0 Then

                For lNum = 0 To CInt(lDV.Count - 1)

                    lLinha.Clear()
                    lLinha.Append("|C500|")
                    lLinha.Append(lDV(lNum)("Codigo do Participante"))
                    lLinha.Append("|")
                    lLinha.Append(lDV(lNum)("Codigo do Modelo"))
                    lLinha.Append("|")
                    ' The document situation is always written as 00.
                    lLinha.Append("00")
                    'SITUAÇÃO DO DOCUMENTO
                    'SERIE
                    lLinha.Append("|")
                    lLinha.Append(lDV(lNum)("Serie"))
                    lLinha.Append("|")
                    'SUBSERIE
                    lLinha.Append("|")
                    'NUMERO
                    lLinha.Append(lDV(lNum)("Numero"))
                    lLinha.Append("|")
                    'DATA EMISSAO
                    lLinha.Append(Format(lDV(lNum)("Data da Emissao"), "ddMMyyyy"))
                    ' Both the emission date and the entry/exit date that follows come from Data
                    ' da Emissao.
                    lLinha.Append("|")
                    'DATA ENTRADA OU SAIDA
                    lLinha.Append(Format(lDV(lNum)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    'VALOR TOTAL
                    lLinha.Append(Format(lDV(lNum)("Valor Total"), "#########0.00"))
                    lLinha.Append("|")
                    'VALOR DESCONTO
                    lLinha.Append("|")
                    'VALOR DESPESA ACESSORIA
                    lLinha.Append("|")
                    'VALOR DO ICMS
                    lLinha.Append("|")
                    'VALOR DA ICMS SUBSTITUIÇÃO TRIBUTÁRIA
                    lLinha.Append("|")
                    'CHAVE DO NFE

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC500 += 1

                    ' lNum is the position in the filtered view, so C501 and C505 describe the
                    ' document row just written; they write their own lines and raise their own
                    ' counters.
                    GeraRegistroC501(lNum)
                    GeraRegistroC505(lNum)
                Next
            End If

            lDV.Dispose()

        Catch
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroC500 Erro ao gerar registro C500.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the PIS item line for the document at position pNum of the filtered utility view,
    ''' using CST 99, the full Valor Total as both item value and base, and a fixed rate of 1.65;
    ''' e.g. Valor Total 100.00 gives a VL_PIS of 1.65.
    ''' </summary>
    Private Sub GeraRegistroC501(Optional ByVal pNum As Int16 = 0)

        Dim lNum As Int16
        Dim lDV As DataView

        lNum = pNum
        lDV = lDsAguaEnergiaTelefone.Tables(0).DefaultView


        Try

            lLinha.Clear()
            lLinha.Append("|C501")
            'CSTPIS
            lLinha.Append("|99")
            'VLITEM
            lLinha.Append("|")
            lLinha.Append(Format(lDV(lNum)("Valor Total"), "#########0.00"))
            lLinha.Append("|")
            ' The fixed 04 fills the field between the item value and the PIS base.
            lLinha.Append("04")
            lLinha.Append("|")
            'vl bc pis
            lLinha.Append(Format(lDV(lNum)("Valor Total"), "#########0.00"))
            lLinha.Append("|")
            'aliq pis
            lLinha.Append("1,65")
            lLinha.Append("|")
            'vl pis
            lLinha.Append(Format(lDV(lNum)("Valor Total") * 0.0165, "#########0.00"))
            lLinha.Append("|")
            'COD_CTA
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBlocoC += 1
            lTotalC501 += 1


        Catch
            lErroGerarArquivo = True
            ' No filter is built here, so the logged lSbSQL is whatever GeraRegistroC500 left in
            ' the buffer.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroC501 Erro ao gerar registro C501.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Same layout as C501 for COFINS, with CST 99 and a fixed 7.60 rate, so Valor Total 100.00
    ''' produces a VL_COFINS of 7.60.
    ''' </summary>
    Private Sub GeraRegistroC505(Optional ByVal pNum As Int16 = 0)

        Dim lNum As Int16
        Dim lDV As DataView

        lNum = pNum
        lDV = lDsAguaEnergiaTelefone.Tables(0).DefaultView

        Try


            lLinha.Clear()
            lLinha.Append("|C505")
            'CSTCOFINS
            lLinha.Append("|99")
            'VLITEM
            lLinha.Append("|")
            lLinha.Append(Format(lDV(lNum)("Valor Total"), "#########0.00"))
            lLinha.Append("|")
            ' As in C501, a fixed 04 sits between the item value and the COFINS base.
            lLinha.Append("04")
            lLinha.Append("|")
            'vl bc cofins
            lLinha.Append(Format(lDV(lNum)("Valor Total"), "#########0.00"))
            lLinha.Append("|")
            'aliq cofins
            lLinha.Append("7,60")
            lLinha.Append("|")
            'vl cofins
            lLinha.Append(Format(lDV(lNum)("Valor Total") * 0.076, "#########0.00"))
            lLinha.Append("|")
            'cod cta
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBlocoC += 1
            lTotalC505 += 1

        Catch
            lErroGerarArquivo = True
            ' As with C501, the logged filter text is the one GeraRegistroC500 built.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroC505 Erro ao gerar registro C505.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try

    End Sub

End Class
