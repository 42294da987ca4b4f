' Writes the C400, C405 and C470 lines of the EFD PIS/COFINS text file, one pipe-delimited record
' per line. Each line is built in the shared lLinha builder and written to lArquivoGravacao, and
' the block total and the per-record counter go up by one for every line. GeraRegistroC400 first
' loads the period's non-cancelled coupon headers and two item summaries (non-cancelled and
' cancelled) into form-level datasets. It then writes one C400 per cash register that has coupons
' and calls GeraRegistroC405 for every day of the period, which in turn calls GeraRegistroC481 and
' GeraRegistroC485 per reduction Z row. GeraRegistroC470 writes the item lines of one coupon from
' the preloaded lDsCupomFiscalItem dataset; on a failure each method sets lErroGerarArquivo and
' logs the SQL builder text.
Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

#Region "C400 Equipamento ECF"
    Private Sub GeraRegistroC400(ByVal pEmpresa As Short)
        Dim lCont As Short											' Contador
        Dim lVl_DT_DOC As Date

        Dim lDv_EquipamentoEcf As New DataView

        ' DoEvents lets the form repaint the progress label during the long database reads that
        ' follow.
        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalCabecalho..."
        Application.DoEvents()

        lSbSQL.Clear()
        ' Non-cancelled coupon headers of the period, ordered by date, register and coupon number;
        ' below, this view is only used to test whether a register has any coupon.
        lSbSQL.Append("SELECT Empresa, Data, [Codigo da ECF], [Cupom Cancelado], [Numero do Cupom], [Data do Cupom], [Valor Recebido], ")
        lSbSQL.Append("[CPF CNPJ], Nome ")
        lSbSQL.Append(" FROM MovimentoCupomFiscalCabecalho")

        ' Verifica se o filtro sera pela propriedade ou um lista de empresas
        If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
            ' When the global company code is 77 and the period starts in 2013, company 78 is read
            ' together with pEmpresa; otherwise only pEmpresa is read.
            lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
        End If

        ' Both bounds are inclusive; PreparaData renders each date as a literal for the Azure
        ' database type.
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Cupom Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))

        lSbSQL.Append(" ORDER BY Data, [Codigo da ECF], [Numero do Cupom]")

        ' These three reads sit outside the Try below, so a failure here reaches the caller
        ' instead of setting lErroGerarArquivo.
        lDsCupomFiscalCabecalho = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalCabecalho")

        Dim lDv_MovimentoCupomFiscalCabecalho As DataView

        lDv_MovimentoCupomFiscalCabecalho = lDsCupomFiscalCabecalho.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem (Resumo C481)..."
        Application.DoEvents()

        lSbSQL.Clear()
        ' Sums non-cancelled items per company, register, day, product and PIS/COFINS CST and
        ' rate; fuel type is not a grouping column, so MAX picks one value per group.
        lSbSQL.Append("SELECT Empresa, [Codigo da Ecf], Data, [Codigo do Produto], MAX([Tipo de Combustivel]) AS [Tipo de Combustivel], ")
        lSbSQL.Append("[CST PIS], [CST COFINS], [Aliquota PIS], [Aliquota COFINS], ")
        lSbSQL.Append("SUM([Valor Total]) AS Total, SUM([Valor do Desconto]) AS TotalDesconto, SUM([Valor PIS]) AS TotalPis, SUM([Valor COFINS]) AS TotalCofins ")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")

        ' Verifica se o filtro sera pela propriedade ou um lista de empresas
        If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
            lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            ' Unlike the header query, the default branch filters by the company list in
            ' lEmpresas, not by pEmpresa.
            lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
        End If

        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))

        lSbSQL.Append(" GROUP BY Empresa, [Codigo da Ecf], Data, [Codigo do Produto], [CST PIS], [CST COFINS], [Aliquota PIS], [Aliquota COFINS]")
        lSbSQL.Append(" ORDER BY Empresa, [Codigo da Ecf], Data, [Codigo do Produto], [CST PIS], [CST COFINS], [Aliquota PIS], [Aliquota COFINS]")

        ' Kept in a form-level field, so the summary outlives this call.
        lDsCupomFiscalResumoC481 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem Cancelados (Resumo C481)..."
        Application.DoEvents()

        lSbSQL.Clear()
        ' Same grouping as the summary above, but only cancelled items, with Valor Total summed as
        ' TotalCancelado.
        lSbSQL.Append("SELECT Empresa, [Codigo da Ecf], Data, [Codigo do Produto], MAX([Tipo de Combustivel]) AS [Tipo de Combustivel], ")
        lSbSQL.Append("[CST PIS], [CST COFINS], [Aliquota PIS], [Aliquota COFINS], ")
        lSbSQL.Append("SUM([Valor Total]) AS TotalCancelado")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")

        ' Verifica se o filtro sera pela propriedade ou um lista de empresas
        If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
            lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa IN ( " & lEmpresas & " )")
        End If

        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))

        lSbSQL.Append(" GROUP BY Empresa, [Codigo da Ecf], Data, [Codigo do Produto], [CST PIS], [CST COFINS], [Aliquota PIS], [Aliquota COFINS]")
        lSbSQL.Append(" ORDER BY Empresa, [Codigo da Ecf], Data, [Codigo do Produto], [CST PIS], [CST COFINS], [Aliquota PIS], [Aliquota COFINS]")

        lDsCupomFiscalResumoCanceladoC481 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem")

        lblMensagem.Text = "Aguarde... Gerando Registro C400"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Empresa, [Codigo do Modelo], [Modelo do Equipamento], [Numero de Serie], [Numero do Caixa]")
            lSbSQL.Append(" FROM EquipamentoECF")

            ' Verifica se o filtro sera pela propriedade ou um lista de empresas
            If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
                ' In the 77/2013 case a period starting before October leaves out registers 4 and
                ' 5 of pEmpresa; from October on, every register of both companies is read.
                If CDate(txtDataInicial.Text).Month < 10 Then
                    lSbSQL.Append(" where ( (Empresa = " & pEmpresa.ToString)
                    lSbSQL.Append("          AND [Numero do Caixa] NOT IN (4, 5) )")
                    lSbSQL.Append("    OR Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                    lSbSQL.Append("    OR Empresa = 78 )")
                End If
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If

            ' Registers are read in cash register number order, so the C400 lines come out in that
            ' order.
            lSbSQL.Append(" ORDER BY [Numero do Caixa]")

            lDv_EquipamentoEcf = gConexaoAzure.MontaDS(lSbSQL.ToString, "EquipamentoECF").Tables(0).DefaultView

            If lDv_EquipamentoEcf.Count > 0 Then
                ' The counter is Short, so a view with more than 32,768 rows raises an overflow
                ' that the Catch logs.
                For lCont = 0 To CShort(lDv_EquipamentoEcf.Count - 1)
                    lSbSQL.Clear()
                    ' Restricts the header view to this register, e.g. Numero do Caixa 3 gives
                    ' "[Codigo da ECF] = 3"; a register with no coupon in the period gets neither
                    ' a C400 nor any C405.
                    lSbSQL.Append("[Codigo da ECF] = ")
                    lSbSQL.Append(lDv_EquipamentoEcf(lCont)("Numero do Caixa").ToString)
                    ' The filter must be applied before the C405 calls below, since they clear and
                    ' reuse lSbSQL.
                    lDv_MovimentoCupomFiscalCabecalho.RowFilter = lSbSQL.ToString
                    If lDv_MovimentoCupomFiscalCabecalho.Count > 0 Then
                        lLinha.Clear()
                        lLinha.Append("|C400|")
                        ' StringBuilder.Append(Object) writes the value's ToString, so a DBNull
                        ' column becomes an empty field between the pipes.
                        lLinha.Append(lDv_EquipamentoEcf(lCont)("Codigo do Modelo"))                    '02 COD_MOD           C   002   -
                        lLinha.Append("|")
                        lLinha.Append(lDv_EquipamentoEcf(lCont)("Modelo do Equipamento"))               '03 ECF_MOD           C   -    020
                        lLinha.Append("|")
                        lLinha.Append(lDv_EquipamentoEcf(lCont)("Numero de Serie"))                     '04 ECF_FAB           C   -    021
                        lLinha.Append("|")
                        lLinha.Append(lDv_EquipamentoEcf(lCont)("Numero do Caixa"))                     '05 ECF_CX            C   -    003
                        lLinha.Append("|")

                        ' Each record goes to the file as soon as it is built; lTotalBlocoC counts
                        ' every block C line and lTotalC400 counts this record type only.
                        lArquivoGravacao.WriteLine(lLinha.ToString)

                        lTotalBlocoC += 1
                        lTotalC400 += 1

                        ' Gera Registro C405 Reducao Z para cada dia do periodo
                        lVl_DT_DOC = CDate(txtDataInicial.Text)
                        ' Walks day by day from start to end inclusive, e.g. a three-day period
                        ' gives three C405 calls per register; the company passed on comes from
                        ' the equipment row, so company 78 registers pass 78.
                        Do While lVl_DT_DOC <= CDate(txtDataFinal.Text)
                            GeraRegistroC405(CShort(lDv_EquipamentoEcf(lCont)("Empresa")), CShort(lDv_EquipamentoEcf(lCont)("Numero do Caixa")), CDate(lVl_DT_DOC))

                            lVl_DT_DOC = lVl_DT_DOC.AddDays(1)
                        Loop
                    End If
                Next
            End If
            ' Disposal only runs on the success path; an exception skips straight to the Catch.
            lDv_EquipamentoEcf.Dispose()
            lDv_MovimentoCupomFiscalCabecalho.Dispose()
        Catch ex As Exception
            ' Any failure in the loop, including in nested calls that swallow their own errors,
            ' sets the flag; the logged lSbSQL may then hold a row filter or a nested query
            ' instead of the EquipamentoECF query.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC400 Erro ao gerar registro C400.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
        End Try
    End Sub
    ' C400 Equipamento ECF
