' Writes the SPED Fiscal C170 item lines for one fiscal note, and a C171 tank line after each item
' when the note is for fuel. GeraRegistroC170 reads the note's non-cancelled items, builds each
' pipe-delimited line in the shared lLinha builder, writes it to lArquivoGravacao and bumps the
' block and record counters. While doing so it adds each item's ICMS ST amount to per-state arrays
' for returns, other credits, refunds and retentions. Those arrays are indexed by lIndiceUfLocal
' for in-state CFOPs or by the participant's state index for interstate ones. Failures in either
' method set lErroGerarArquivo and are logged instead of being raised.
Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The participant code is used twice: it filters the item query, and it looks up the supplier
    ''' or client whose state drives the interstate totals. pCombustivel switches on a C171 line
    ''' after every item.
    ''' </summary>
    Private Sub GeraRegistroC170(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer, ByVal pCombustivel As Boolean, ByVal pEmissaoPropria As Boolean)

        ' Both conditions must hold, so only own-issued model 55 notes are skipped here.
        ' Third-party model 55 notes and own notes of other models still produce item lines.
        If (pEmissaoPropria And pCodigoModelo = "55") Then Exit Sub

        ' The counters are Int16, so a note with more than 32767 items would overflow and end in
        ' the Catch block.
        Dim vIndice As Int16, vIndiceUf As Int16
        Dim vDt As New System.Data.DataView

        ' The label update and DoEvents let the form repaint during a long generation run.
        lblMensagem.Text = "Aguarde... Gerando Registro C170 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            ' lSbSQL is a shared builder and must be cleared before reuse. Its text is also
            ' written to the log in the Catch block, so a failure records the query that was
            ' running.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Entrada, numero, Saida, Ordem, [Movimentacao Fisica], CFOP, [Codigo da Natureza de Operacao], ")
            lSbSQL.Append("[Codigo da Conta Analitica Contabil], [Codigo do Produto], [Valor Unitario], Quantidade, ")
            lSbSQL.Append("[Valor Total], [Valor Desconto], ")
            lSbSQL.Append("[CST do ICMS], [Valor BC ICMS], [Aliquota ICMS], [Valor ICMS], [Valor BC ICMS ST], [Aliquota ICMS ST], [Valor ICMS ST], ")
            lSbSQL.Append("[Apuracao do IPI Mensal], [Codigo de Enquadramento do IPI], ")
            lSbSQL.Append("[CST IPI], [Valor BC IPI], [Aliquota IPI], [Valor IPI], ")
            lSbSQL.Append("[CST PIS], [Valor BC PIS], [Aliquota PIS], [Quantidade BC PIS], [Valor Aliquota PIS], [Valor PIS], ")
            lSbSQL.Append("[CST COFINS], [Valor BC COFINS], [Aliquota COFINS], [Quantidade BC COFINS], [Valor Aliquota COFINS], [Valor COFINS], ")
            lSbSQL.Append("[Numero do Tanque]")

            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            ' For company 77, items stored under company 78 are read as well. The product lookup
            ' below has a matching fallback to 78.
            If (gFuncoesDiversas.gEmpresaAzure = 77) Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If

            ' The note is identified by entry date, model, series, number and participant, and
            ' cancelled items are excluded.
            lSbSQL.Append("   AND [Data da Entrada] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Ordering by Ordem writes the lines in item order, and Ordem is also the first field
            ' of each line.
            lSbSQL.Append(" ORDER BY Ordem")

            ' Only the first table of the returned dataset is used, through its default view.
            vDt = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            ' When no item matches, nothing is written and no counter or ST total changes.
            If vDt.Count > 0 Then
                For vIndice = 0 To vDt.Count - 1

                    lLinha.Clear()

                    lLinha.Append("|C170|")
                    lLinha.Append(vDt(vIndice)("Ordem"))
                    lLinha.Append("|")

                    lLinha.Append(vDt(vIndice)("Codigo do Produto"))
                    lLinha.Append("|")

                    ' A successful lookup fills lProduto, and the name, unit and fuel type are
                    ' then read from it.
                    If lProduto.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, vDt(vIndice)("Codigo do Produto")) Then

                        ' C105 is generated only for third-party notes whose product has fuel type
                        ' "A". It is called while the C170 line is still half built.
                        If (Not pEmissaoPropria And lProduto.TipoCombustivel.Trim = "A") Then
                            GeraRegistroC105()
                        End If
                        lLinha.Append(lProduto.Nome.Trim)
                        lLinha.Append("|")

                        ' The quantity gets three decimals, so 12.5 becomes 12.500, using the
                        ' current culture's decimal separator.
                        lLinha.Append(Format(vDt(vIndice)("Quantidade"), "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(lProduto.Unidade.Trim)
                        lLinha.Append("|")
                    Else

                        ' This mirrors the company 78 rows included in the query for company 77. A
                        ' product missing from both companies falls through to the error branch.
                        If gFuncoesDiversas.gEmpresaAzure = 77 Then
                            If lProduto.LocalizarCodigo(78, vDt(vIndice)("Codigo do Produto")) Then

                                If (Not pEmissaoPropria And lProduto.TipoCombustivel.Trim = "A") Then
                                    GeraRegistroC105()
                                End If
                                lLinha.Append(lProduto.Nome.Trim)
                                lLinha.Append("|")

                                lLinha.Append(Format(vDt(vIndice)("Quantidade"), "#########0.000"))
                                lLinha.Append("|")
                                lLinha.Append(lProduto.Unidade.Trim)
                                lLinha.Append("|")
                            Else
                                ' A missing product puts the **ERRO** marker in the name and
                                ' leaves the unit empty. The line still has the same number of
                                ' fields as a normal one, so later positions do not shift.
                                lLinha.Append("**ERRO**|")

                                lLinha.Append(Format(vDt(vIndice)("Quantidade"), "#########0.000"))
                                lLinha.Append("|")
                                lLinha.Append("|")
                            End If
                        Else
                            lLinha.Append("**ERRO**|")

                            lLinha.Append(Format(vDt(vIndice)("Quantidade"), "#########0.000"))
                            lLinha.Append("|")
                            lLinha.Append("|")
                        End If
                    End If

                    ' A negative discount is folded into the total. For example, a total of 100
                    ' with a discount of -5 is written as 105.00. A zero or positive discount
                    ' leaves the total unchanged.
                    If vDt(vIndice)("Valor Desconto") < 0 Then
                        lLinha.Append(Format(vDt(vIndice)("Valor Total") + vDt(vIndice)("Valor Desconto") * -1, "#########0.00"))
                    Else
                        lLinha.Append(Format(vDt(vIndice)("Valor Total"), "#########0.00"))
                    End If
                    lLinha.Append("|")

                    ' A negative discount is reported as zero because it has already been added to
                    ' the total above.
                    If vDt(vIndice)("Valor Desconto") < 0 Then
                        lLinha.Append("0,00")
                    Else
                        lLinha.Append(Format(vDt(vIndice)("Valor Desconto"), "#########0.00"))
                    End If
                    lLinha.Append("|")

                    ' The flag is inverted: True is written as 0 and False as 1.
                    If vDt(vIndice)("Movimentacao Fisica") Then
                        lLinha.Append("0")
                    Else
                        lLinha.Append("1")
                    End If
                    lLinha.Append("|")

                    ' A positive CST is zero-padded to three digits, so 60 is written as 060. A
                    ' zero or negative value becomes 000.
                    If vDt(vIndice)("CST do ICMS") > 0 Then
                        lLinha.Append(Format(vDt(vIndice)("CST do ICMS"), "000"))
                    Else
                        lLinha.Append("000")
                    End If
                    lLinha.Append("|")

                    ' CFOP and the nature-of-operation code are copied as stored, with no
                    ' formatting.
                    lLinha.Append(vDt(vIndice)("CFOP"))
                    lLinha.Append("|")

                    lLinha.Append(vDt(vIndice)("Codigo da Natureza de Operacao"))
                    lLinha.Append("|")

                    ' All monetary and rate fields use two decimals with no thousands separator.
                    lLinha.Append(Format(vDt(vIndice)("Valor BC ICMS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Aliquota ICMS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor ICMS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor BC ICMS ST"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Aliquota ICMS ST"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor ICMS ST"), "#########0.00"))
                    lLinha.Append("|")

                    ' As with physical movement, True is written as 0 and False as 1.
                    If vDt(vIndice)("Apuracao do IPI Mensal") Then
                        lLinha.Append("0")
                    Else
                        lLinha.Append("1")
                    End If
                    lLinha.Append("|")

                    ' The IPI CST is written raw, unlike the zero-padded ICMS CST.
                    lLinha.Append(vDt(vIndice)("CST IPI"))
                    lLinha.Append("|")

                    lLinha.Append(vDt(vIndice)("Codigo de Enquadramento do IPI"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor BC IPI"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Aliquota IPI"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor IPI"), "#########0.00"))
                    lLinha.Append("|")

                    ' A positive CST is padded to two digits, so 1 is written as 01. Zero leaves
                    ' the field empty rather than writing 00.
                    If vDt(vIndice)("CST PIS") > 0 Then
                        lLinha.Append(Format(vDt(vIndice)("CST PIS"), "00"))
                    End If
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor BC PIS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Aliquota PIS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Quantidade BC PIS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor Aliquota PIS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor PIS"), "#########0.00"))
                    lLinha.Append("|")

                    ' Same rule as PIS: a positive value is padded to two digits, otherwise the
                    ' field is left empty.
                    If vDt(vIndice)("CST COFINS") > 0 Then
                        lLinha.Append(Format(vDt(vIndice)("CST COFINS"), "00"))
                    End If
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor BC COFINS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Aliquota COFINS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Quantidade BC COFINS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor Aliquota COFINS"), "#########0.00"))
                    lLinha.Append("|")

                    lLinha.Append(Format(vDt(vIndice)("Valor COFINS"), "#########0.00"))
                    lLinha.Append("|")

                    ' The account code closes the C170 line; the code below only updates totals.
                    lLinha.Append(vDt(vIndice)("Codigo da Conta Analitica Contabil"))
                    lLinha.Append("|")

                    ' vIndiceUf is reset for every item. If no lookup runs, or a lookup fails,
                    ' interstate amounts for this item accumulate in slot 0 of the ST arrays.
                    vIndiceUf = 0

                    ' An entry with a CFOP starting with 2 takes the supplier's state, and an exit
                    ' with a CFOP starting with 6 takes the client's state. Both use the
                    ' participant code passed in.
                    If vDt(vIndice)("Entrada") And Mid(vDt(vIndice)("CFOP"), 1, 1) = "2" Then
                        If lFornecedor.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, pCodigoParticipante) Then
                            If lUnidadeFederacao.LocalizarCodigo(lFornecedor.Estado) Then
                                vIndiceUf = lUnidadeFederacao.Indice
                            Else
                                ' The message box blocks generation until it is closed. The item
                                ' is still written, with vIndiceUf left at 0.
                                MessageBox.Show("Não foi possível localizar a UF:" & lFornecedor.Estado, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        Else
                            MessageBox.Show("Não foi possível localizar o Fornecedor:" & pCodigoParticipante, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    ElseIf vDt(vIndice)("Saida") And Mid(vDt(vIndice)("CFOP"), 1, 1) = "6" Then
                        If lCliente.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, pCodigoParticipante) Then
                            If lUnidadeFederacao.LocalizarCodigo(lCliente.Estado) Then
                                vIndiceUf = lUnidadeFederacao.Indice
                            Else
                                MessageBox.Show("Não foi possível localizar a UF:" & lCliente.Estado, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                        Else
                            MessageBox.Show("Não foi possível localizar o Fornecedor:" & pCodigoParticipante, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If

                    ' In-state return CFOPs add their ST value to lVlDevolST at the local state's
                    ' index.
                    If vDt(vIndice)("CFOP") = "1410" Or
                        vDt(vIndice)("CFOP") = "1411" Or
                        vDt(vIndice)("CFOP") = "1414" Or
                        vDt(vIndice)("CFOP") = "1415" Or
                        vDt(vIndice)("CFOP") = "1660" Or
                        vDt(vIndice)("CFOP") = "1661" Or
                        vDt(vIndice)("CFOP") = "1662" Then

                        lVlDevolST(lIndiceUfLocal) += vDt(vIndice)("Valor ICMS ST")

                    End If


                    ' The interstate equivalents of the CFOPs above use the participant's state
                    ' index found earlier.
                    If vDt(vIndice)("CFOP") = "2410" Or
                        vDt(vIndice)("CFOP") = "2411" Or
                        vDt(vIndice)("CFOP") = "2414" Or
                        vDt(vIndice)("CFOP") = "2415" Or
                        vDt(vIndice)("CFOP") = "2660" Or
                        vDt(vIndice)("CFOP") = "2661" Or
                        vDt(vIndice)("CFOP") = "2662" Then

                        lVlDevolST(vIndiceUf) += vDt(vIndice)("Valor ICMS ST")

                    End If


                    ' Other ST credits are split by the CFOP's first digit: those starting with 1
                    ' go to the local index, and those starting with 2 go to the participant's
                    ' index.
                    If Mid(vDt(vIndice)("CFOP"), 1, 1) = "1" Then

                        ' Only positive ST values count as other credits. CFOP 1603 and 2603 are
                        ' refunds, counted below, so they are left out here.
                        If vDt(vIndice)("CFOP") <> "1410" And
                            vDt(vIndice)("CFOP") <> "1411" And
                            vDt(vIndice)("CFOP") <> "1414" And
                            vDt(vIndice)("CFOP") <> "1415" And
                            vDt(vIndice)("CFOP") <> "1660" And
                            vDt(vIndice)("CFOP") <> "1661" And
                            vDt(vIndice)("CFOP") <> "1662" And
                            vDt(vIndice)("CFOP") <> "1603" Then

                            If vDt(vIndice)("Valor ICMS ST") > 0 Then
                                lVlOutCredST(lIndiceUfLocal) += vDt(vIndice)("Valor ICMS ST")
                            End If

                        End If

                    ElseIf Mid(vDt(vIndice)("CFOP"), 1, 1) = "2" Then

                        ' The same return and refund codes are excluded for the 2xxx range, so no
                        ' item is counted in two totals.
                        If vDt(vIndice)("CFOP") <> "2410" And
                            vDt(vIndice)("CFOP") <> "2411" And
                            vDt(vIndice)("CFOP") <> "2414" And
                            vDt(vIndice)("CFOP") <> "2415" And
                            vDt(vIndice)("CFOP") <> "2660" And
                            vDt(vIndice)("CFOP") <> "2661" And
                            vDt(vIndice)("CFOP") <> "2662" And
                            vDt(vIndice)("CFOP") <> "2603" Then

                            ' Zero and negative ST values are ignored for other credits.
                            If vDt(vIndice)("Valor ICMS ST") > 0 Then
                                lVlOutCredST(vIndiceUf) += vDt(vIndice)("Valor ICMS ST")
                            End If

                        End If

                    End If


                    ' Refunds add the ST value whatever its sign, into the local index for 1603
                    ' and the participant's index for 2603.
                    If vDt(vIndice)("CFOP") = "1603" Then

                        lVlRessarcST(lIndiceUfLocal) += vDt(vIndice)("Valor ICMS ST")

                    ElseIf vDt(vIndice)("CFOP") = "2603" Then

                        lVlRessarcST(vIndiceUf) += vDt(vIndice)("Valor ICMS ST")

                    End If


                    ' Every item whose CFOP starts with 5 or 6 adds its ST value to retentions,
                    ' with no sign check. For example, a CFOP starting with 5 with ST 10.00 adds
                    ' 10.00 at lIndiceUfLocal.
                    If Mid(vDt(vIndice)("CFOP"), 1, 1) = "5" Then

                        lVlRetencaoST(lIndiceUfLocal) += vDt(vIndice)("Valor ICMS ST")

                    ElseIf Mid(vDt(vIndice)("CFOP"), 1, 1) = "6" Then

                        lVlRetencaoST(vIndiceUf) += vDt(vIndice)("Valor ICMS ST")

                    End If

                    ' The line must be written before C171 runs, because GeraRegistroC171 clears
                    ' the same lLinha builder.
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    ' The counters grow only after a successful write, so they match the number of
                    ' lines in the file.
                    lTotalBlocoC += 1
                    lTotalC170 += 1

                    If pCombustivel Then
                        lblMensagem.Text = "Aguarde... Gerando Registro C171 (" & Format(pData, "dd/MM/yyyy") & ")"
                        Application.DoEvents()

                        ' The row values are converted to the parameter types Decimal and Int16. A
                        ' value that does not fit Int16 throws an exception, which the Catch block
                        ' of this method handles.
                        GeraRegistroC171(vDt(vIndice)("Quantidade"), vDt(vIndice)("Codigo do Produto"), vDt(vIndice)("Numero do Tanque"))
                    End If

                Next vIndice

            End If

            vDt.Dispose()

        Catch ex As Exception
            ' An error stops the remaining items of this note. Lines already written stay in the
            ' file, and the flag marks the whole generation as failed.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC170 Erro ao gerar registro C170.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one fuel line holding the tank number and quantity. It reuses the shared lLinha, so
    ''' callers must have already written their own line.
    ''' </summary>
    Private Sub GeraRegistroC171(ByVal pQuantidade As Decimal, ByVal pCodigoProduto As Int16, ByVal pNumeroTanque As Int16)

        Try
            lLinha.Clear()

            lLinha.Append("|C171|")
            lLinha.Append(pNumeroTanque)
            lLinha.Append("|")

            ' The quantity uses the same three-decimal format as the C170 line, so both records
            ' show the same value.
            lLinha.Append(Format(pQuantidade, "#########0.000"))
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString)

            ' Each C171 line counts toward both the block C total and its own record total.
            lTotalBlocoC += 1
            lTotalC171 += 1

        Catch ex As Exception
            ' Only the error flag and the log record the failure, because there is no query text
            ' to attach.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC171 Erro ao gerar registro C171.", Err.Description, "")
        End Try

    End Sub

End Class
