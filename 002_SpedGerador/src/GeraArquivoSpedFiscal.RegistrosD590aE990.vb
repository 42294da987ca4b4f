' Writes pipe-delimited lines of the fiscal file: D590 and D990, which close block D, and E001
' through E990, which form block E. Each line is built in the shared StringBuilder lLinha and
' written to lArquivoGravacao. Besides writing lines, D590 adds ICMS-ST amounts into arrays
' indexed by state slot (lVlDevolST, lVlOutCredST, lVlRessarcST, lVlRetencaoST), and E210 later
' reads those same slots, so D590 has to run for the documents before E210 runs. Each writer adds
' to its block total (lTotalBlocoD or lTotalBlocoE) and to its own record counter, and D990 and
' E990 print the block total including themselves, so they come last in their block. E110 works
' out the ICMS balance from class-level totals and calls E116 itself when tax is due. Every method
' catches its own exceptions, sets lErroGerarArquivo and logs, so generation carries on past a
' failed record.
Imports System.Text
Imports BrabeRio
Imports System.IO

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sums the non-cancelled header rows of one document, grouped by the utility-type column, and
    ''' writes one D590 line per group; the group letter picks the operation code, and that code
    ''' sends the group's VL_ICMS_ST into the per-state ST accumulators.
    ''' </summary>
    Private Sub GeraRegistroD590(ByVal pData As DateTime, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)
        Dim lContador As Short
        Dim lDataView As New DataView
        Dim lTipoPrestadorComunicacao As String
        '
        lTipoPrestadorComunicacao = ""
        '
        lblMensagem.Text = "Aguarde... Gerando Registro D590 (" & Format(pData, "dd/MM/yyyy") & ")"
        ' DoEvents lets the form repaint the status label before the blocking query; the other
        ' writers below do the same before their work.
        Application.DoEvents()
        '
        Try
            '
            lSbSQL.Clear()
            ' VL_OPR adds the discount back onto the total, e.g. a total of 90.00 with a discount
            ' of 10.00 gives 100.00; VL_RED_BC is zero for every group because it sums a constant.
            lSbSQL.Append("SELECT [Agua Energia Gas Telefone], ")
            lSbSQL.Append("SUM([Valor Total] + [Valor Desconto]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor BC ICMS ST]) AS VL_BC_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor ICMS ST]) AS VL_ICMS_ST, ")
            lSbSQL.Append("SUM(0) AS VL_RED_BC, ")
            lSbSQL.Append("SUM([Valor IPI]) AS VL_IPI")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' For company 77 the filter also takes in company 78's rows, so both appear in the
            ' same D590 lines.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            ' Rows must match the exact issue date, model, series, number and participant; each
            ' value is formatted by the Prepara* helpers for the bdEnumAzure dialect before it is
            ' put into the SQL text.
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Grouping gives one result row, and so one D590 line, per distinct utility letter,
            ' and the ordering writes the lines in letter order.
            lSbSQL.Append(" GROUP BY [Agua Energia Gas Telefone]")
            lSbSQL.Append(" ORDER BY [Agua Energia Gas Telefone]")
            ' Only the first table's default view of the returned DataSet is read.
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView
            ' When no rows match, nothing is written and no counter or accumulator changes.
            If lDataView.Count > 0 Then
                For lContador = 0 To lDataView.Count - 1
                    '
                    lLinha.Clear()
                    lLinha.Append("|D590|")
                    '
                    If gFuncoesDiversas.gEmpresaAzure = 83 Then
                        lLinha.Append("090")
                        lLinha.Append("|")
                    Else
                        lLinha.Append("000")
                        lLinha.Append("|")
                    End If
                    '
                    lTipoPrestadorComunicacao = ""
                    ' A, E and T map to fixed codes; any other value leaves the code empty, and
                    ' the code's first digit then decides which ST accumulators receive the
                    ' amount.
                    If lDataView(lContador)("Agua Energia Gas Telefone") = "A" Then
                        lTipoPrestadorComunicacao = "1949" '--> Água canalizada
                    ElseIf lDataView(lContador)("Agua Energia Gas Telefone") = "E" Then
                        lTipoPrestadorComunicacao = "1253" '--> Fornecimento de energia elétrica
                    ElseIf lDataView(lContador)("Agua Energia Gas Telefone") = "T" Then
                        lTipoPrestadorComunicacao = "1303" '--> Serviço de telecomunicações
                    End If
                    lLinha.Append(lTipoPrestadorComunicacao)
                    lLinha.Append("|")
                    '
                    lLinha.Append("|")
                    ' The pattern gives at least one integer digit and exactly two decimals, with
                    ' the current culture's separator: 1234.5 prints as 1234.50 and 0 as 0.00.
                    lLinha.Append(Format(lDataView(lContador)("VL_OPR"), "#########0.00"))
                    lLinha.Append("|")
                    '
                    lLinha.Append(Format(lDataView(lContador)("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    '
                    lLinha.Append(Format(lDataView(lContador)("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    '
                    lLinha.Append(Format(lDataView(lContador)("VL_BC_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    '
                    lLinha.Append(Format(lDataView(lContador)("VL_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    '
                    lLinha.Append(Format(lDataView(lContador)("VL_RED_BC"), "#########0.00"))
                    lLinha.Append("|")
                    '
                    lLinha.Append("|")
                    '
                    'CREDITO/RECUPERACAO DE ICMS RETIDO ANTERIORMENTE POR SUBSTITUIÇÃO TRIBUTÁRIA
                    '
                    'DEVOLUÇÃO
                    If lTipoPrestadorComunicacao = "1410" Or lTipoPrestadorComunicacao = "1411" Or lTipoPrestadorComunicacao = "1414" Or lTipoPrestadorComunicacao = "1415" Or lTipoPrestadorComunicacao = "1600" Or lTipoPrestadorComunicacao = "1661" Or lTipoPrestadorComunicacao = "1662" Then
                        '--> devolução de mercadoria recebida com retenção do ICMS por ST, para o Estado
                        lVlDevolST(lIndiceUfLocal) += lDataView(lContador)("VL_ICMS_ST")
                    End If
                    ' Codes starting with 1 credit slot lIndiceUfLocal and codes starting with 2
                    ' credit slot 0 in each accumulator; GeraRegistroE210 later reads whichever
                    ' slot it is given.
                    If lTipoPrestadorComunicacao = "2410" Or lTipoPrestadorComunicacao = "2411" Or lTipoPrestadorComunicacao = "2414" Or lTipoPrestadorComunicacao = "2415" Or lTipoPrestadorComunicacao = "2660" Or lTipoPrestadorComunicacao = "2661" Or lTipoPrestadorComunicacao = "2662" Then
                        '--> devolução de mercadoria recebida com retenção do ICMS por ST, para fora do Estado
                        lVlDevolST(0) += lDataView(lContador)("VL_ICMS_ST")
                    End If
                    'OUTROS CREDITOS
                    If Mid(lTipoPrestadorComunicacao, 1, 1) = "1" Then
                        '--> Ajuste/outros créditos relacionados a ST, para o Estado
                        If lTipoPrestadorComunicacao <> "1410" And lTipoPrestadorComunicacao <> "1411" And lTipoPrestadorComunicacao <> "1414" And lTipoPrestadorComunicacao <> "1415" And lTipoPrestadorComunicacao <> "1600" And lTipoPrestadorComunicacao <> "1661" And lTipoPrestadorComunicacao <> "1662" Then
                            ' Worked example: letter E maps to 1253, which starts with 1 and is
                            ' not in the return list, so the group's VL_ICMS_ST is added to
                            ' lVlOutCredST at lIndiceUfLocal.
                            lVlOutCredST(lIndiceUfLocal) += lDataView(lContador)("VL_ICMS_ST")
                        End If
                    ElseIf Mid(lTipoPrestadorComunicacao, 1, 1) = "2" Then
                        '--> Ajuste/outros créditos relacionados a ST, fora para o Estado
                        If lTipoPrestadorComunicacao <> "2410" And lTipoPrestadorComunicacao <> "2411" And lTipoPrestadorComunicacao <> "2414" And lTipoPrestadorComunicacao <> "2415" And lTipoPrestadorComunicacao <> "2660" And lTipoPrestadorComunicacao <> "2661" And lTipoPrestadorComunicacao <> "2662" Then
                            lVlOutCredST(0) += lDataView(lContador)("VL_ICMS_ST")
                        End If
                    End If
                    'RESSARCIMENTO
                    If lTipoPrestadorComunicacao = "1603" Then
                        '--> Ressarcimento de de ST, para o Estado
                        lVlRessarcST(lIndiceUfLocal) += lDataView(lContador)("VL_ICMS_ST")
                    ElseIf lTipoPrestadorComunicacao = "2603" Then
                        '--> Ressarcimento de ST, para fora do Estado
                        lVlRessarcST(0) += lDataView(lContador)("VL_ICMS_ST")
                    End If
                    '
                    'RETENCAO DE ICMS ST
                    If Mid(lTipoPrestadorComunicacao, 1, 1) = "5" Then
                        '--> Retenção de ICMS ST, para o Estado
                        lVlRetencaoST(lIndiceUfLocal) += lDataView(lContador)("VL_ICMS_ST")
                    ElseIf Mid(lTipoPrestadorComunicacao, 1, 1) = "6" Then
                        '--> Retenção de ICMS ST, fora do Estado
                        lVlRetencaoST(0) += lDataView(lContador)("VL_ICMS_ST")
                    End If
                    ' The line is written only after the row's amounts are accumulated, so an
                    ' exception on one row leaves that row unwritten while earlier rows stay in
                    ' the file.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    ' Each D590 line counts toward the block D total that GeraRegistroD990 prints.
                    lTotalBlocoD += 1
                    lTotalD590 += 1
                Next lContador
            End If
            lDataView.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            ' Sets lErroGerarArquivo and logs the SQL text that was being run.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD590 Erro ao gerar registro D590.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
        '
    End Sub

    ''' <summary>
    ''' Closes block D with its line count. The total is incremented before it is appended, so the
    ''' count includes this D990 line: 40 earlier block D lines produce |D990|41|.
    ''' </summary>
    Private Sub GeraRegistroD990()
        '
        lblMensagem.Text = "Aguarde... Gerando Registro D990"
        Application.DoEvents()
        '
        Try
            lLinha.Clear()
            lLinha.Append("|D990|")
            lTotalBlocoD += 1
            lLinha.Append(lTotalBlocoD)
            lTotalD990 += 1
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD990 Erro ao gerar registro D990.", Err.Description, "")
        End Try
        '
    End Sub

    ''' <summary>
    ''' Opens block E with a fixed 0 indicator field and starts the block E count that
    ''' GeraRegistroE990 reports.
    ''' </summary>
    Private Sub GeraRegistroE001()
        '
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro E001"
            Application.DoEvents()
            '
            lLinha.Clear()
            lLinha.Append("|E001|")
            lLinha.Append("0|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            '
            lTotalBlocoE += 1
            lTotalE001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroE001 Erro ao gerar registro E001.", Err.Description, "")
        End Try
        '
    End Sub

    ''' <summary>
    ''' Writes the period start and end from the form's date boxes as ddMMyyyy. CDate parses by the
    ''' current culture, and text it cannot parse throws; the Catch then logs it and no E100 line is
    ''' written.
    ''' </summary>
    Private Sub GeraRegistroE100()
        '
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro E100"
            Application.DoEvents()
            '
            lLinha.Clear()
            lLinha.Append("|E100|")
            lLinha.Append(Format(CDate(txtDataInicial.Text), "ddMMyyyy"))
            lLinha.Append("|")
            lLinha.Append(Format(CDate(txtDataFinal.Text), "ddMMyyyy"))
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            '
            lTotalBlocoE += 1
            lTotalE100 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroE100 Erro ao gerar registro E100.", Err.Description, "")
        End Try
        '
    End Sub

    ''' <summary>
    ''' Writes the own-operations ICMS summary from class-level totals filled elsewhere
    ''' (lVlTotDebitos, lVlTotCreditos, lVlIcmsNotaFiscalItem, lVlTotDed). It passes any resulting
    ''' credit to GravaApuracaoICMS and calls GeraRegistroE116 when the amount due is positive.
    ''' </summary>
    Private Sub GeraRegistroE110()
        Dim lVlApurAposDeducoes As Decimal
        Dim lVlIcmsRecolher As Decimal
        Dim lVlSldCredorTransportar As Decimal
        '
        lVlApurAposDeducoes = 0
        lVlIcmsRecolher = 0
        lVlSldCredorTransportar = 0
        '
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro E110"
            Application.DoEvents()
            '
            lLinha.Clear()
            lLinha.Append("|E110|")
            'VL_TOT_DEBITOS
            lLinha.Append(Format(lVlTotDebitos, "#########0.00"))
            lLinha.Append("|")
            'VL_AJ_DEBITOS
            lVlAjDebitos = BuscaValorApuracao(True, "Ajustes a Debito")
            lLinha.Append(Format(lVlAjDebitos, "#########0.00"))
            lLinha.Append("|")
            'VL_TOT_AJ_DEBITOS
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_ESTORNOS_CRED
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_TOT_CREDITOS
            lLinha.Append(Format(lVlTotCreditos, "#########0.00"))
            lLinha.Append("|")
            'VL_AJ_CREDITOS
            lLinha.Append(Format(lVlIcmsNotaFiscalItem, "#########0.00"))
            lLinha.Append("|")
            'VL_TOT_AJ_CREDITOS
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_ESTORNOS_DEB
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_SLD_CREDOR_ANT
            If gFuncoesDiversas.gEmpresaAzure = 5 Or _
                gFuncoesDiversas.gEmpresaAzure = 6 Or _
                gFuncoesDiversas.gEmpresaAzure = 7 Or _
                gFuncoesDiversas.gEmpresaAzure = 66 Then
                ' Companies 5, 6, 7 and 66 print whatever lVlSldCredorAnt already holds; all other
                ' companies fetch the prior credit through BuscaValorApuracao and overwrite that
                ' field first.
                lLinha.Append(Format(lVlSldCredorAnt, "#########0.00"))
                lLinha.Append("|")
            Else
                lVlSldCredorAnt = BuscaValorApuracao(False, "Saldo Credor do ICMS")
                lLinha.Append(Format(lVlSldCredorAnt, "#########0.00"))
                lLinha.Append("|")
            End If
            'VL_SLD_APURADO
            lVlApurAposDeducoes = (lVlTotDebitos - lVlTotCreditos) - lVlSldCredorAnt
            ' Balance = debits − credits − prior credit. With 1000 − 600 − 100 = 300, the 300.00
            ' is printed and GravaApuracaoICMS gets 0. With 1000 − 1200 − 50 = −250, the field
            ' prints 0.00 and GravaApuracaoICMS gets 250.
            If lVlApurAposDeducoes > 0 Then
                lLinha.Append(Format(lVlApurAposDeducoes, "#########0.00"))
                GravaApuracaoICMS(0) 'qdo sd apur = 0,  nao gera nenhum registro
            Else
                lLinha.Append(Format(0, "#########0.00"))
                GravaApuracaoICMS(-lVlApurAposDeducoes)
            End If
            lLinha.Append("|")
            'VL_TOT_DED
            lLinha.Append(Format(lVlTotDed, "#########0.00"))
            lLinha.Append("|")
            'VL_ICMS_RECOLHER
            lVlIcmsRecolher = lVlApurAposDeducoes - lVlTotDed
            ' The amount due is the balance less deductions, and the balance is not clamped first,
            ' so a negative balance carries through: −250 with no deductions gives −250 due and a
            ' carried credit of 250 plus lVlIcmsNotaFiscalItem.
            lVlSldCredorTransportar = (-lVlIcmsRecolher) + lVlIcmsNotaFiscalItem
            ' A negative amount due prints 0.00 followed by the carried credit; otherwise the
            ' amount due prints followed by 0.00. For example, 300 less 50 of deductions prints
            ' 250.00 and 0.00. An amount of exactly zero takes the Else branch and prints 0.00
            ' twice.
            If (lVlIcmsRecolher < 0) Then
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(lVlSldCredorTransportar, "#########0.00"))
                lLinha.Append("|")
            Else
                lLinha.Append(Format(lVlIcmsRecolher, "#########0.00"))
                lLinha.Append("|")
                lLinha.Append(Format(0, "#########0.00"))
                lLinha.Append("|")
            End If
            'VL_SLD_CREDOR_TRANSPORTAR/DEB_ESP
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")

            ' The E110 line is written and counted before E116 is generated, so E116 follows it in
            ' the file. E116 is produced only for a strictly positive amount due, so a zero or
            ' negative amount leaves no E116.
            lArquivoGravacao.WriteLine(lLinha.ToString)
            '
            lTotalBlocoE += 1
            lTotalE110 += 1
            '
            If lVlIcmsRecolher > 0 Then
                'Grava E116
                GeraRegistroE116(lVlIcmsRecolher)
            End If
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroE110 Erro ao gerar registro E110.", Err.Description, "")
        End Try
        '
    End Sub

    ''' <summary>
    ''' Writes the obligation line for the amount passed in by GeraRegistroE110, with the due date
    ''' set to the period's last day plus ten days and the reference month taken from that same
    ''' final date.
    ''' </summary>
    Private Sub GeraRegistroE116(ByVal pValorIcmsRecolher As Decimal)
        ' The date is parsed outside the Try below, so an unparsable final date propagates to
        ' GeraRegistroE110, whose Catch logs it under E110 after the E110 line has already been
        ' written.
        Dim lDataRecolher As Date
        '
        lDataRecolher = CDate(txtDataFinal.Text).AddDays(10)
        '
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro E116"
            Application.DoEvents()
            '
            '------------------------------------------------------
            '3.1.6 – Registro E116: Obrigações do ICMS a Recolher – Operações Próprias
            '------------------------------------------------------
            lLinha.Clear()
            lLinha.Append("|E116|")
            lLinha.Append("000|")
            lLinha.Append(Format(pValorIcmsRecolher, "#########0.00"))
            lLinha.Append("|")
            lLinha.Append(Format(lDataRecolher, "ddMMyyyy"))
            lLinha.Append("|")
            'COD_REC
            If Year(CDate(txtDataFinal.Text)) >= 2013 Then
                ' The year of the final date selects the revenue code: at or after the cutoff year
                ' it is the fixed 108; before it, the company's state code followed by 040001.
                lLinha.Append("108")
            ElseIf Year(CDate(txtDataFinal.Text)) < 2013 Then
                lLinha.Append(lEmpresa.Estado)
                lLinha.Append("040001")
            End If
            lLinha.Append("|")
            'NUM_PROC
            '------------
            'Número do controle do processo de ressarcimento.
            lLinha.Append("|")
            'IND_PROC
            '------------
            'Origem do processo de ressarcimento. Tabela 5.2.4.
            lLinha.Append("|")
            'PROC
            '------------
            'Descrição resumida do processo vinculado ao ajuste.
            lLinha.Append("|")
            'TXT_COMPL
            '------------
            'Descrição complementar da obrigação. Ex.: Para o estado do Rio Grande do Sul, ajuste código 095001 (Retenção de ICMS para Estabelecimentos Autorizados a Recolher O Imposto por Antecipação). Descrever os CNPJ dos estabelecimentos retidos, com respectivos débitos e totalizador.
            lLinha.Append("|")
            'MES_REF
            '------------
            'Devem ser informados o mês e o ano de referência composto por 6 (seis) números, 2 (dois) para o mês e 4 (quatro) ' para o ano. Formato: MMAAAA.
            lLinha.Append(Format(CDate(txtDataFinal.Text), "MMyyyy"))
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            '
            lTotalBlocoE += 1
            lTotalE116 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroE116 Erro ao gerar registro E116.", Err.Description, "")
        End Try
        '
    End Sub

    ''' <summary>
    ''' Writes a per-state ST period header. Index 0 prints the company's own state and any other
    ''' index is resolved through lUnidadeFederacao. GeraRegistroE210 reads the ST accumulators at
    ''' the index it receives, so its amounts match a header only when both calls get the same
    ''' index.
    ''' </summary>
    Private Sub GeraRegistroE200(ByVal pIndiceUF As Short)
        '
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro E200"
            Application.DoEvents()
            '
            lLinha.Clear()
            lLinha.Append("|E200|")
            If pIndiceUF = 0 Then
                lLinha.Append(lEmpresa.Estado)
            Else
                If lUnidadeFederacao.LocalizarIndice(pIndiceUF) Then
                    lLinha.Append(lUnidadeFederacao.Codigo)
                Else
                    ' An index that cannot be found writes a visible marker with the index instead
                    ' of throwing, so the line still reaches the file and can be spotted.
                    lLinha.Append("**ERRO UF**" & pIndiceUF)
                End If
            End If
            lLinha.Append("|")
            lLinha.Append(Format(CDate(txtDataInicial.Text), "ddMMyyyy"))
            lLinha.Append("|")
            lLinha.Append(Format(CDate(txtDataFinal.Text), "ddMMyyyy"))
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            '
            lTotalBlocoE += 1
            lTotalE200 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroE200 Erro ao gerar registro E200.", Err.Description, "")
        End Try
        '
    End Sub

    ''' <summary>
    ''' Writes the ST obligation line for one state slot from the accumulators filled by
    ''' GeraRegistroD590. An index outside the arrays throws, and the Catch logs it without writing
    ''' a line.
    ''' </summary>
    Private Sub GeraRegistroE210(ByVal pIndiceUF As Short)
        Dim lVlApurAposDeducoes As Decimal
        Dim lVlApurSTAposDeducoes As Decimal
        '
        lVlApurAposDeducoes = 0
        lVlApurSTAposDeducoes = 0
        '
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro E210"
            Application.DoEvents()
            '
            lLinha.Clear()
            lLinha.Append("|E210|")
            'IND_MOV_ST
            '------------
            'Indica se há operações com ICMS Substituição Tributária no período:
            '0 – Sem operações com ST 1 – Com operações com ST
            lLinha.Append("1|")
            'VL_SLD_CRED_ANT_ST
            '------------
            'Valor do saldo credor de período anterior proveniente de ST.
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_DEVOL_ST
            '------------
            'Valor das devoluções de mercadorias cujas prestações dos serviços de comunicações sujeitas ao regime de substituição tributária foram retidas anteriormente, inclusive a título de antecipação.
            lLinha.Append(Format(lVlDevolST(pIndiceUF), "#########0.00"))
            lLinha.Append("|")
            'VL_RESSARC_ST
            '------------
            'Valor de ressarcimento de ICMS pago por substituição tributária das operações com
            'prestações de serviços de comunicações dos itens de bens e de serviços de comunicações recebidas com imposto retido anteriormente.
            lLinha.Append(Format(lVlRessarcST(pIndiceUF), "#########0.00"))
            lLinha.Append("|")
            'VL_OUT_CRED_ST
            '------------
            'Valor de outros créditos de ICMS-ST.
            lLinha.Append(Format(lVlOutCredST(pIndiceUF), "#########0.00"))
            lLinha.Append("|")
            'VL_AJ_CREDITOS_ST – Campo 9
            '------------
            '3.1.7 – Registro E210: Obrigações do ICMS a Recolher – Substituição Tributária
            '------------
            'Valor de ajustes de crédito de ICMS-ST.
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_RETENCAO_ST – Campo 10
            '------------
            'Valor de retenção de ICMS-ST até o mês de referência referente a prestações de
            'serviços de comunicações cujo imposto é devido a outros Estados (UF da DFe) ou ao DF .
            lLinha.Append(Format(lVlRetencaoST(pIndiceUF), "#########0.00"))
            lLinha.Append("|")
            'VL_OUT_DEB_ST – Campo 11
            '------------
            'Valor de outros débitos de ICMS-ST.
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_AJ_DEBITOS_ST – Campo 12
            '------------
            'Valor de ajustes de débito de ICMS-ST.
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_SLD_DEV_ANT_ST – Campo 13
            '------------
            'Valor de saldo devedor de período anterior – ICMS-ST
            lVlSldDevAntST = (((lVlRetencaoST(pIndiceUF) - lVlDevolST(pIndiceUF)) - lVlRessarcST(pIndiceUF)) - lVlOutCredST(pIndiceUF))
            ' With a retention of 100 and returns of 20 the result is 80: fields 13 and 15 print
            ' 80.00 and 0.00 is carried. With only 30 of other credits the result is −30: fields
            ' 13 and 15 print 0.00 and field 16 carries 30.00.
            If lVlSldDevAntST < 0 Then
                lVlSldCredStTran = -lVlSldDevAntST
                lLinha.Append(Format(0, "#########0.00"))
            Else
                lVlSldCredStTran = 0
                lLinha.Append(Format(lVlSldDevAntST, "#########0.00"))
            End If
            lLinha.Append("|")
            'VL_DEDUCOES_ST – Campo 14
            '------------
            '
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            'VL_ICMS_RECOL_ST – Campo 15
            '------------
            'Valor final do ICMS ST a recolher pela UF.
            If lVlSldDevAntST < 0 Then
                lLinha.Append(Format(0, "#########0.00"))
            Else
                lLinha.Append(Format(lVlSldDevAntST, "#########0.00"))
            End If
            lLinha.Append("|")
            '
            'VL_SLD_CRED_ST_TRANSPORTAR – Campo 16
            '------------
            'Valor do saldo credor a transportar para o período seguinte – ICMS-ST.
            lLinha.Append(Format(lVlSldCredStTran, "#########0.00"))
            lLinha.Append("|")
            '
            'VL_ICMS_RECOL_EXTRA_APURAÇÃO
            '------------
            'Valor total do ICMS declarado a recolher em GIA-ST diferente das operações próprias da UF.
            lLinha.Append(Format(0, "#########0.00"))
            lLinha.Append("|")
            '
            lArquivoGravacao.WriteLine(lLinha.ToString)
            '
            lTotalBlocoE += 1
            lTotalE210 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroE210 Erro ao gerar registro E210.", Err.Description, "")
        End Try
        '
    End Sub

    ''' <summary>
    ''' Closes block E the same way D990 closes block D: the increment happens before the append, so
    ''' the count includes this line. E001, E100, E110, E116, E200 and E210 all add to it; for
    ''' example, four earlier block E lines make it print 5.
    ''' </summary>
    Private Sub GeraRegistroE990()
        '
        lblMensagem.Text = "Aguarde... Gerando Registro E990"
        Application.DoEvents()
        '
        Try
            lLinha.Clear()
            lLinha.Append("|E990|")
            lTotalBlocoE += 1
            lLinha.Append(lTotalBlocoE)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalE990 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroE990 Erro ao gerar registro E990.", Err.Description, "")
        End Try
        '
    End Sub

End Class
