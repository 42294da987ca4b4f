' Part of a Windows form with button handlers that check stored fiscal-coupon data for one
' company, mark grid rows, download Cat52 files, and correct coupon values from Cat52 files. The
' correction path works day by day: it builds or asks for the ECF's Cat52 text file for that day
' and reads its E01, E14 and E15 records. It matches them, through RowFilter, against the form's
' coupon header and item DataSets. Each difference is written to lArquivoGravacao, then the new
' value is saved to the SGP database and, only when that works, to Azure. Each handler first
' parses the date text boxes into lDataInicial and lDataFinal, which the later methods read, and
' opens the connections they need.
Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

#Region "Declaração de classes que serão utilizadas"
#End Region

#Region "Declaração de variáveis que serão utilizadas"
#End Region

#Region "Rotina responsável por ajustar valor de cupom fiscal pelo CAT52"

    ''' <summary>
    ''' Rotina responsável por alterar o valor da Venda de Cupom Fiscal de acordo com o 
    ''' arquivo Cat52 gerado pela Bematech.
    ''' 
    ''' EM: 28/04/2016
    ''' 
    ''' </summary>
    ''' <param name="pNumeroECF"></param>
    ''' <remarks></remarks>
    Private Sub AlteraCupomPeloCat52(ByVal pNumeroECF As Int16)
        ' The two views are the tables' DefaultView objects, so the RowFilter values set below are
        ' still on those tables after this method returns.
        Dim lDataView1, lDataView2 As DataView
        Dim lDiasBematech, lDiaBematech As Int16
        Dim lDiaInicial, ldiaFinal As Int16
        Dim lDataTexto As String
        Dim lDiretorio, lNomeArquivo, lCat52, lStr As String
        Dim lValorCat52, lValorAjuste, lValorDiferenca As Decimal
        Dim lNumeroCupom As Integer
        Dim lItemCupom As Int16
        Dim lArquivo As System.IO.StreamReader

        lDataView1 = lDsCupomFiscalCabecalho.Tables(0).DefaultView
        lDataView2 = lDsCupomFiscalItem.Tables(0).DefaultView
        ' Only the day numbers are looped over. The month and year of every day processed come
        ' from the text in txtDataInicial.
        lDiaInicial = lDataInicial.Day
        ldiaFinal = lDataFinal.Day
        lDataTexto = ""
        ' Clearing these form fields means a folder picked by the user for an earlier ECF is not
        ' reused for this one. The first day then always starts from the built-in folder and name.
        lNovoArquivoCat52 = ""
        lNovoDiretorioCat52 = ""

        ' The method does nothing when the ECF code is not found for the company.
        If Not lEquipamentoECF.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, pNumeroECF) Then
            Exit Sub
        Else
            ' An ECF whose DataInativacao differs from "00:00:00" is skipped unless that value
            ' compares greater than the start date typed in txtDataInicial.
            If lEquipamentoECF.DataInativacao <> "00:00:00" Then
                If Not (lEquipamentoECF.DataInativacao > Me.txtDataInicial.Text) Then
                    Exit Sub
                End If
            End If
        End If

        For lDiasBematech = lDiaInicial To ldiaFinal
            lDataTexto = Me.txtDataInicial.Text
            ' The Mid statement overwrites the first two characters in place, so the text must
            ' start with a two-digit day. For example, "01/03/2016" with day 7 becomes
            ' "07/03/2016".
            Mid(lDataTexto, 1, 2) = Format(lDiasBematech, "00")
            If lNovoDiretorioCat52 = "" Then
                lDiretorio = "\Arquivos_SpedCerrado\"
                lNomeArquivo = "BEJ40471.17B"
                ' The name is built as the first two serial-number characters, then the code from
                ' DefineModeloImpressora, then the last five serial characters. After the dot come
                ' three characters from Cat52ConverteDiaBema for the day, the month and the
                ' two-digit year.
                lNomeArquivo = Mid(lEquipamentoECF.NumeroSerie, 1, 2) & DefineModeloImpressora(lEquipamentoECF.ModeloEquipamento.Trim)
                ' lItemCupom is reused here to hold the trimmed length of the serial number. For a
                ' length of 20, Mid starts at 16 and takes characters 16 to 20.
                lItemCupom = lEquipamentoECF.NumeroSerie.Trim.Length
                lStr = Mid(lEquipamentoECF.NumeroSerie, lItemCupom - 5 + 1, 5)
                lNomeArquivo &= lStr
                lNomeArquivo &= "."
                lNomeArquivo &= Cat52ConverteDiaBema(lDiasBematech)
                lNomeArquivo &= Cat52ConverteDiaBema(CDate(lDataTexto).Month)
                lNomeArquivo &= Cat52ConverteDiaBema(Mid(CDate(lDataTexto).Year.ToString, 3, 2))
            Else
                ' A folder and name picked on an earlier day are reused. The last three
                ' characters, the date part of the extension, are cut off and rebuilt for the
                ' current day.
                lNovoArquivoCat52 = Mid(lNovoArquivoCat52, 1, lNovoArquivoCat52.Length - 3)
                lNovoArquivoCat52 &= Cat52ConverteDiaBema(lDiasBematech)
                lNovoArquivoCat52 &= Cat52ConverteDiaBema(CDate(lDataTexto).Month)
                lNovoArquivoCat52 &= Cat52ConverteDiaBema(Mid(CDate(lDataTexto).Year.ToString, 3, 2))
                lDiretorio = lNovoDiretorioCat52
                lNomeArquivo = lNovoArquivoCat52
            End If

            If Not System.IO.File.Exists(lDiretorio & lNomeArquivo) Then
                ' Second try before asking the user: characters 4 to 8 of the name are replaced in
                ' place with serial characters 11 to 15.
                Mid(lNomeArquivo, 4, 5) = Mid(lEquipamentoECF.NumeroSerie, 11, 5)
            End If

            ' Still missing, so the user is asked for the file. A cancel or an empty file name
            ' stops the loop for all remaining days of this ECF, not just this day.
            If Not System.IO.File.Exists(lDiretorio & lNomeArquivo) Then
                Me.OpenFileDialog1.Filter = "Arquivo Cat52 (*.*) |*.*"
                Me.OpenFileDialog1.FileName = lNomeArquivo
                Me.OpenFileDialog1.Title = "Selecione o Arquivo CAT52 da ECF: " & pNumeroECF.ToString & " NS da ECF: " & lEquipamentoECF.NumeroSerie & " do Dia: " & lDiasBematech.ToString
                If Me.OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK OrElse Me.OpenFileDialog1.FileName = "" Then
                    lLinha.Clear()
                    lLinha.Append("   ** Arquivo não selecionado pelo usuário. Por este movito não será possível fazer o processamento.")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    MessageBox.Show("Arquivo não selecionado pelo usuário." & vbNewLine & "Por este movito não será possível fazer o processamento.", "Arquivo não selecionado!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Exit For
                ElseIf Me.OpenFileDialog1.FileName <> lDiretorio & lNomeArquivo Then
                    lNovoArquivoCat52 = Me.OpenFileDialog1.SafeFileName
                    lNovoDiretorioCat52 = Me.OpenFileDialog1.FileName
                    lNovoDiretorioCat52 = Mid(lNovoDiretorioCat52, 1, lNovoDiretorioCat52.Length - lNovoArquivoCat52.Length)
                    ' The extension of the picked name is rebuilt for the current day. So a file
                    ' picked for another date still leads to the current day's file being opened
                    ' below, if it exists.
                    lNovoArquivoCat52 = Mid(lNovoArquivoCat52, 1, lNovoArquivoCat52.Length - 3)
                    lNovoArquivoCat52 &= Cat52ConverteDiaBema(lDiasBematech)
                    lNovoArquivoCat52 &= Cat52ConverteDiaBema(CDate(lDataTexto).Month)
                    lNovoArquivoCat52 &= Cat52ConverteDiaBema(Mid(CDate(lDataTexto).Year.ToString, 3, 2))
                    lDiretorio = lNovoDiretorioCat52
                    lNomeArquivo = lNovoArquivoCat52
                End If
            End If

            Me.lblMensagem.Text = "Aguarde... Corrigindo Valor Total do Cupom Fiscal Pelo CAT52... " & Format(CDate(lDataTexto), "dd/MM/yyyy")
            ' DoEvents lets the label repaint while this long loop holds the UI thread.
            Application.DoEvents()

            If System.IO.File.Exists(lDiretorio & lNomeArquivo) Then
                lLinha.Clear()
                lLinha.Append("   CAT 52 COMPARAÇÃO DO ARQUIVO: ")
                lLinha.Append(lDiretorio & lNomeArquivo)
                lLinha.Append(" DA DATA: ")
                lLinha.Append(Format(CDate(lDataTexto), "dd/MM/yyyy"))
                lArquivoGravacao.WriteLine(lLinha.ToString)
                ' Encoding.Default reads the file with the system's ANSI code page.
                lArquivo = New System.IO.StreamReader(lDiretorio & lNomeArquivo, System.Text.Encoding.Default)

                ' Records are read in file order. Record types other than E01, E14 and E15 that
                ' sort before "E15" are skipped.
                While lArquivo.Peek <> -1
                    lCat52 = lArquivo.ReadLine
                    If Mid(lCat52, 1, 3) = "E01" Then
                        ' Columns 99 to 112 of E01 hold the CNPJ. On a mismatch, the rest of this
                        ' file is skipped and the loop moves to the next day.
                        If Mid(lCat52, 99, 14) <> lEmpresa.CNPJ Then
                            lLinha.Clear()
                            lLinha.Append("   ** O arquivo lido não se refere ao CNPJ da empresa selecionada.")
                            lArquivoGravacao.WriteLine(lLinha.ToString)
                            Exit While
                        End If
                    ElseIf Mid(lCat52, 1, 3) = "E14" Then
                        '<codigo>171</codigo>"Campo 1(1-3): Tipo do registro."
                        '<codigo>172</codigo>"Campo 2(47-52): Número do COO."
                        '<codigo>173</codigo>"Campo 3(53-58): Número do CCF."
                        '<codigo>174</codigo>"Campo 4(64-77): Valor Total."
                        '<codigo>175</codigo>"Campo 5(109-122): Valor líquido recebido."
                        '<codigo>176</codigo>"Campo 6(123:123): Indicador de cupom cancelado S/N."
                        lNumeroCupom = CLng(Mid(lCat52, 53, 6))
                        lSbSQL.Clear()
                        lSbSQL.Append("[Codigo da ECF] = ")
                        lSbSQL.Append(pNumeroECF.ToString)
                        lSbSQL.Append(" AND Data = ")
                        lSbSQL.Append(gFuncoesDiversas.PreparaData(CDate(lDataTexto), gFuncoesDiversas.bdEnumAzure))
                        lSbSQL.Append(" AND [Numero do Cupom] = ")
                        lSbSQL.Append(lNumeroCupom)
                        ' Only the first matching header row is compared, even if the filter finds
                        ' several.
                        lDataView1.RowFilter = lSbSQL.ToString
                        If lDataView1.Count > 0 Then
                            ' Cancelled coupons, flagged "S" in column 123, are left untouched.
                            If Mid(lCat52, 123, 1) = "S" Then
                            Else
                                ' The amount is stored in cents without a decimal point. For
                                ' example, "00000000012345" becomes 123.45.
                                lValorCat52 = (CLng(Mid(lCat52, 109, 14)) / 100)
                                lValorDiferenca = lValorCat52 - lDataView1(0).Item("Valor Recebido")
                                ' Any non-zero difference, even one cent, is logged and then
                                ' written.
                                If lValorDiferenca <> 0 Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lDataView1(0).Item("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                    lLinha.Append(Format(lDataView1(0).Item("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" O VALOR RECEBIDO DEVERIA SER: ")
                                    lLinha.Append(Format(lValorCat52, "###,###,##0.00"))
                                    lLinha.Append(" - PORÉM ESTÁ: ")
                                    lLinha.Append(Format(lDataView1(0).Item("Valor Recebido"), "###,###,##0.00"))
                                    lLinha.Append(" - DIFERENÇA: ")
                                    lLinha.Append(Format(lValorDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                    lArquivoGravacao.WriteLine(lLinha.ToString)
                                    ' The Azure update is tried only after the SGP update
                                    ' succeeds. A failure shows a message, but reading continues
                                    ' with the next record.
                                    If lSgpMovCupomFiscal.AlterarValorRecebido(gFuncoesDiversas.gEmpresaBD, pNumeroECF, CDate(lDataTexto), lNumeroCupom, lValorCat52) Then
                                        If lMovimentoCupomFiscalCabecalho.AlterarValorRecebido(gFuncoesDiversas.gEmpresaAzure, pNumeroECF, CDate(lDataTexto), lNumeroCupom, lValorCat52) Then
                                        Else
                                            MessageBox.Show("Cabecalho do Cupom Fiscal no AZURE NÃO foi Alterado.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                        End If
                                    Else
                                        MessageBox.Show("Cabecalho do Cupom Fiscal no SGP NÃO foi Alterado.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                    End If
                                End If
                            End If
                        End If
                    ElseIf Mid(lCat52, 1, 3) = "E15" Then
                        '<codigo>163</codigo>"Campo 1(1-3): Tipo do registro."
                        '<codigo>167</codigo>"Campo 5(47-52): Número do COO."
                        '<codigo>168</codigo>"Campo 6(53-58): Número do CCF."
                        '<codigo>169</codigo>"Campo 7(59-61): Contador Sequencial do Item."
                        '<codigo>181</codigo>"Campo 19(202-209): Valor do Desconto/Acréscimo."
                        '<codigo>195</codigo>"Campo 33(210-223): Valor líquido item (valor final - desconto)."
                        '<codigo>207</codigo>"Campo 45(231:231): Indicador de item cancelado S/N.
                        lNumeroCupom = CLng(Mid(lCat52, 47, 6))
                        lItemCupom = CLng(Mid(lCat52, 59, 3))
                        lSbSQL.Clear()
                        lSbSQL.Append("[Codigo da ECF] = ")
                        lSbSQL.Append(pNumeroECF.ToString)
                        lSbSQL.Append(" AND Data = ")
                        lSbSQL.Append(gFuncoesDiversas.PreparaData(CDate(lDataTexto), gFuncoesDiversas.bdEnumAzure))
                        lSbSQL.Append(" AND [Numero do Cupom] = ")
                        lSbSQL.Append(lNumeroCupom)
                        lSbSQL.Append(" AND Ordem = ")
                        lSbSQL.Append(lItemCupom)
                        lDataView2.RowFilter = lSbSQL.ToString
                        If lDataView2.Count > 0 Then
                            ' Cancelled items, flagged "S" in column 231, are skipped.
                            If Mid(lCat52, 231, 1) = "S" Then
                            Else
                                lValorCat52 = CLng(Mid(lCat52, 210, 14)) / 100
                                lValorDiferenca = lValorCat52 - lDataView2(0).Item("Valor Total")
                                ' When the gap is 0.05 or more either way, it is measured again
                                ' after taking off the discount/addition in columns 202 to 209.
                                ' Example: Cat52 gives 150.00 with an adjustment of 10.00 and the
                                ' stored value is 140.00. The first gap is 10.00, the second is 0,
                                ' so nothing is written. Gaps under 0.05, such as 0.01, are not
                                ' recomputed.
                                If lValorDiferenca >= 0.05 Or lValorDiferenca <= -0.05 Then
                                    'Rotina para corrigir erro de gravação quando somente o desconto está errado.
                                    lValorAjuste = (CLng(Mid(lCat52, 202, 8)) / 100)
                                    lValorDiferenca = (lValorCat52 - lValorAjuste) - lDataView2(0).Item("Valor Total")
                                End If

                                ' When a difference remains, the value written is the full Cat52
                                ' value, without subtracting the adjustment.
                                If lValorDiferenca <> 0 Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lDataView2(0).Item("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL ITEM: ")
                                    lLinha.Append(Format(lDataView2(0).Item("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" Ordem: ")
                                    lLinha.Append(Format(lDataView2(0).Item("Ordem"), "##0"))
                                    lLinha.Append(" Data: ")
                                    lLinha.Append(Format(lDataView2(0).Item("Data"), "dd/MM/yyyy"))
                                    lLinha.Append(" O VALOR TOTAL DEVERIA SER: ")
                                    lLinha.Append(Format(lValorCat52, "###,###,##0.00"))
                                    lLinha.Append(" - PORÉM ESTÁ: ")
                                    lLinha.Append(Format(lDataView2(0).Item("Valor Total"), "###,###,##0.00"))
                                    lLinha.Append(" - DIFERENÇA: ")
                                    lLinha.Append(Format(lValorDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                    lArquivoGravacao.WriteLine(lLinha.ToString)

                                    ' This call's result only decides whether a message is shown.
                                    ' The item updates below run either way.
                                    If lSgpMovCupomFiscal.AlterarValorTotal(gFuncoesDiversas.gEmpresaBD, pNumeroECF, CDate(lDataTexto), lNumeroCupom, lItemCupom, lValorCat52) Then
                                    Else
                                        MessageBox.Show("Cabecalho do Cupom Fiscal no SGP NÃO foi Alterado.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                    End If

                                    ' The Azure item update runs only when the SGP item update
                                    ' returned True.
                                    If lSgpMovCupomFiscalItem.AlterarValorTotal(gFuncoesDiversas.gEmpresaBD, pNumeroECF, CDate(lDataTexto), lNumeroCupom, lItemCupom, lValorCat52) Then
                                        If lMovimentoCupomFiscalItem.AlterarValorTotal(gFuncoesDiversas.gEmpresaAzure, pNumeroECF, CDate(lDataTexto), lNumeroCupom, lItemCupom, lValorCat52) Then
                                        Else
                                            MessageBox.Show("Ítem do Cupom Fiscal no AZURE NÃO foi Alterado.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                        End If
                                    Else
                                        MessageBox.Show("Ítem do Cupom Fiscal no SGP NÃO foi Alterado.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                    End If
                                End If
                            End If
                        Else
                            ' For an item that has no row in the DataSet, only a log line is
                            ' written. Nothing is inserted into either database.
                            If Mid(lCat52, 231, 1) = "S" Then
                            Else
                                lLinha.Clear()
                                lLinha.Append("     CAT 52 ECF: ")
                                lLinha.Append(pNumeroECF.ToString)
                                lLinha.Append(" CUPOM FISCAL ITEM: ")
                                lLinha.Append(Format(CLng(Mid(lCat52, 47, 6)), "##000000"))
                                lLinha.Append(" Ordem: ")
                                lLinha.Append(Format(Val(Mid(lCat52, 59, 3)), "##0"))
                                lLinha.Append(" Item de Cupom fiscal deve ser Incluído no Banco de Dados.")
                                lLinha.Append(" - Valor do Ítem: ")
                                lValorCat52 = (CLng(Mid(lCat52, 210, 14)) / 100)
                                lLinha.Append(Format(lValorCat52, "###,###,##0.00"))
                                lArquivoGravacao.WriteLine(lLinha.ToString)
                            End If
                        End If
                    ElseIf Mid(lCat52, 1, 3) > "E15" Then
                        Exit While
                    End If
                End While
                ' The reader is closed only on this path. The Exit While branches also lead here.
                lArquivo.Close()
            Else
                ' Days whose file is still missing, for example after the user picked another
                ' folder, are logged and then skipped.
                lLinha.Clear()
                lLinha.Append("  ** CAT 52 NÃO FOI POSSÍVEL FAZER A COMPARAÇÃO DO ARQUIVO: ")
                lLinha.Append(lDiretorio & lNomeArquivo)
                lLinha.Append(" DA DATA: ")
                lLinha.Append(Format(CDate(lDataTexto), "dd/MM/yyyy"))
                lLinha.Append(", POIS O MESMO NÃO EXISTE")
                lArquivoGravacao.WriteLine(lLinha.ToString)
            End If
        Next
    End Sub

    ''' <remarks>
    ''' EM: 28/04/2016
    ''' </remarks>
    Private Sub btnCorrigeValorCupom_Click(sender As System.Object, e As System.EventArgs) Handles btnCorrigeValorCupom.Click
        ' The dates are parsed here into the form fields that the correction loop reads.
        If ValidaCampos() Then
            lDataInicial = CDate(Me.txtDataInicial.Text)
            lDataFinal = CDate(Me.txtDataFinal.Text)
            ' The SGP connection is opened only after Azure is open, and it is closed before
            ' Azure. Both are closed even when DefineEmpresa fails.
            If gConexaoAzure.AbreConexao Then
                If AbreBdSgp() Then
                    If DefineEmpresa(Me.cboEmpresa.SelectedValue) Then
                        LoopCorrigeValorCupom()
                    End If
                    Me.lConexaoSgp.FechaConexao()
                Else
                    MessageBox.Show("Erro ao conectar com banco do cliente.", "Erro de Conexão com bd Cliente.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnCorrigeValorCupom_Click Erro ao conectar com o bd do Cliente.", "", "")
                End If
                gConexaoAzure.FechaConexao()
            Else
                ' The End statement after this message stops the whole application at once, not
                ' just this handler.
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnCorrigeValorCupom_Click Erro ao conectar com o Azure.", "", "")
                End
            End If
        End If
    End Sub

