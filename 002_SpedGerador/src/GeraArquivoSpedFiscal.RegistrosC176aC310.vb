' Builds pipe-delimited Block C records of a SPED Fiscal file from the MovimentoNotaFiscalItem and
' MovimentoNotaFiscalCabecalho tables and writes them to lArquivoGravacao. Each routine clears and
' reuses the form-level lSbSQL for its query and lLinha for the line it builds. After each written
' line it raises lTotalBlocoC and the counter for that record type. GeraRegistroC190 also adds
' ICMS amounts into lVlTotDebitos and lVlTotCreditos according to the CFOP, and GeraRegistroC195
' writes its fixed line and then calls GeraRegistroC197. Every routine catches its own exceptions,
' sets lErroGerarArquivo and logs the error, so a failure ends only that routine and the caller
' has to read the flag.
Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

#Region "Declarações"
#End Region

#Region "Rotinas"
    ''' <summary>
    ''' Looks up the items of one entry document for a single product and decides from the first
    ''' matching row whether a C176 line is started in lLinha; pNumero, pCombustivel and
    ''' pEmissaoPropria are not used in the query or the checks.
    ''' </summary>
    Private Sub GeraRegistroC176(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, _
                                   ByVal pCodigoParticipante As Integer, ByVal pCombustivel As Boolean, ByVal pEmissaoPropria As Boolean, _
                                   ByVal pCodigoProduto As Integer)
        'No Caso de NOTA DE VENDA PARA CO,BUSTIVEL CONSUMIDA POR VEICULO RODOVIARIO DEVEDO
        'EMITIR UM REGISTO 0176
        Dim lCodigoParticipante As Integer
        Dim lDataView As New DataView
        ' Never assigned, so it keeps the Int16 default of zero and every check below reads only
        ' the first row of the ordered result.
        Dim lItem As Int16
        'Emissao Propria = Venda
        'Importante.. somente MAIS UM PARTICIPACAO COM REGISTO 0176
        Try
            'Busca Referencia Da Nota de Compra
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
            ' Company 77 is queried together with company 78, so the items of both are matched;
            ' any other company matches only its own rows.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            ' The value helpers format each parameter as a literal for the Azure database type
            ' before it is joined into the SQL text.
            lSbSQL.Append("   AND [Data da Entrada] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Produto] = " & pCodigoProduto.ToString)
            ' The ordering decides which item sits at row zero, the only row examined below: the
            ' lowest Ordem, and among ties the highest Numero.
            lSbSQL.Append(" ORDER BY Ordem, [Data da Entrada], Numero desc")
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            lLinha.Clear()

            If lDataView.Count > 0 Then
                ' Only the first character of the CFOP is compared, so "5102" and "2102" both
                ' pass, while "1102" and "6102" do not.
                If Microsoft.VisualBasic.Mid(lDataView(lItem)("CFOP"), 1, 1) = "5" Or Microsoft.VisualBasic.Mid(lDataView(lItem)("CFOP"), 1, 1) = "2" Then
                    ' The rate column is compared with the text "2"; the C176 tag is appended only
                    ' when both this test and the CFOP test hold.
                    If lDataView(lItem)("Aliquota ICMS") = "2" Then
                        lLinha.Append("|C176|")
                    End If
                End If
            End If
        Catch ex As Exception
            lErroGerarArquivo = True
            ' Logs the error text together with the SQL that was built, so the failing query can
            ' be run again by hand.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".GeraRegistroC176 Erro ao gerar registro C176.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one C190 summary line for each distinct combination of CST, CFOP and ICMS rate among
    ''' the non-cancelled items of one document. It also adds each line's ICMS into the running
    ''' debit or credit totals used later in the file.
    ''' </summary>
    Private Sub GeraRegistroC190(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, _
                                 ByVal pCodigoParticipante As Integer, _
                                 ByVal pValorFrete As Decimal, ByVal pValorSeguro As Decimal, ByVal pValorOutrasDespesas As Decimal, ByVal pValorAbatimentoNaoTributado As Decimal, _
                                 ByVal pValorBcIcmsSt As Decimal, ByVal pValorIcmsSt As Decimal, ByVal pNFeSaidaPorCupom As Boolean)
        Dim lIndice As Int16
        Dim lDataView As New DataView
        ' The label changes before the query runs, and DoEvents lets the form repaint while the
        ' slow query and loop are in progress.
        lblMensagem.Text = "Aguarde... Gerando Registro C190 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [CST do ICMS], CFOP, [Aliquota ICMS], ")
            ' Each SUM gets an alias that the loop below reads by name, so renaming an alias means
            ' changing the matching field lookup as well.
            lSbSQL.Append("SUM([Valor Total]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor BC ICMS ST]) AS VL_BC_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor ICMS ST]) AS VL_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor Nao Tributado Reducao BC ICMS]) AS VL_RED_BC, ")
            lSbSQL.Append("SUM([Valor IPI]) AS VL_IPI, ")
            lSbSQL.Append("SUM([Valor Desconto]) AS VL_DESC")

            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If

            lSbSQL.Append("   AND [Data da Entrada] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            ' Unlike the C176 query, this one also filters by document number, so the totals cover
            ' exactly one document.
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))

            ' Grouping and ordering on the same three columns gives one output line per
            ' combination in a stable order, for example CST 0 with CFOP 5102 at 17% and CST 60
            ' with CFOP 5405 at 0% become two lines.
            lSbSQL.Append(" GROUP BY [CST do ICMS], CFOP, [Aliquota ICMS]")
            lSbSQL.Append(" ORDER BY [CST do ICMS], CFOP, [Aliquota ICMS]")
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDataView.Count > 0 Then
                For lIndice = 0 To lDataView.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|C190|")
                    ' A positive CST is zero-padded to three digits, so 60 becomes "060"; zero or
                    ' a negative value is written as "000".
                    If lDataView(lIndice)("CST do ICMS") > 0 Then
                        lLinha.Append(Format(lDataView(lIndice)("CST do ICMS"), "000"))
                    Else
                        lLinha.Append(Format(0, "000"))
                    End If
                    lLinha.Append("|")
                    lLinha.Append(lDataView(lIndice)("CFOP"))
                    lLinha.Append("|")
                    ' Format uses the current culture's decimal separator, while the forced value
                    ' below is the fixed text "0,00".
                    lLinha.Append(Format(lDataView(lIndice)("Aliquota ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    If pNFeSaidaPorCupom Then
                        'Forçando Valor ORIGINAL VALOR TOTAL = VL_OPR = 0
                        lLinha.Append("0,00")
                    Else
                        ' A negative discount total replaces other expenses in the sum and is
                        ' added as a positive amount: VL_OPR 100, freight 10, insurance 5 and
                        ' VL_DESC -3 give 118.00. With VL_DESC at zero or above and other expenses
                        ' of 2, the same figures give 117.00.
                        If lDataView(lIndice)("VL_DESC") < 0 Then
                            lLinha.Append(Format(lDataView(lIndice)("VL_OPR") + pValorFrete + pValorSeguro + (lDataView(lIndice)("VL_DESC") * (-1)), "#########0.00"))
                        Else
                            lLinha.Append(Format(lDataView(lIndice)("VL_OPR") + pValorFrete + pValorSeguro + pValorOutrasDespesas, "#########0.00"))
                        End If
                    End If
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(lIndice)("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    '5605 ESTORNO EFETUADO '+ 1605 PRESTACAO COM REDUCAO DA BASE DE CALCULO
                    If Microsoft.VisualBasic.Mid(lDataView(lIndice)("CFOP"), 1, 1) = "5" Or Microsoft.VisualBasic.Mid(lDataView(lIndice)("CFOP"), 1, 1) = "6" Or (lDataView(lIndice)("CFOP") = "1605") Then
                        If lDataView(lIndice)("CFOP") <> "5605" Then
                            lVlTotDebitos += lDataView(lIndice)("VL_ICMS")
                        End If
                    End If
                    '2605 ESTORNO DE DEBITO + 2201 - DEVOLUCOES DE COMPRAS PARA COMERCIALIZACAO
                    If Microsoft.VisualBasic.Mid(lDataView(lIndice)("CFOP"), 1, 1) = "1" Or Microsoft.VisualBasic.Mid(lDataView(lIndice)("CFOP"), 1, 1) = "2" Or (lDataView(lIndice)("CFOP") = "5605") Then
                        ' The CFOP field is compared here with the number 1605 instead of the text
                        ' "1605", so the comparison is late-bound and converts the field value to
                        ' a number.
                        If lDataView(lIndice)("CFOP") <> 1605 Then
                            lVlTotCreditos += lDataView(lIndice)("VL_ICMS")
                        End If
                    End If
                    lLinha.Append(Format(lDataView(lIndice)("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    ' A positive caller value replaces the summed ST base on every line of the
                    ' document; zero or less keeps the value from the query.
                    If pValorBcIcmsSt > 0 Then
                        'Para Forçar campo BC ICMS ST = Vlr Total da Nota Fiscal.
                        lLinha.Append(Format(pValorBcIcmsSt, "#########0.00"))
                    Else
                        lLinha.Append(Format(lDataView(lIndice)("VL_BC_ICMS_ST"), "#########0.00"))
                    End If
                    lLinha.Append("|")
                    If pValorIcmsSt > 0 Then
                        'Para Forçar campo VL_ICMS_ST = Vlr Total da Nota Fiscal.
                        lLinha.Append(Format(pValorIcmsSt, "#########0.00"))
                    Else
                        lLinha.Append(Format(lDataView(lIndice)("VL_ICMS_ST"), "#########0.00"))
                    End If
                    lLinha.Append("|")
                    ' The caller's non-taxed rebate is added to the summed reduced-base amount on
                    ' every grouped line of the document, not only the first.
                    lLinha.Append(Format(lDataView(lIndice)("VL_RED_BC") + pValorAbatimentoNaoTributado, "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(lIndice)("VL_IPI"), "#########0.00"))
                    lLinha.Append("|")
                    ' The second delimiter leaves an empty last field before the end of the line.
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    'Bloco C
                    lTotalBlocoC += 1
                    lTotalC190 += 1
                Next
            End If
            lDataView.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".GeraRegistroC190 Erro ao gerar registro C190.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a single fixed C195 line and then produces the C197 lines that follow it. Because
    ''' C197 catches its own errors, a failure there does not reach this routine's handler.
    ''' </summary>
    Private Sub GeraRegistroC195()
        lblMensagem.Text = "Aguarde... Gerando Registro C195"
        Application.DoEvents()

        '    FORMATO.: |AJUSTE|
        '     CAMPOS..: 
        '1. REG – Texto fixo contendo “C195”.

        Try
            lLinha.Clear()
            lLinha.Append("|C195|")
            ' The two fields are fixed text "1" and "1"; nothing about the document is taken from
            ' the data.
            lLinha.Append("1|")
            lLinha.Append("1|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            'Bloco C
            lTotalBlocoC += 1
            lTotalC195 += 1
            ' C197 lines must come right after their C195 line, so the call sits after the write
            ' and the counter updates.
            GeraRegistroC197()
        Catch ex As Exception
            lErroGerarArquivo = True
            ' No SQL is built here, so the log gets an empty detail string.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".GeraRegistroC195 Erro ao gerar registro C195.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the C197 adjustment lines from entry items. Only company 38 with invoice number 2018
    ''' writes lines.
    ''' </summary>
    Private Sub GeraRegistroC197()
        Dim lIndice As Int16
        Dim lSeparador As String = ""
        Dim lDataView As New DataView
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro C197"
            Application.DoEvents()
            lSbSQL.Clear()
            ' The query is not limited by date or participant, so every item row that matches the
            ' company and number filters is read.
            lSbSQL.Append("SELECT empresa, numero, [codigo do produto], [Valor BC ICMS ST], [Valor BC ICMS], [Aliquota ICMS], [Valor ICMS], [Valor ICMS ST], Entrada, CFOP, [CST do ICMS]")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("AND numero = 2018")
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovNotaFiscalItem").Tables(0).DefaultView
            If lDataView.Count > 0 Then
                For lIndice = 0 To lDataView.Count - 1
                    'Segundo informação da equipe do cliente, que adquire produtos para revenda. Os fornecedores depois de 
                    'novembro do ano passado, iniciaram a adesão a opção do Simples Nacional, e por esse motivo não cobram ICMS.
                    'E acabou necessitando de um ajuste fiscal para relacionar esses créditos de compra, deixando apenas o remanescente para ser venda.
                    'Segue abaixo a informação do contador:
                    '"Sugiro Natureza de operação: “12 Ajuste efetuado em razão de fornecedor ser optante do Simples Nacional”.
                    'O Registro 0220 para este ajuste, não deve ser efetuado, pois foi para ajustar saldo DE PROPRIOS
                    'Registro C197 – OUTRAS INFORMAÇÕES DO ICMS

                    If lDataView(lIndice)("Entrada") Then
                        ' Rows that fail this test write nothing, so only qualifying rows
                        ' produce a C197 line.
                        If gFuncoesDiversas.gEmpresaAzure = 38 And lDataView(lIndice)("numero") = 2018 Then
                            lLinha.Clear()
                            lLinha.Append("|C197|")
                            ' The adjustment code and the long description below are fixed text
                            ' written the same for every qualifying row; only the product, base,
                            ' rate and ICMS come from the item.
                            lLinha.Append("GO10009029|")
                            lLinha.Append("Crédito de ICMS informado em documento fiscal emitido pelo contribuinte optante do Simples Nacional, inclusive na devolução, nos termos do art. 23 da LC 123/06 - LC nº 123/2006 e Art. 2º da Resolução CGSN nº 53/08 01012009|")
                            lLinha.Append(lDataView(lIndice)("codigo do produto"))
                            lLinha.Append("|")
                            ' Uses the ordinary ICMS base when it is positive and falls back to
                            ' the ST base otherwise, so a row with base 0 and ST base 250 writes
                            ' 250.00.
                            If lDataView(lIndice)("Valor BC ICMS") > 0 Then
                                lLinha.Append(Format(lDataView(lIndice)("Valor BC ICMS"), "#########0.00"))
                                lLinha.Append("|")
                            Else
                                ' Base de Cálculo do ICMS da Substituição Tributária
                                lLinha.Append(Format(lDataView(lIndice)("Valor BC ICMS ST"), "#########0.00"))
                                lLinha.Append("|")
                            End If
                            lLinha.Append(Format(lDataView(lIndice)("Aliquota ICMS"), "#########0.00"))
                            lLinha.Append("|")

                            If lDataView(lIndice)("Valor ICMS") > 0 Then
                                lLinha.Append(Format(lDataView(lIndice)("Valor ICMS"), "#########0.00"))
                                lLinha.Append("|")
                            Else
                                lLinha.Append(Format(lDataView(lIndice)("Valor ICMS"), "#########0.00"))
                                lLinha.Append("|")
                            End If
                            'Foi retirado esse crédito.
                            lVlIcmsNotaFiscalItem = lDataView(lIndice)("Valor ICMS")
                            ' This extra delimiter, after the one closing the ICMS field, leaves
                            ' an empty last field.
                            lLinha.Append("|")
                            lArquivoGravacao.WriteLine(lLinha.ToString)
                            'Bloco C
                            lTotalBlocoC += 1
                            lTotalC197 += 1
                        End If
                    End If

                Next
            End If
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".GeraRegistroC197 Erro ao gerar registro C197.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one C300 summary line for each model and series of the non-cancelled exit headers of
    ''' model code "02" on the given date. Each line carries the number range and the totals.
    ''' </summary>
    Private Sub GeraRegistroC300(ByVal pData As DateTime)
        Dim lIndice As Int16
        Dim lDataView As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C300 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            ' MIN and MAX of Numero give the first and last number issued for each series that
            ' day, and the three sums give the document, PIS and COFINS totals.
            lSbSQL.Append("SELECT [Codigo do Modelo], Serie, MIN(Numero) AS [Numero Inicial], MAX(Numero) AS [Numero Final], ")
            lSbSQL.Append("SUM([Valor Total]) AS VL_DOC, SUM([Valor PIS]) AS VL_PIS, SUM([Valor COFINS]) AS VL_COFINS ")

            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure)
            lSbSQL.Append("   AND [Data da Entrada ou Saida] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            ' Only exit documents that are not cancelled are summed here; cancelled ones are
            ' listed one by one in C310.
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))

            lSbSQL.Append(" GROUP BY [Codigo do Modelo], Serie")
            lSbSQL.Append(" ORDER BY [Codigo do Modelo], Serie")
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            If lDataView.Count > 0 Then
                For lIndice = 0 To lDataView.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|C300|")
                    lLinha.Append(lDataView(lIndice)("Codigo do Modelo"))
                    lLinha.Append("|")
                    lLinha.Append(lDataView(lIndice)("Serie"))
                    lLinha.Append("|")
                    ' This delimiter leaves an empty field between the series and the first
                    ' number.
                    lLinha.Append("|")
                    lLinha.Append(lDataView(lIndice)("Numero Inicial"))
                    lLinha.Append("|")
                    lLinha.Append(lDataView(lIndice)("Numero Final"))
                    lLinha.Append("|")
                    ' The field uses the date passed in rather than a database column, formatted
                    ' as two-digit day and month followed by the four-digit year with no
                    ' separators.
                    lLinha.Append(Format(pData, "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(lIndice)("VL_DOC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(lIndice)("VL_PIS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDataView(lIndice)("VL_COFINS"), "#########0.00"))
                    lLinha.Append("|")
                    ' The second delimiter leaves an empty last field, as in C190.
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    'Bloco C
                    lTotalBlocoC += 1
                    lTotalC300 += 1
                Next
            End If
            lDataView.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".GeraRegistroC300 Erro ao gerar registro C300.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one C310 line for each cancelled exit header of model code "02" on the given date.
    ''' The filters match C300 except that Cancelada is true and there is no grouping.
    ''' </summary>
    Private Sub GeraRegistroC310(ByVal pData As DateTime)
        Dim lIndice As Int16
        Dim lDataView As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro C310 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Numero ")

            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure)
            lSbSQL.Append("   AND [Data da Entrada ou Saida] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' The mirror of the C300 filter: the documents left out of the C300 totals are the
            ' ones listed here.
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))

            ' Ordering by number lists the cancelled documents in ascending sequence.
            lSbSQL.Append(" ORDER BY Numero")
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            If lDataView.Count > 0 Then
                For lIndice = 0 To lDataView.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|C310|")
                    ' Each line holds only the document number between the tag and the closing
                    ' delimiter.
                    lLinha.Append(lDataView(lIndice)("Numero"))
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    'Bloco C
                    lTotalBlocoC += 1
                    lTotalC310 += 1
                Next
            End If
            lDataView.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            ' A failure logs the SQL and sets the error flag, and any C310 lines already written
            ' for that date stay in the file.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".GeraRegistroC310 Erro ao gerar registro C310.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
        End Try
    End Sub
#End Region

End Class
