' Writes the pipe-delimited SPED Fiscal lines that close block C and fill block D (D001, D100 with
' its D190 summaries, D500) to the shared writer lArquivoGravacao, rebuilding each line in the
' shared StringBuilder lLinha. Each method adds one to a block counter (lTotalBlocoC or
' lTotalBlocoD) and to its own per-record counter for every line it writes. A failure sets
' lErroGerarArquivo and is logged instead of rethrown, so generation goes on. D100 reads
' lDsNfTransporte and calls D190 for each row, which queries the database; D500 walks
' lDvNotaFiscalEnergia and calls GeraRegistroD590 for each row, so every child line lands right
' after its parent.
Imports System.IO
Imports System.Text
Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Must run after every other block C line has been written, because the count it writes comes
    ''' from lTotalBlocoC as it stands at that moment.
    ''' </summary>
    Private Sub GeraRegistroC990()
        lblMensagem.Text = "Aguarde... Gerando Registro C990"
        ' DoEvents lets the form repaint the status label while this long-running work holds the
        ' UI thread.
        Application.DoEvents()

        Try
            lLinha.Clear()

            lLinha.Append("|C990|")
            ' The counter is incremented before it is appended, so the total includes this closing
            ' line itself: after 24 block C lines the output is "|C990|25|".
            lTotalBlocoC += 1 'Item
            lLinha.Append(lTotalBlocoC)
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalC990 += 1

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC990 Erro ao gerar registro C990.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' The indicator is inverted relative to the flag: lExisteRegistroBlocoD True writes "|D001|0|"
    ''' and False writes "|D001|1|".
    ''' </summary>
    Private Sub GeraRegistroD001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro D001"
            Application.DoEvents()

            lLinha.Clear()
            lLinha.Append("|D001|")
            If lExisteRegistroBlocoD Then
                lLinha.Append("0")
            Else
                lLinha.Append("1")
            End If
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString)

            ' D001 counts toward lTotalBlocoD like every other block D line.
            lTotalBlocoD += 1
            lTotalD001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD001 Erro ao gerar registro D001.", Err.Description, "")
        End Try
    End Sub

    Private Sub GeraRegistroD100(ByVal pData As Date)
        Dim lDvNfTransporte As DataView
        Dim lIndice As Short

        ' This lookup sits outside the Try, so an error here (for example, a data set with no
        ' tables) is not caught by this method's handler and reaches the caller.
        lDvNfTransporte = lDsNfTransporte.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro D100 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            If lDvNfTransporte.Count > 0 Then
                ' lIndice is a Short, so a view with more than 32767 rows overflows the index; the
                ' Catch below handles that and the remaining rows are skipped.
                For lIndice = 0 To lDvNfTransporte.Count - 1
                    lLinha.Clear()

                    lLinha.Append("|D100|")
                    lLinha.Append("0") 'Preenchimento: Emitente do Conhecimento
                    lLinha.Append("|")
                    lLinha.Append("1") 'Tipo de Transporte: 1-Rodoviario
                    lLinha.Append("|")
                    ' Column values are appended as objects, so a DBNull field becomes an empty
                    ' field between the pipes.
                    lLinha.Append(lDvNfTransporte(lIndice)("Codigo do Participante"))
                    lLinha.Append("|")
                    lLinha.Append(lDvNfTransporte(lIndice)("Codigo do Modelo"))
                    lLinha.Append("|")
                    lLinha.Append("00") 'Situação: Documento regular
                    lLinha.Append("|")
                    lLinha.Append(lDvNfTransporte(lIndice)("Serie"))
                    lLinha.Append("|")
                    'Sub Serie
                    lLinha.Append("|")
                    lLinha.Append(lDvNfTransporte(lIndice)("Numero"))
                    lLinha.Append("|")
                    lLinha.Append(lDvNfTransporte(lIndice)("Chave da NFe"))
                    lLinha.Append("|")
                    ' The emission date fills both date fields, formatted as two-digit day,
                    ' two-digit month and four-digit year with no separators.
                    lLinha.Append(Format(lDvNfTransporte(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNfTransporte(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    ' The pattern gives at least one integer digit, exactly two decimals and no
                    ' thousands separator (1234.5 becomes 1234.50); the decimal mark follows the
                    ' current culture.
                    lLinha.Append(Format(lDvNfTransporte(lIndice)("Valor Total"), "#########0.00")) 'Valor do servico
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNfTransporte(lIndice)("Valor Desconto"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(lDvNfTransporte(lIndice)("Tipo de Frete"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNfTransporte(lIndice)("Valor Produtos"), "#########0.00"))
                    lLinha.Append("|")
                    ' The run of bare separators leaves the trailing fields of the line empty
                    ' while keeping the field count.
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoD += 1
                    lTotalD100 += 1

                    ' Each D100 line is immediately followed by its D190 lines. The row values are
                    ' converted implicitly to the parameter types, so a null in one of them
                    ' throws, and the Catch stops the loop.
                    GeraRegistroD190(lDvNfTransporte(lIndice)("Data da Emissao"), lDvNfTransporte(lIndice)("Codigo do Modelo"), lDvNfTransporte(lIndice)("Serie"), lDvNfTransporte(lIndice)("Numero"), lDvNfTransporte(lIndice)("Codigo do Participante"))
                Next

            End If

        Catch ex As Exception
            lErroGerarArquivo = True

            ' lSbSQL here holds the last query built, which comes from the D190 call for the
            ' previous row, not from this method.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD100 Erro ao gerar registro D100.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Sums the invoice header rows that match the given date, model, series, number and
    ''' participant and are not cancelled. With no GROUP BY, the aggregate returns a single row even
    ''' when nothing matches, so the loop normally runs once.
    ''' </summary>
    Private Sub GeraRegistroD190(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)
        Dim lDvNotaFiscalConsolidada As New DataView
        Dim lIndice As Short
        Dim lCFOP As String

        lblMensagem.Text = "Aguarde... Gerando Registro D190 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT ")
            ' The operation value adds the discount back to the total: a total of 900 with a
            ' discount of 100 gives VL_OPR 1000.
            lSbSQL.Append("SUM([Valor Total] + [Valor Desconto]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor BC ICMS ST]) AS VL_BC_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor ICMS ST]) AS VL_ICMS_ST, ")
            ' SUM(0) makes the reduction column always zero while keeping the same result shape as
            ' the other columns.
            lSbSQL.Append("SUM(0) AS VL_RED_BC, ")
            lSbSQL.Append("SUM([Valor IPI]) AS VL_IPI")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")

            ' When the company is 77, rows of companies 77 and 78 are summed together; for any
            ' other company, only that company's rows are summed.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            ' Date and text values go through the Prepara helpers for the target database, while
            ' the participant code is concatenated directly as an integer.
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))


            ' The result view replaces the empty one created in the declaration and is disposed
            ' after the loop.
            lDvNotaFiscalConsolidada = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            If lDvNotaFiscalConsolidada.Count > 0 Then
                For lIndice = 0 To lDvNotaFiscalConsolidada.Count - 1
                    lLinha.Clear()

                    lLinha.Append("|D190|")
                    ' The CST is fixed at "000", the CFOP is fixed at "1353" and the rate field is
                    ' left empty.
                    lLinha.Append("000")
                    lLinha.Append("|")
                    lCFOP = "1353"
                    lLinha.Append(lCFOP)
                    lLinha.Append("|")
                    'Aliquota do ICMS
                    lLinha.Append("|")
                    ' VL_ICMS_ST is not written to this line; it only feeds the accumulators
                    ' below.
                    lLinha.Append(Format(lDvNotaFiscalConsolidada(lIndice)("VL_OPR"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalConsolidada(lIndice)("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalConsolidada(lIndice)("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalConsolidada(lIndice)("VL_RED_BC"), "#########0.00"))
                    lLinha.Append("|")
                    'Outros Vencimentos
                    lLinha.Append("|")
                    '1	Consulta Saídas
                    '1.1	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS NO ESTADO DE MINAS GERAIS
                    '1.1.a	Devoluções com e sem substituição tributária

                    If lCFOP = "1410" Or lCFOP = "1411" Or lCFOP = "1414" Or lCFOP = "1415" Or lCFOP = "1600" Or lCFOP = "1661" Or lCFOP = "1662" Then
                        ' Same-state codes (first digit 1) accumulate in the slot lIndiceUfLocal,
                        ' and other-state codes (first digit 2) accumulate in slot 0.
                        lVlDevolST(lIndiceUfLocal) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")
                    End If

                    '1.2	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS EM OUTROS ESTADOS
                    '1.2.b	Devoluções com e sem substituição tributária
                    If lCFOP = "2410" Or lCFOP = "2411" Or lCFOP = "2414" Or lCFOP = "2415" Or lCFOP = "2660" Or lCFOP = "2661" Or lCFOP = "2662" Then
                        lVlDevolST(0) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")
                    End If

                    '2	OUTROS CRÉDITOS E RESSARCIMENTOS
                    If Mid(lCFOP, 1, 1) = "1" Then
                        '2.1	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS NO ESTADO DE MINAS GERAIS
                        If lCFOP <> "1410" And lCFOP <> "1411" And lCFOP <> "1414" And lCFOP <> "1415" And lCFOP <> "1600" And lCFOP <> "1661" And lCFOP <> "1662" Then
                            ' With the CFOP fixed at "1353", only this branch ever runs: the code
                            ' starts with "1" and is not in the return list, so each row's
                            ' VL_ICMS_ST is added to lVlOutCredST(lIndiceUfLocal), and the return,
                            ' 1603/2603 and 5/6 branches add nothing.
                            lVlOutCredST(lIndiceUfLocal) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")
                        End If
                    ElseIf Mid(lCFOP, 1, 1) = "2" Then
                        '2.5	RETORNOS DE BENEFICIAMENTO, CONSERTO, REPARO, DEVOLUÇÃO DE AMOSTRAS DE PRODUTOS, ARMAZENAGEM OU DE DEPÓSITO
                        '2.5.b	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS EM OUTROS ESTADOS
                        If lCFOP <> "2410" And lCFOP <> "2411" And lCFOP <> "2414" And lCFOP <> "2415" And lCFOP <> "2660" And lCFOP <> "2661" And lCFOP <> "2662" Then
                            lVlOutCredST(0) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")
                        End If
                    End If

                    If lCFOP = "1603" Then
                        '3	DEVOLUÇÃO DE MERCADORIA ISENTA OU NÃO TRIBUTADA 
                        '3.1	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS NO ESTADO DE MINAS GERAIS
                        lVlRessarcST(lIndiceUfLocal) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")
                    ElseIf lCFOP = "2603" Then
                        '3.2	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS EM OUTROS ESTADOS
                        lVlRessarcST(0) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")
                    End If

                    If Mid(lCFOP, 1, 1) = "5" Then
                        '5	SAÍDAS  não abrange saída CF
                        '5.1	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS NO ESTADO DE MINAS GERAIS
                        lVlRetencaoST(lIndiceUfLocal) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")

                    ElseIf Mid(lCFOP, 1, 1) = "6" Then
                        '5.2	OPERAÇÕES COM ESTABELECIMENTOS SITUADOS EM OUTROS ESTADOS
                        lVlRetencaoST(0) += lDvNotaFiscalConsolidada(lIndice)("VL_ICMS_ST")
                    End If

                    ' The line is written only after the accumulators are updated, so a failure
                    ' while summing drops this line as well.
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoD += 1
                    lTotalD190 += 1
                Next
            End If

            ' Dispose is reached only on the success path; when an exception occurs, the Catch
            ' skips it.
            lDvNotaFiscalConsolidada.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD190 Erro ao gerar registro D190.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' lDvNotaFiscalEnergia must already be loaded. This method disposes it at the end, so it has
    ''' to be reloaded before another call.
    ''' </summary>
    Private Sub GeraRegistroD500(ByVal pData As Date)
        Dim lIndice As Short

        lblMensagem.Text = "Aguarde... Gerando Registro D500 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            If lDvNotaFiscalEnergia.Count > 0 Then
                For lIndice = 0 To lDvNotaFiscalEnergia.Count - 1
                    lLinha.Clear()

                    lLinha.Append("|D500|")
                    ' The first two fields are fixed in the same way as in D100: "0" then "1".
                    lLinha.Append("0") 'Preenchimento: Emitente do Conhecimento
                    lLinha.Append("|")
                    lLinha.Append("1")
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia(lIndice)("Codigo do Participante"))
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia(lIndice)("Codigo do Modelo"))
                    lLinha.Append("|")
                    lLinha.Append("00") 'Situação: Documento regular
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia(lIndice)("Serie"))
                    lLinha.Append("|")
                    'Sub Serie
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia(lIndice)("Numero"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalEnergia(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalEnergia(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalEnergia(lIndice)("Valor Total"), "#########0.00"))
                    lLinha.Append("|")
                    'Valor do Desconto
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalEnergia(lIndice)("Valor Produtos"), "#########0.00"))
                    lLinha.Append("|")
                    ' Nine empty fields keep the consumption code in its position as the last
                    ' field of the line.
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia(lIndice)("Codigo de Consumo"))
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBlocoD += 1
                    lTotalD500 += 1

                    ' Each D500 line is immediately followed by its D590 lines, with the row
                    ' values converted implicitly to the callee's parameter types.
                    GeraRegistroD590(lDvNotaFiscalEnergia(lIndice)("Data da Emissao"), lDvNotaFiscalEnergia(lIndice)("Codigo do Modelo"), lDvNotaFiscalEnergia(lIndice)("Serie"), lDvNotaFiscalEnergia(lIndice)("Numero"), lDvNotaFiscalEnergia(lIndice)("Codigo do Participante"))
                Next
            End If

            lDvNotaFiscalEnergia.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            ' This method builds no SQL, so lSbSQL holds whatever query was built last by an
            ' earlier method.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD500 Erro ao gerar registro D500.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

End Class