#End Region

#Region "Rotina para tratar evento Click do FormData() Anterior tratdo se somente Data."

    Private Sub btnDesmarcar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDesmarcar.Click
        ' An empty second argument is passed to both the mark and unmark buttons.
        MarcaDesmarcaGrid(False, "")
    End Sub

    Private Sub btnMarcar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMarcar.Click
        MarcaDesmarcaGrid(True, "")
    End Sub

    ''' <summary>
    ''' Rotina para marcar as data para verificação do LMC. Ou seja, sempre verificar do primeiro ao
    ''' anteúltimo dia do mês anterior.
    ''' 
    ''' EM: 22/09/2016
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnLmc_Click(sender As System.Object, e As System.EventArgs) Handles btnLmc.Click
        Dim lNovaData As String

        ' All rows are unmarked first, so only the rows selected by "LMC" stay marked.
        MarcaDesmarcaGrid(False, "")
        MarcaDesmarcaGrid(True, "LMC")
        ' On Yes, the final date becomes yesterday and the initial date becomes the first of the
        ' current month. For example, on day 15 the range is day 01 to day 14.
        If MessageBox.Show("Deseja mudar as datas para o mês atual?", "Adiciona 1 Dia", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
            lNovaData = Format(Now.Date, "dd/MM/yyyy")
            Me.txtDataFinal.Text = Format(CDate(lNovaData).AddDays(-1), "dd/MM/yyyy")
            ' The first two characters of the dd/MM/yyyy text are overwritten in place to give day
            ' 01.
            Mid(lNovaData, 1, 2) = "01"
            Me.txtDataInicial.Text = lNovaData
            ' The form fields are updated here so they match the new text without waiting for a
            ' later button click.
            lDataInicial = CDate(Me.txtDataInicial.Text)
            lDataFinal = CDate(Me.txtDataFinal.Text)
        End If
    End Sub

    ''' <summary>
    ''' Após muitas reclamaçãoes dos clientes que ficavam sempre a criticar que não liam os Avisos apresentados
    ''' pelo sistema e ficavam com o pensamento que isto seria algo que a empresa estava tentando fazer à 
    ''' beça por empulhação, criei este botão para deixar mais fácil para eles entender que é algo bem 
    ''' sério que deve ser feito por questões Legais.
    ''' 
    ''' EM: 27/09/2016
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnVerificarConsistencia_Click(sender As System.Object, e As System.EventArgs) Handles btnVerificarConsistencia.Click
        ' Only the Azure connection is opened here, unlike the correction button, which also opens
        ' SGP.
        If ValidaCampos() Then
            lDataInicial = CDate(Me.txtDataInicial.Text)
            lDataFinal = CDate(Me.txtDataFinal.Text)
            If gConexaoAzure.AbreConexao Then
                If DefineEmpresa(Me.cboEmpresa.SelectedValue) Then
                    LoopConsistencia()
                End If
                gConexaoAzure.FechaConexao()
            Else
                ' As in the correction handler, the End statement that follows ends the
                ' application.
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnVerificarConsistencia_Click Erro ao conectar com o Azure.", "", "")
                End
            End If
        End If
    End Sub

    ''' <summary>
    ''' A key pressed while this button has focus only shows a message. No check is run, and the
    ''' Yes/No answer is ignored.
    ''' </summary>
    Private Sub btnVerificarConsistencia_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnVerificarConsistencia.KeyPress

        MessageBox.Show("hahahahaha kkkkkkkkkkkkkkk" & vbNewLine & _
                        "Deu bobeira!" & vbNewLine & _
                        "Esta função não existe mais.", _
                        "Utilize o Menu (Ferramentas).", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
    End Sub

#End Region

#Region "Rotina para tratar o download do Cat52 direto do BD do Cliente. "

    ''' <summary>
    ''' Rotina para tratar o download do Cat52 direto do BD do Cliente. 
    ''' EM: 15/12/2015
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnDownloadCat52_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownloadCat52.Click
        ' Nothing runs unless ValidaCampos passes. The dates are then fixed into lDataInicial and
        ' lDataFinal for the lookup and the file write.
        If ValidaCampos() Then
            lDataInicial = CDate(Me.txtDataInicial.Text)
            lDataFinal = CDate(Me.txtDataFinal.Text)

            Try
                Me.lblMensagem.Text = "Aguarde... Abrindo Conexão com o BD Cliente Nuvem..."
                Application.DoEvents()
                ' Exit Sub inside the Try still runs the Finally block, so the label is cleared on
                ' this path as well.
                If Not AbreBdSgpNuvem() Then
                    MessageBox.Show("Erro ao conectar com banco do cliente.", "Erro de Conexão com bd Cliente Nuvem.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnVerificarConsistencia_KeyPress Erro ao conectar com o bd do Cliente Nuvem.", "", "")
                    Exit Sub
                End If

                ' Files for the whole range are written below when one day of it has a file.
                If ExisteArquivoNoPeriodo("NOT") Then
                    Me.lblMensagem.Text = "Aguarde... Gravando no computador local os Arquivos Cat52..."
                    Application.DoEvents()
                    ' Files for the whole range, lDataInicial to lDataFinal, go to the fixed
                    ' folder on drive C, using the "NOT" and "MFD" arguments that the existence
                    ' check also uses.
                    If lSgpMovimentoCat52.GravaArquivosNoHD(gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal, "C:\Arquivos_SpedCerrado", "NOT", "MFD") Then
                        MessageBox.Show("Arquivos Cat52 gravados com sucesso!", "Cat52 Gravados!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("Erro ao gravar os arquivos Cat52.", "Erro ao Gravar Cat52!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End If
                Else
                    MessageBox.Show("Arquivos Cat52 Inexistente!", "Inexistente Cat52!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                End If

                ' The cloud connection is closed both here and in the Catch, so it is closed
                ' whether or not an exception occurs after it opens.
                lConexaoSgpNuvem.FechaConexao()
            Catch ex As Exception
                ' Errors are logged and shown to the user; Finally still clears the label.
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnDownloadCat52_Click Erro desconhecido.", Err.Description, "")
                lConexaoSgpNuvem.FechaConexao()
                MessageBox.Show("Erro ao baixar os arquivos Cat52.", "Erro no Download Cat52!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Me.lblMensagem.Text = ""
                Application.DoEvents()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' True when some day from lDataInicial to lDataFinal has a file stored, looked up day by day
    ''' with cSgpMovimentoCat52.LocalizarCodigo: pOperador "NOT" finds the Cat52 files, "" the MFD
    ''' ones.
    ''' </summary>
    Private Function ExisteArquivoNoPeriodo(ByVal pOperador As String) As Boolean
        ' Both ends are inclusive, and the search stops at the first day found. When lDataInicial
        ' is after lDataFinal, the loop never runs and the result is False.
        Dim lDataBusca As Date = lDataInicial
        While lDataBusca <= lDataFinal
            If lSgpMovimentoCat52.LocalizarCodigo(gFuncoesDiversas.gEmpresaBD, 0, lDataBusca, pOperador, "MFD") Then Return True
            lDataBusca = lDataBusca.AddDays(1)
        End While
        Return False
    End Function

#End Region

End Class