#End Region

#Region "C405 Reducao Z"
    ''' <summary>
    ''' Writes one C405 per reduction Z row of one register and day, each followed by its C481 and
    ''' C485 records; a day with no reduction Z writes nothing.
    ''' </summary>
    Private Sub GeraRegistroC405(ByVal pEmpresa As Short, ByVal pNumeroCaixa As Short, ByVal pData As Date)
        Dim lCont As Short												' Contador

        Dim lDv_MovimentoReducaoZ As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C405 ( ECF:" & pNumeroCaixa.ToString & " " & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [ECF Numero], [Contagem de Reinicio de Operacao], [Contador de Reducoes Z], Numero, ")
            lSbSQL.Append("[Totalizador Geral Final], [Valor Contabil],")
            ' Gross value is computed in SQL, e.g. Valor Contabil 100, Cancelamento de Item 5 and
            ' Desconto 10 give VL_BRT 115.
            lSbSQL.Append("([Valor Contabil] + [Cancelamento de Item] + Desconto) AS [VL_BRT], ")
            lSbSQL.Append("[ICMS 7], [ICMS 12], [ICMS 17], ")
            lSbSQL.Append("[Substituicao Tributaria], [Isentas], [Nao Incidencia], Desconto, Acrescimo, ")
            lSbSQL.Append("[Cancelamento de Item] ")
            lSbSQL.Append(" FROM MovimentoReducaoZ")

            ' Verifica se o filtro sera pela propriedade ou um lista de empresas
            If gFuncoesDiversas.gEmpresaAzure = 77 And CDate(txtDataInicial.Text).Year = 2013 Then
                lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If

            ' The date must match exactly, one day per call from the C400 loop.
            lSbSQL.Append("   AND [ECF Numero] = " & pNumeroCaixa.ToString)
            lSbSQL.Append("   AND Data = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" ORDER BY Numero")

            lDv_MovimentoReducaoZ = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoReducaoZ").Tables(0).DefaultView

            If lDv_MovimentoReducaoZ.Count > 0 Then
                For lCont = 0 To CShort(lDv_MovimentoReducaoZ.Count - 1)
                    lLinha.Clear()
                    lLinha.Append("|C405|")
                    ' DT_DOC is day, month and four-digit year with no separators, taken from the
                    ' loop date rather than from the row.
                    lLinha.Append(Format(pData, "ddMMyyyy"))                                                  '02 DT_DOC      N   008   -           
                    lLinha.Append("|")
                    lLinha.Append(lDv_MovimentoReducaoZ(lCont)("Contagem de Reinicio de Operacao")) 	        '03 CRO         N   -    003
                    lLinha.Append("|")
                    lLinha.Append(lDv_MovimentoReducaoZ(lCont)("Contador de Reducoes Z"))                    '04 CRZ         N   -    006
                    lLinha.Append("|")
                    lLinha.Append(lDv_MovimentoReducaoZ(lCont)("Numero"))                                    '05 NUM_COO_FIN N   -    009
                    lLinha.Append("|")
                    ' The format forces two decimals and no thousands grouping, e.g. 1234.5
                    ' becomes 1234.50, using the current culture's decimal separator.
                    lLinha.Append(Format(lDv_MovimentoReducaoZ(lCont)("Totalizador Geral Final"), "#########0.00"))    '06 GT_FIN      N   -    16,2
                    lLinha.Append("|")
                    ' When the global company code is 13, VL_BRT takes the computed gross; every
                    ' other company writes Valor Contabil.
                    If gFuncoesDiversas.gEmpresaAzure = 13 Then
                        lLinha.Append(Format(lDv_MovimentoReducaoZ(lCont)("VL_BRT"), "#########0.00"))       '07 VL_BRT      N   -    16,2
                    Else
                        lLinha.Append(Format(lDv_MovimentoReducaoZ(lCont)("Valor Contabil"), "#########0.00"))   '07 VL_BRT      N   -    16,2
                    End If
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC405 += 1

                    ' Gera Registro C481 Notas Fiscais Consolidadas por Modelo de Documento Fiscal
                    GeraRegistroC481(pEmpresa, CShort(lDv_MovimentoReducaoZ(lCont)("ECF Numero")), pData)

                    ' Gera Registro C485 Registro das Notas Fiscais Consolidadas
                    GeraRegistroC485(pEmpresa, CShort(lDv_MovimentoReducaoZ(lCont)("ECF Numero")), pData)

                    ' Puts this record's progress text back after the nested generators have run.
                    lblMensagem.Text = "Aguarde... Gerando Registro C405 ( ECF:" & pNumeroCaixa.ToString & " " & Format(pData, "dd/MM/yyyy") & ")"
                Next
            End If
            ' Disposal only runs when no exception occurs.
            lDv_MovimentoReducaoZ.Dispose()
        Catch ex As Exception
            ' The flag marks the whole file as failed; the loop for the remaining days still
            ' continues in the caller.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC405 Erro ao gerar registro C405.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
        End Try
    End Sub
    ' C405 Reducao Z
#End Region

#Region "C470 Itens NFCE"
    ''' <summary>
    ''' Writes one C470 for each item row of a single coupon, cancelled items included.
    ''' </summary>
    Private Sub GeraRegistroC470(ByVal pEcfNumero As Short, ByVal pData As Date, ByVal pNumeroCupom As Integer)
        Dim lCont As Short											' Contador

        ' Uses the default view of the form-level lDsCupomFiscalItem, which must be loaded before
        ' this runs; every call replaces that shared view's RowFilter.
        Dim lDv_MovimentoCupomFiscal As DataView = lDsCupomFiscalItem.Tables(0).DefaultView


        Try
            lSbSQL.Clear()
            ' Selects the coupon by register, date and coupon number, e.g. register 2, the given
            ' day and coupon 1500.
            lSbSQL.Append("[Codigo da ECF] = ")
            lSbSQL.Append(pEcfNumero.ToString)
            lSbSQL.Append(" AND Data = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" AND [Numero do Cupom] = ")
            lSbSQL.Append(pNumeroCupom.ToString)

            lDv_MovimentoCupomFiscal.RowFilter = lSbSQL.ToString

            If lDv_MovimentoCupomFiscal.Count > 0 Then
                For lCont = 0 To CShort(lDv_MovimentoCupomFiscal.Count - 1)
                    lLinha.Clear()
                    lLinha.Append("|C470|")
                    lLinha.Append(lDv_MovimentoCupomFiscal(lCont)("Codigo do Produto"))                             '02 COD_ITEM    C   -    060
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv_MovimentoCupomFiscal(lCont)("Quantidade"), "#########0.000"))   '03 QTD         N   -    13,3
                    lLinha.Append("|")
                    ' QTD_CANC repeats the quantity only for a cancelled item; otherwise the field
                    ' stays empty between two pipes.
                    If CBool(lDv_MovimentoCupomFiscal(lCont)("Item Cancelado")) Then
                        lLinha.Append(Format(lDv_MovimentoCupomFiscal(lCont)("Quantidade"), "#########0.000")) '04 QTD_CANC    N   -    13,3
                    End If
                    lLinha.Append("|")
                    ' Trim removes padding so the unit code carries no spaces.
                    lLinha.Append(lDv_MovimentoCupomFiscal(lCont)("Unidade de Medida").ToString.Trim)               '05 UNID        C   -    006
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv_MovimentoCupomFiscal(lCont)("Valor Total"), "#########0.00"))    '06 VL_ITEM     N   -    16,2
                    lLinha.Append("|")
                    ' The "000" format pads the code to three digits, e.g. 60 becomes 060.
                    lLinha.Append(Format(lDv_MovimentoCupomFiscal(lCont)("CST ICMS"), "000"))                  '07 CST_ICMS    C   -    003
                    lLinha.Append("|")
                    lLinha.Append(lDv_MovimentoCupomFiscal(lCont)("CFOP"))                                          '08 CFOP        C   -    004
                    lLinha.Append("|")
                    ' Rate is written with two decimals, e.g. 17 becomes 17.00.
                    lLinha.Append(Format(lDv_MovimentoCupomFiscal(lCont)("Aliquota ICMS"), "#########0.00"))  '09 ALIQ_ICMS   N   -    6,2
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv_MovimentoCupomFiscal(lCont)("Valor PIS"), "#########0.00"))      '10 VL_PIS      N   -    16,2
                    lLinha.Append("|")
                    lLinha.Append(Format(lDv_MovimentoCupomFiscal(lCont)("Valor COFINS"), "#########0.00"))   '11 VL_COFINS    N   -    16,2
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC470 += 1
                Next
            Else
                ' A coupon without items is only logged; the error flag is not set, so generation
                ' goes on.
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC470 Nao foi possivel gerar registro C470.", "", "Numero do Cupom=" & pNumeroCupom.ToString)
            End If
        Catch ex As Exception
            ' Unlike the empty-coupon case, an exception marks the file as failed.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC470 Erro ao gerar registro C470.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub
    ' C470 - Itens da Nota Fiscal
#End Region

End Class
