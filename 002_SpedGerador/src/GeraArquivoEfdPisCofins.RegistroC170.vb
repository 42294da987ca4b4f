' Writes one pipe-delimited C170 line to lArquivoGravacao for each non-cancelled item of a single
' fiscal document, which is picked out by company, entry date, model, series, number and
' participant. Each item is read from MovimentoNotaFiscalItem and joined with the product's name
' and unit from lProduto. For some companies, the tax values of certain outgoing items are set to
' zero before the line is built. Along the way it adds to class-level PIS/COFINS totals, to per-UF
' ST arrays indexed by lIndiceUfLocal or by BuscaIndiceUF, and to the lTotalBlocoC and lTotalC170
' counters, so the caller must reset these fields before a run and read them afterwards.
Imports System.IO
Imports System.Text
Imports BrabeRio
Imports BrabeRio.cBanco.bdEnum

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    Private Sub GeraRegistroC170(ByVal pEmpresa As Int16, ByVal pData As Date, ByVal pCodigoModelo As String, _
                                 ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer, _
                                 ByVal pCombustivel As Boolean, ByVal pEmissaoPropria As Boolean)

        Dim lData As New DataView
        Dim i, j As Int16

        ' The label shows which date is being processed, and DoEvents lets the form repaint before
        ' the query runs.
        lblMensagem.Text = "Aguarde... Gerando Registro C170 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()
        Try

            ' lSbSQL is a builder shared by the class, so it is cleared first; the catch block
            ' logs its text, which then holds this query.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Empresa, Entrada, Saida, Ordem, [Movimentacao Fisica], CFOP, [Codigo da Natureza de Operacao], ")
            lSbSQL.Append("[Codigo da Conta Analitica Contabil], [Codigo do Produto], [Valor Unitario], Quantidade, ")
            lSbSQL.Append("[Valor Total], [Valor Desconto], ")
            lSbSQL.Append("[CST do ICMS], [Valor BC ICMS], [Aliquota ICMS], [Valor ICMS], [Valor BC ICMS ST], [Aliquota ICMS ST], [Valor ICMS ST], ")
            lSbSQL.Append("[Apuracao do IPI Mensal], [Codigo de Enquadramento do IPI], ")
            lSbSQL.Append("[CST IPI], [Valor BC IPI], [Aliquota IPI], [Valor IPI], ")
            lSbSQL.Append("[CST PIS], [Valor BC PIS], [Aliquota PIS], [Quantidade BC PIS], [Valor Aliquota PIS], [Valor PIS], ")
            lSbSQL.Append("[CST COFINS], [Valor BC COFINS], [Aliquota COFINS], [Quantidade BC COFINS], [Valor Aliquota COFINS], [Valor COFINS], ")
            lSbSQL.Append("[Numero do Tanque]")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            ' When gEmpresaAzure is 77, rows stored under company 78 are matched as well as
            ' pEmpresa; otherwise only pEmpresa is matched.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If
            ' Date, text and boolean values go through the Prepara helpers for the Azure database
            ' kind, while the participant code is an Integer and is appended as is.
            lSbSQL.Append("   AND [Data da Entrada] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' CFOPs 5929 and 6929 are left out in SQL, and ordering by Ordem keeps the output
            ' lines in item order.
            lSbSQL.Append("   And cfop not in (5929, 6929) ")
            lSbSQL.Append(" ORDER BY Ordem")

            ' Only the first table of the returned DataSet is used, through its DefaultView. Cells
            ' are edited in memory later, and nothing is written back.
            lData = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lData.Count > 0 Then
                ' The index is Int16, so CShort and the loop throw OverflowException past 32767
                ' items; the catch below handles it.
                For i = 0 To CShort(lData.Count - 1)

                    ' lLinha is a builder shared by the class and holds one record at a time, so
                    ' it must be cleared for each item.
                    lLinha.Clear()

                    lblMensagem.Text = "Aguarde... Gerando Registro C170 (" & Format(pData, "dd/MM/yyyy") & ") " & (i + 1).ToString & "/" & lData.Count.ToString
                    Application.DoEvents()

                    lLinha.Append("|C170|")
                    lLinha.Append(lData(i)("Ordem"))
                    lLinha.Append("|")
                    lLinha.Append(lData(i)("Codigo do Produto"))
                    lLinha.Append("|")

                    ' When the product is found, its trimmed name, the quantity with three
                    ' decimals and its trimmed unit are written. Otherwise an **ERRO** marker goes
                    ' in the name field and the unit is left empty, so the field count stays the
                    ' same.
                    If lProduto.LocalizarCodigo(CShort(lData(i)("Empresa")), CShort(lData(i)("Codigo do Produto"))) Then

                        lLinha.Append(lProduto.Nome.Trim)
                        lLinha.Append("|")
                        lLinha.Append(Format(lData(i)("Quantidade"), "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(lProduto.Unidade.Trim)
                        lLinha.Append("|")
                    Else
                        lLinha.Append("**ERRO**|")
                        lLinha.Append(Format(lData(i)("Quantidade"), "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append("|")
                    End If


                    ' Substring(1, 3) takes CFOP digits two to four, so for "5656" it gives "656".
                    ' For company 31, every outgoing item except that operation has its values
                    ' zeroed, including Valor Total.
                    If gFuncoesDiversas.gEmpresaAzure = 31 Then
                        'Irei remover os ICMS E IPI das notas fiscais de saida
                        If lData(i)("Saida") And lData(i)("CFOP").ToString.Substring(1, 3) <> "656" Then
                            ' Zeroing the row before formatting means the line and the
                            ' PIS/COFINS/ST totals further down all see zero for this item.
                            lData(i)("Valor Desconto") = 0
                            lData(i)("Valor Total") = 0
                            lData(i)("Valor BC ICMS") = 0
                            lData(i)("Aliquota ICMS") = 0
                            lData(i)("Valor ICMS") = 0
                            lData(i)("Valor BC ICMS ST") = 0
                            lData(i)("Aliquota ICMS ST") = 0
                            lData(i)("Valor ICMS ST") = 0
                            lData(i)("Valor BC IPI") = 0
                            lData(i)("Aliquota IPI") = 0
                            lData(i)("Valor IPI") = 0
                            lData(i)("Valor BC PIS") = 0
                            lData(i)("Aliquota PIS") = 0
                            lData(i)("Valor PIS") = 0
                            lData(i)("Valor BC COFINS") = 0
                            lData(i)("Aliquota COFINS") = 0
                            lData(i)("Valor COFINS") = 0
                        End If
                    ElseIf gFuncoesDiversas.gEmpresaAzure <> 33 And gFuncoesDiversas.gEmpresaAzure <> 38 Then
                        ' For companies other than 31, 33 and 38, outgoing items whose CFOP ends
                        ' in 929 or 915 are zeroed the same way.
                        If lData(i)("Saida") And (lData(i)("CFOP").ToString.Substring(1, 3) = "929" Or lData(i)("CFOP").ToString.Substring(1, 3) = "915") Then
                            lData(i)("Valor Desconto") = 0
                            lData(i)("Valor Total") = 0
                            lData(i)("Valor BC ICMS") = 0
                            lData(i)("Aliquota ICMS") = 0
                            lData(i)("Valor ICMS") = 0
                            lData(i)("Valor BC ICMS ST") = 0
                            lData(i)("Aliquota ICMS ST") = 0
                            lData(i)("Valor ICMS ST") = 0
                            lData(i)("Valor BC IPI") = 0
                            lData(i)("Aliquota IPI") = 0
                            lData(i)("Valor IPI") = 0
                            lData(i)("Valor BC PIS") = 0
                            lData(i)("Aliquota PIS") = 0
                            lData(i)("Valor PIS") = 0
                            lData(i)("Valor BC COFINS") = 0
                            lData(i)("Aliquota COFINS") = 0
                            lData(i)("Valor COFINS") = 0
                        End If
                    End If
                    ' A negative discount is folded into the total, and its own field then gets
                    ' 0,00. For example, a total of 100 with a discount of -5 writes 105,00 and
                    ' 0,00.
                    If lData(i)("Valor Desconto") < 0 Then
                        lLinha.Append(Format(lData(i)("Valor Total") + (lData(i)("Valor Desconto") * -1), "#########0.00"))
                    Else
                        lLinha.Append(Format(lData(i)("Valor Total"), "#########0.00"))
                    End If
                    lLinha.Append("|")
                    If lData(i)("Valor Desconto") < 0 Then
                        ' This literal uses a comma as the decimal separator, while Format output
                        ' depends on the current culture.
                        lLinha.Append("0,00")
                    Else
                        lLinha.Append(Format(lData(i)("Valor Desconto"), "#########0.00"))
                    End If
                    lLinha.Append("|")
                    ' The flag is inverted: True writes "0" and False writes "1".
                    If lData(i)("Movimentacao Fisica") Then
                        lLinha.Append("0")
                    Else
                        lLinha.Append("1")
                    End If
                    lLinha.Append("|")
                    ' A positive CST is padded to three digits, so 60 gives "060". Zero or a
                    ' negative value gives "000".
                    If lData(i)("CST do ICMS") > 0 Then
                        lLinha.Append(Format(lData(i)("CST do ICMS"), "000"))
                    Else
                        lLinha.Append("000")
                    End If
                    lLinha.Append("|")
                    lLinha.Append(lData(i)("CFOP"))
                    lLinha.Append("|")
                    lLinha.Append(lData(i)("Codigo da Natureza de Operacao"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor BC ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Aliquota ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor BC ICMS ST"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Aliquota ICMS ST"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor ICMS ST"), "#########0.00"))
                    lLinha.Append("|")
                    ' Same inversion here: monthly IPI apportionment True writes "0", False writes
                    ' "1".
                    If lData(i)("Apuracao do IPI Mensal") Then
                        lLinha.Append("0")
                    Else
                        lLinha.Append("1")
                    End If
                    lLinha.Append("|")
                    lLinha.Append(lData(i)("CST IPI"))
                    lLinha.Append("|")
                    lLinha.Append(lData(i)("Codigo de Enquadramento do IPI"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor BC IPI"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Aliquota IPI"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor IPI"), "#########0.00"))
                    lLinha.Append("|")
                    ' Both branches write the CST followed by a separator and differ only in the
                    ' format mask; the mask "99" is used only for company 77 with CST "01".
                    If gFuncoesDiversas.gEmpresaAzure = 77 And lData(i)("CST PIS") = "01" Then
                        lLinha.Append(Format(lData(i)("CST PIS"), "99"))
                        lLinha.Append("|")
                    Else
                        lLinha.Append(Format(lData(i)("CST PIS"), "00"))
                        lLinha.Append("|")
                    End If
                    lLinha.Append(Format(lData(i)("Valor BC PIS"), "#########0.00"))
                    ' The running PIS base and value totals are never reset in this method, so
                    ' they add up across every document the caller processes.
                    lBcCreditoPis += lData(i)("Valor BC PIS")
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Aliquota PIS"), "#########0.00"))
                    lLinha.Append("|")
                    ' The two empty fields between the rate and the PIS value are written blank,
                    ' even though the query reads quantity-based columns.
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor PIS"), "#########0.00"))
                    lVlTotCreditoPis += lData(i)("Valor PIS")
                    lLinha.Append("|")
                    If gFuncoesDiversas.gEmpresaAzure = 77 And lData(i)("CST COFINS") = "01" Then
                        lLinha.Append(Format(lData(i)("CST COFINS"), "99"))
                        lLinha.Append("|")
                    Else
                        lLinha.Append(Format(lData(i)("CST COFINS"), "00"))
                        lLinha.Append("|")
                    End If
                    lLinha.Append(Format(lData(i)("Valor BC COFINS"), "#########0.00"))
                    ' The COFINS base and value add to class totals the same way as PIS.
                    lBcCreditoCofins += lData(i)("Valor BC COFINS")
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Aliquota COFINS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(Format(lData(i)("Valor COFINS"), "#########0.00"))
                    lVlTotCreditoCofins += lData(i)("Valor COFINS")
                    lLinha.Append("|")
                    lLinha.Append(lData(i)("Codigo da Conta Analitica Contabil"))
                    lLinha.Append("|")

                    ' j is reset for each item and takes the BuscaIndiceUF result only for an
                    ' interstate entry (CFOP starting with 2) or an interstate exit (starting with
                    ' 6). In every other case it stays 0, and any later j-indexed sum goes to slot
                    ' 0.
                    j = 0
                    If lData(i)("Entrada") And Mid(lData(i)("CFOP"), 1, 1) = "2" Then
                        j = BuscaIndiceUF(CShort(lData(i)("Empresa")), pCodigoParticipante, pEmissaoPropria)
                    ElseIf lData(i)("Saida") And Mid(lData(i)("CFOP"), 1, 1) = "6" Then
                        j = BuscaIndiceUF(CShort(lData(i)("Empresa")), pCodigoParticipante, pEmissaoPropria)
                    End If

                    ' CFOPs starting with 1 are summed into the lIndiceUfLocal slot, and their
                    ' 2-prefixed counterparts below go to slot j. The same split is used for other
                    ' credits, reimbursement and retention.
                    If lData(i)("CFOP") = "1410" _
                            Or lData(i)("CFOP") = "1411" _
                            Or lData(i)("CFOP") = "1414" _
                            Or lData(i)("CFOP") = "1415" _
                            Or lData(i)("CFOP") = "1660" _
                            Or lData(i)("CFOP") = "1661" _
                            Or lData(i)("CFOP") = "1662" Then
                        'DEVOLUCAO DE ST
                        lVlDevolST(lIndiceUfLocal) += lData(i)("Valor ICMS ST")
                    End If

                    If lData(i)("CFOP") = "2410" _
                            Or lData(i)("CFOP") = "2411" _
                            Or lData(i)("CFOP") = "2414" _
                            Or lData(i)("CFOP") = "2415" _
                            Or lData(i)("CFOP") = "2660" _
                            Or lData(i)("CFOP") = "2661" _
                            Or lData(i)("CFOP") = "2662" Then
                        'DEVOLUCAO DE ST
                        lVlDevolST(j) += lData(i)("Valor ICMS ST")
                    End If

                    ' Other ST credits take only positive ST values, and only from entry CFOPs
                    ' outside the returned-ST list above, so an item never counts under both
                    ' headings.
                    If Mid(lData(i)("CFOP"), 1, 1) = "1" Then
                        If lData(i)("CFOP") <> "1410" _
                                And lData(i)("CFOP") <> "1411" _
                                And lData(i)("CFOP") <> "1414" _
                                And lData(i)("CFOP") <> "1415" _
                                And lData(i)("CFOP") <> "1660" _
                                And lData(i)("CFOP") <> "1661" _
                                And lData(i)("CFOP") <> "1662" Then
                            'OUTROS CREDITOS
                            If lData(i)("Valor ICMS ST") > 0 Then
                                lVlOutCredST(lIndiceUfLocal) += lData(i)("Valor ICMS ST")
                            End If
                        End If
                    ElseIf Mid(lData(i)("CFOP"), 1, 1) = "2" Then
                        If lData(i)("CFOP") <> "2410" _
                                And lData(i)("CFOP") <> "2411" _
                                And lData(i)("CFOP") <> "2414" _
                                And lData(i)("CFOP") <> "2415" _
                                And lData(i)("CFOP") <> "2660" _
                                And lData(i)("CFOP") <> "2661" _
                                And lData(i)("CFOP") <> "2662" Then
                            'OUTROS CREDITOS
                            If lData(i)("Valor ICMS ST") > 0 Then
                                lVlOutCredST(j) += lData(i)("Valor ICMS ST")
                            End If
                        End If
                    End If

                    ' Only CFOP 1603 and 2603 feed the reimbursement array.
                    If lData(i)("CFOP") = "1603" Then
                        lVlRessarcST(lIndiceUfLocal) += lData(i)("Valor ICMS ST")
                    ElseIf lData(i)("CFOP") = "2603" Then
                        lVlRessarcST(j) += lData(i)("Valor ICMS ST")
                    End If

                    ' Every exit item adds its ST value to the retention array: the local slot for
                    ' CFOPs starting with 5, slot j for those starting with 6.
                    If Mid(lData(i)("CFOP"), 1, 1) = "5" Then
                        lVlRetencaoST(lIndiceUfLocal) += lData(i)("Valor ICMS ST")
                    ElseIf Mid(lData(i)("CFOP"), 1, 1) = "6" Then
                        lVlRetencaoST(j) += lData(i)("Valor ICMS ST")
                    End If

                    ' The line is written only after all the array and total updates for the item
                    ' are done. The C block counter and the C170 counter both go up by one for
                    ' each line written.
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoC += 1
                    lTotalC170 += 1

                Next
            End If
            ' The view is disposed only on the success path; a failure jumps to the catch and
            ' skips this.
            lData.Dispose()

        Catch ex As Exception

            ' The exception is not rethrown. The caller learns of the failure only through
            ' lErroGerarArquivo, and any lines already written for this document stay in the file.
            lErroGerarArquivo = True

            ' Err.Description holds the caught exception's message, and the log records it
            ' together with the SQL text that was built.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC170 Erro ao gerar registro C170.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

End Class
