Imports System.io
Imports System.Text

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    Private Sub oldGeraRegistroC590(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)
        'Movimento de Notas - Por Itens
        Dim i As Int16
        Dim lDvMovimentoNotasCabecalho As New DataView
        ' Energy ("E") takes 1253; water, gas and telephone take 1949.
        Dim lModeloDocFiscal As String = ""

        ' DoEvents lets the label repaint during long work, and other UI events may run here too.
        lblMensagem.Text = "Aguarde... Gerando Registro C590 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Agua Energia Gas Telefone], ")
            ' The discount is added back to get the operation value, e.g. total 90.00 plus
            ' discount 10.00 gives VL_OPR 100.00.
            lSbSQL.Append("SUM([Valor Total] + [Valor Desconto]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor BC ICMS ST]) AS VL_BC_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor ICMS ST]) AS VL_ICMS_ST, ")
            ' A constant zero keeps the column present, so VL_RED_BC is always written as 0.00.
            lSbSQL.Append("SUM(0) AS VL_RED_BC, ")
            lSbSQL.Append("SUM([Valor IPI]) AS VL_IPI")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' For company 77, rows of company 78 are summed as well.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            ' Cancelled invoices are left out of every sum.
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' One output line per utility type found for the document, in a fixed order.
            lSbSQL.Append(" GROUP BY [Agua Energia Gas Telefone]")
            lSbSQL.Append(" ORDER BY [Agua Energia Gas Telefone]")
            lDvMovimentoNotasCabecalho = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView
            ' With no matching rows, nothing is written and no counter changes.
            If lDvMovimentoNotasCabecalho.Count > 0 Then
                ' i is Int16, so more than 32767 rows overflows when the loop limit is converted.
                ' The Catch below then sets the error flag.
                For i = 0 To lDvMovimentoNotasCabecalho.Count - 1
                    lLinha.Clear()
                    'Registro C590: Registro Analítico do Documento (Código 21 e 22)
                    lLinha.Append("|C590|")
                    '01 - REG: Texto fixo contendo "C590"
                    lLinha.Append("000")
                    lLinha.Append("|")
                    '02 - CST_ICMS: Código da Situação Tributária, conforme a Tabela indicada no item 4.3.1
                    If lDvMovimentoNotasCabecalho(i).Item("Agua Energia Gas Telefone") = "E" Then lModeloDocFiscal = "1253"
                    If lDvMovimentoNotasCabecalho(i).Item("Agua Energia Gas Telefone") <> "E" Then lModeloDocFiscal = "1949"
                    lLinha.Append(lModeloDocFiscal)
                    lLinha.Append("|")
                    '03 - CFOP: Código Fiscal de Operação e Prestação
                    lLinha.Append("|")
                    '04 - ALIQ_ICMS: Alíquota do ICMS
                    '05 - VL_OPR: Valor da operação no CFOP
                    lLinha.Append(Format(lDvMovimentoNotasCabecalho(i).Item("VL_OPR"), "#########0.00"))
                    lLinha.Append("|")
                    '06 - VL_BC_ICMS: Parcela correspondente ao "Valor da base de cálculo do ICMS"
                    lLinha.Append(Format(lDvMovimentoNotasCabecalho(i).Item("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    '07 - VL_ICMS: Parcela correspondente ao "Valor do ICMS"
                    lLinha.Append(Format(lDvMovimentoNotasCabecalho(i).Item("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    '08 - VL_BC_ICMS_ST: Parcela correspondente ao "Valor da base de cálculo do ICMS" da substituição tributária
                    lLinha.Append(Format(lDvMovimentoNotasCabecalho(i).Item("VL_BC_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    '09 - VL_ICMS_ST: Parcela correspondente ao valor creditado/debitado do ICMS da substituição tributária
                    lLinha.Append(Format(lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    '10 - VL_RED_BC: Parcela correspondente à "Valor não tributado em função da Redução da Base de Cálculo do ICMS"
                    lLinha.Append(Format(lDvMovimentoNotasCabecalho(i).Item("VL_RED_BC"), "#########0.00"))
                    lLinha.Append("|")
                    '11 - VL_IPI: Valor do IPI vinculado à operação
                    lLinha.Append("|")
                    '12 - COD_OBS: Código da observação do lançamento fiscal (campo 02 do Registro 0460)
                    If lModeloDocFiscal = "1410" Or lModeloDocFiscal = "1411" Or
                        lModeloDocFiscal = "1414" Or lModeloDocFiscal = "1415" Or
                        lModeloDocFiscal = "1600" Or lModeloDocFiscal = "1661" Or
                        lModeloDocFiscal = "1662" Then
                        ' These code lists must stay in step with the exclusion lists below, or an
                        ' amount is counted twice or not at all.
                        lVlDevolST(lIndiceUfLocal) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                    End If
                    If lModeloDocFiscal = "2410" Or lModeloDocFiscal = "2411" Or
                        lModeloDocFiscal = "2414" Or lModeloDocFiscal = "2415" Or
                        lModeloDocFiscal = "2660" Or lModeloDocFiscal = "2661" Or
                        lModeloDocFiscal = "2662" Then
                        lVlDevolST(0) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                    End If
                    ' Both codes set above start with "1" and neither is in the exclusion list, so
                    ' each row's VL_ICMS_ST goes to lVlOutCredST(lIndiceUfLocal). For example,
                    ' 12.50 on an "E" row adds 12.50 there. Codes starting with "2" go to index 0.
                    If Mid(lModeloDocFiscal, 1, 1) = "1" Then
                        If lModeloDocFiscal <> "1410" And lModeloDocFiscal <> "1411" And
                            lModeloDocFiscal <> "1414" And lModeloDocFiscal <> "1415" And
                            lModeloDocFiscal <> "1600" And lModeloDocFiscal <> "1661" And
                            lModeloDocFiscal <> "1662" Then
                            lVlOutCredST(lIndiceUfLocal) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                        End If
                    ElseIf Mid(lModeloDocFiscal, 1, 1) = "2" Then
                        If lModeloDocFiscal <> "2410" And lModeloDocFiscal <> "2411" And
                            lModeloDocFiscal <> "2414" And lModeloDocFiscal <> "2415" And
                            lModeloDocFiscal <> "2660" And lModeloDocFiscal <> "2661" And
                            lModeloDocFiscal <> "2662" Then
                            lVlOutCredST(0) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                        End If
                    End If
                    ' "1603" and "2603" are not in the exclusion lists above, so a row with either
                    ' code adds to both lVlOutCredST and lVlRessarcST.
                    If lModeloDocFiscal = "1603" Then
                        lVlRessarcST(lIndiceUfLocal) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                    ElseIf lModeloDocFiscal = "2603" Then
                        lVlRessarcST(0) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                    End If
                    If Mid(lModeloDocFiscal, 1, 1) = "5" Then
                        lVlRetencaoST(lIndiceUfLocal) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                    ElseIf Mid(lModeloDocFiscal, 1, 1) = "6" Then
                        lVlRetencaoST(0) += lDvMovimentoNotasCabecalho(i).Item("VL_ICMS_ST")
                    End If
                    ' Counters rise only after the line is written, which keeps the C990 total
                    ' equal to the lines actually in the file.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoC += 1
                    lTotalC590 += 1
                Next
            End If
            ' Reached only when no exception occurred.
            lDvMovimentoNotasCabecalho.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC590 Erro ao gerar registro C590.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

    Private Sub GeraRegistroC990()
        lblMensagem.Text = "Aguarde... Gerando Registro C990"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|C990|")
            ' Incremented before it is written, so the count includes this C990 line itself. If 7
            ' block C lines came before, the line reads |C990|8|. This must run after every other
            ' block C record.
            lTotalBlocoC += 1
            lLinha.Append(lTotalBlocoC)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalC990 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC990 Erro ao gerar registro C990.", Err.Description, "")
        End Try
    End Sub

    Private Sub GeraRegistroD001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro D001"
            Application.DoEvents()
            lLinha.Clear()
            lLinha.Append("|D001|")
            'Indicador do movimento:
            '0- Bloco com dados informados;
            '1- Bloco sem dados informados.
            lLinha.Append("1")
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            ' D001 counts toward the block D total.
            lTotalBlocoD += 1
            lTotalD001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD001 Erro ao gerar registro D001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' pData is used only in the status message; the documents come from lDsNfTransporte.
    ''' </summary>
    Private Sub GeraRegistroD100(ByVal pData As Date)
        Dim i As Int16
        ' This is outside the Try, so if lDsNfTransporte has not been loaded, the exception
        ' reaches the caller without being logged here.
        Dim lDvNfTransporte As DataView = lDsNfTransporte.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro D100 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            If lDvNfTransporte.Count > 0 Then
                For i = 0 To lDvNfTransporte.Count - 1
                    ' IND_OPER 0, IND_EMIT 1 and COD_SIT 00 are fixed for every document written
                    ' here.
                    lLinha.Clear()
                    'Registro D100: Nota Fiscal de Serviço de Transporte (Código 07, 08 e 8B); Conhecimentos de Transporte Rodoviário de Cargas (Código 010); Conhecimentos de Transporte de Cargas (Código 011); Bilhete de Passagem Rodoviário (Código 13); Bilhete de Passagem Aquaviário (Código 14); Bilhete de Passagem e Nota de Bagagem (Código 15); Bilhete de Passagem Ferroviário (Código 16); Resumo de Movimento Diário (Código 18); Conhecimento de Transporte Aquaviário de Cargas (Código 08); Conhecimento Aéreo (Código 10); e Conhecimento de Transporte Ferroviário de Cargas (Código 11) e Nota Fiscal de Serviço de Comunicação (Código 21) e Nota Fiscal de Serviço de Telecomunicação (Código 22) - não preencher esta parte (ICMS) conforme item 3.3 (Nota Fiscal de Serviço de Transporte (Código 07, 08 e 8B) e Nota Fiscal de Serviço de Comunicação (Código 21) e Nota Fiscal de Serviço de Telecomunicação (Código 22))
                    lLinha.Append("|D100|")
                    '01 - IND_OPER: Indicador do tipo de operação:
                    '0- Serviço Tomado;
                    '1- Serviço Prestado.
                    lLinha.Append("0")
                    lLinha.Append("|")
                    '02 - IND_EMIT: Indicador do tipo de emitente:
                    '0- Emissão própria;
                    '1- Terceiros.
                    lLinha.Append("1")
                    lLinha.Append("|")
                    '03 - COD_PART: Código do participante (campo 02 do Registro 0150): do tomador ou prestador
                    lLinha.Append(lDvNfTransporte(i).Item("Codigo do Participante"))
                    lLinha.Append("|")
                    '04 - COD_MOD: Código do modelo do documento fiscal, conforme a Tabela 4.1.1
                    lLinha.Append(lDvNfTransporte(i).Item("Codigo do Modelo"))
                    lLinha.Append("|")
                    '05 - COD_SIT: Código da situação do documento fiscal, conforme a Tabela 4.1.2
                    lLinha.Append("00")
                    lLinha.Append("|")
                    '06 - SER: Série do documento fiscal
                    lLinha.Append(lDvNfTransporte(i).Item("Serie"))
                    lLinha.Append("|")
                    '07 - SUB: Subsérie do documento fiscal
                    lLinha.Append("|")
                    '08 - NUM_DOC: Número do documento fiscal
                    lLinha.Append(lDvNfTransporte(i).Item("Numero"))
                    lLinha.Append("|")
                    '09 - CHV_CTE: Chave do conhecimento de transporte eletrônico, conforme o Manual de Orientação contribuinte - versão 1.1
                    lLinha.Append(lDvNfTransporte(i).Item("Chave da NFe"))
                    lLinha.Append("|")
                    '10 - DT_DOC: Data da emissão do documento fiscal
                    lLinha.Append(Format(lDvNfTransporte(i).Item("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    '11 - DT_A_P: Data da entrada ou da saída
                    lLinha.Append(Format(lDvNfTransporte(i).Item("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    '12 - TP_DOC: Tipo do conhecimento de transporte, conforme Tabela 4.5.1
                    lLinha.Append("|")
                    '13 - COD_MUN_ORIG: Código do município de origem do serviço, conforme a Tabela 3.2.2
                    lLinha.Append("|")
                    '16 - VL_DOC: Valor total do documento fiscal
                    lLinha.Append(Format(lDvNfTransporte(i).Item("Valor Total"), "#########0.00"))
                    lLinha.Append("|")
                    '17 - VL_DESC: Valor total do desconto
                    lLinha.Append(Format(lDvNfTransporte(i).Item("Valor Desconto"), "#########0.00"))
                    lLinha.Append("|")
                    '18 - IND_FRT: Indicador do tipo do frete conforme o Conhecimento de Transporte:
                    '0- Contratação do Frete por conta do Remetente (CIF);
                    '1- Contratação do Frete por conta do Destinatário (FOB).
                    lLinha.Append(lDvNfTransporte(i).Item("Tipo de Frete"))
                    lLinha.Append("|")
                    '19 - VL_SERV: Informar o valor da prestação do serviço 
                    lLinha.Append(Format(lDvNfTransporte(i).Item("Valor Produtos"), "#########0.00"))
                    lLinha.Append("|")
                    '20 - VL_BC_ICMS: Informar o valor da base de cálculo do ICMS
                    lLinha.Append("|")
                    '21 - VL_ICMS: Informar o valor do ICMS
                    lLinha.Append("|")
                    '22 - VL_NT: Informar o valor total dos documentos fiscais emitidos com o CST 50 (ex: vale pedágio)
                    lLinha.Append("|")
                    '23 - COD_INF: Informar o código da informação complementar do documento fiscal (campo 02 do Registro 0450)
                    lLinha.Append("|")
                    '24 - COD_CTA: Código da conta analítica contábil debitada/creditada
                    lLinha.Append("|")
                    '25 - TP_ASSINANTE: Código do tipo de assinante:
                    '1-Comercial/Industrial
                    '2-Poder Público
                    '3-Residencial/Pessoal
                    '4-Público, indicado para Órgãos Públicos Federais, Estaduais e Municipais e Entidades da Administração Indireta do Poder Público, ou ainda quando a Empresa utilizar em sua atividade-fim, por exemplo: hotéis, restaurantes.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    ' The D100 line is written and counted before its D190 lines, so they follow
                    ' it directly in the file.
                    lTotalBlocoD += 1
                    lTotalD100 += 1

                    ' One D190 call per document, passing that document's key fields.
                    GeraRegistroD190(lDvNfTransporte(i).Item("Data da Emissao"),
                                     lDvNfTransporte(i).Item("Codigo do Modelo"),
                                     lDvNfTransporte(i).Item("Serie"),
                                     lDvNfTransporte(i).Item("Numero"),
                                     lDvNfTransporte(i).Item("Codigo do Participante"))

                Next
            End If
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD100 Erro ao gerar registro D100.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub
End Class
