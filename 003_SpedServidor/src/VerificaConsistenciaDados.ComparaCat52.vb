Imports System.IO
Imports System.Text
Imports BrabeRio
Imports System.Security.Cryptography
Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exits without output when the ECF is not found or was inactivated on or before the start
    ''' date. It also exits, after logging and showing a message box, if the user cancels a file
    ''' dialog, which skips the reverse passes too. pNumeroECF is both the lookup key for
    ''' lEquipamentoECF and the ECF value in every RowFilter.
    ''' </summary>
    Private Sub ComparaArquivoCat52Cabecalho(ByVal pNumeroECF As Int16)
        ' DefaultView is the table's own shared view, so each RowFilter set below stays on it
        ' after this method returns, and later readers of these views see the last filter applied.
        Dim lViewCupom As DataView = lDsCupomFiscalCabecalho.Tables(0).DefaultView
        Dim lViewItem As DataView = lDsCupomFiscalItem.Tables(0).DefaultView
        Dim lViewReducao As DataView = lDsReducaoZ.Tables(0).DefaultView
        Dim I As Int16
        ' Only day numbers are used, and every date is rebuilt from the month and year in
        ' txtDataInicial, so a range crossing a month end is not walked as real dates, and an end
        ' day lower than the start day runs no days at all.
        Dim lDiaInicial As Int16 = lDataInicial.Day
        Dim lDiaFinal As Int16 = lDataFinal.Day
        Dim lDataTratada As String
        Dim lDir As String
        Dim lArq As String
        Dim lLinhaArq As String
        Dim lNumeroSerie As String
        Dim lTamanho As Int16
        Dim lNSUF As String
        Dim lValor As Decimal
        Dim lDiferenca As Decimal
        Dim lValor1 As Decimal
        Dim lDiferenca1 As Decimal

        lDataTratada = ""
        ' Clearing the remembered folder and name makes every call start from the default folder
        ' until the user picks a file.
        lNovoArquivoCat52 = ""
        lNovoDiretorioCat52 = ""

        If Not lEquipamentoECF.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, pNumeroECF) Then
            Exit Sub
        End If


        ' CDate("00:00:00") is the empty Date (midnight of 1/1/0001), so this tests whether any
        ' inactivation date was recorded.
        If lEquipamentoECF.DataInativacao <> CDate("00:00:00") Then
            If lEquipamentoECF.DataInativacao <= CDate(txtDataInicial.Text) Then Exit Sub
        End If

        ' One pass per day number; each pass resolves a file, logs its path and date, and compares
        ' its records, while lListaCupomCabecalho keeps collecting coupon numbers across all
        ' passes.
        For I = lDiaInicial To lDiaFinal
            lDataTratada = txtDataInicial.Text
            ' The Mid statement overwrites the first two characters in place, so
            ' txtDataInicial.Text must begin with a two-digit day: a text in dd/MM/yyyy form with
            ' I = 12 gets 12 in place of dd and keeps month and year.
            Mid(lDataTratada, 1, 2) = Format(I, "00")
            ' Without a remembered user-selected folder, the expected name is built from scratch
            ' in the default folder.
            If lNovoDiretorioCat52 = "" Then
                lDir = "\Arquivos_SpedCerrado\"
                lArq = "BEJ40471.17B"
                ' Name prefix is the first two characters of the serial number followed by the
                ' model code returned by DefineModeloImpressora.
                lArq = Mid(lEquipamentoECF.NumeroSerie, 1, 2) & DefineModeloImpressora(lEquipamentoECF.ModeloEquipamento.Trim())
                lTamanho = lEquipamentoECF.NumeroSerie.Trim().Length
                ' Takes the last five characters of the trimmed serial: a 20-character serial
                ' gives start 20 - 5 + 1 = 16, so characters 16 to 20.
                lNSUF = Mid(lEquipamentoECF.NumeroSerie, lTamanho - 5 + 1, 5)
                lArq = lArq & lNSUF
                lArq = lArq & "."
                ' The extension is the day, month and two-digit year, each passed through
                ' Cat52ConverteDiaBema and appended in that order.
                lArq = lArq & Cat52ConverteDiaBema(I)
                lArq = lArq & Cat52ConverteDiaBema(CDate(lDataTratada).Month)
                ' Characters 3 and 4 of the four-digit year, so a year ending in 17 yields 17
                ' before conversion.
                lArq = lArq & Cat52ConverteDiaBema(CType(Mid(CDate(lDataTratada).Year.ToString(), 3, 2), Int16))
            Else
                ' For later days after a user pick, the last three characters of the remembered
                ' name are dropped and this day's converted values are appended, reusing the
                ' user's prefix; this relies on the date part being exactly three characters.
                lNovoArquivoCat52 = Mid(lNovoArquivoCat52, 1, lNovoArquivoCat52.Length() - 3)
                lNovoArquivoCat52 += Cat52ConverteDiaBema(I)
                lNovoArquivoCat52 += Cat52ConverteDiaBema(CDate(lDataTratada).Month)
                lNovoArquivoCat52 += Cat52ConverteDiaBema(CType(Mid(CDate(lDataTratada).Year.ToString(), 3, 2), Int16))
                lDir = lNovoDiretorioCat52
                lArq = lNovoArquivoCat52
            End If
            'Mensagem para o usuário
            If Not System.IO.File.Exists(lDir & lArq) Then
                ' Second attempt: the Mid statement overwrites five characters from position 4
                ' with serial characters 11 to 15, keeping the name length, and the result is
                ' tried in the same folder.
                Mid(lArq, 4, 5) = Mid(lEquipamentoECF.NumeroSerie, 11, 5)
            End If
            ' Still not found: the user is asked to locate the file, with the expected name
            ' pre-filled and the ECF, serial and day in the title.
            If Not System.IO.File.Exists(lDir & lArq) Then
                OpenFileDialog1.Filter = "Arquivo Cat52 (*.*) |*.*"
                OpenFileDialog1.FileName = lArq
                OpenFileDialog1.Title = "Selecione o Arquivo CAT52 da ECF: " & pNumeroECF.ToString() & " NS da ECF: " & lEquipamentoECF.NumeroSerie & " do Dia: " & I.ToString()
                ' Clearing FileName on any result other than OK makes a cancel take the same
                ' not-selected branch as an empty choice.
                If OpenFileDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then OpenFileDialog1.FileName = ""
                If OpenFileDialog1.FileName = "" Then
                    lLinha.Clear()
                    lLinha.Append("   ** Arquivo não selecionado pelo usuário. Por este movito não será possível fazer o processamento.")
                    lArquivoGravacao.WriteLine(lLinha.ToString())
                    MessageBox.Show("Arquivo não selecionado pelo usuário." & vbCrLf & "Por este movito não será possível fazer o processamento.", "Arquivo não selecionado!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Exit Sub ends all remaining days and the reverse passes as well, not just
                    ' this day.
                    Exit Sub
                ElseIf OpenFileDialog1.FileName <> lDir & lArq Then
                    lNovoArquivoCat52 = OpenFileDialog1.SafeFileName
                    lNovoDiretorioCat52 = OpenFileDialog1.FileName
                    ' The directory is the full path minus the file name, so it keeps its trailing
                    ' separator: a 20-character path with a 9-character name keeps the first 11
                    ' characters.
                    lNovoDiretorioCat52 = Mid(lNovoDiretorioCat52, 1, lNovoDiretorioCat52.Length() - lNovoArquivoCat52.Length())
                    ' The picked file's extension is replaced by the current day's converted date,
                    ' so the file opened is this day's file in the picked folder, not necessarily
                    ' the one clicked.
                    lNovoArquivoCat52 = Mid(lNovoArquivoCat52, 1, lNovoArquivoCat52.Length() - 3)
                    lNovoArquivoCat52 += Cat52ConverteDiaBema(I)
                    lNovoArquivoCat52 += Cat52ConverteDiaBema(CDate(lDataTratada).Month)
                    lNovoArquivoCat52 += Cat52ConverteDiaBema(CType(Mid(CDate(lDataTratada).Year.ToString(), 3, 2), Int16))
                    ' From here on lNovoDiretorioCat52 is non-empty, so later days take the Else
                    ' branch above and never return to the default folder.
                    lDir = lNovoDiretorioCat52
                    lArq = lNovoArquivoCat52
                End If
            End If
            lblMensagem.Text = "Aguarde... Comparando CAT 52 x Cupom Fiscal Cabecalho... " & Format(CDate(lDataTratada), "dd/MM/yyyy")
            ' DoEvents lets the label repaint while this long loop runs on the UI thread.
            Application.DoEvents()

            ' A file still absent after the dialog, for example when the rebuilt name does not
            ' exist in the picked folder, is logged and only this day is skipped.
            If Not System.IO.File.Exists(lDir & lArq) Then
                lLinha.Clear()
                lLinha.Append("  ** CAT 52 NÃO FOI POSSÍVEL FAZER A COMPARAÇÃO DO ARQUIVO: ")
                lLinha.Append(lDir & lArq)
                lLinha.Append(" DA DATA: ")
                lLinha.Append(Format(CDate(lDataTratada), "dd/MM/yyyy"))
                lLinha.Append(", POIS O MESMO NÃO EXISTE")
                lArquivoGravacao.WriteLine(lLinha.ToString())
                Continue For
            End If


            ' The file header line is written before reading, so each day's divergences follow its
            ' own file entry in the report.
            lLinha.Clear()
            lLinha.Append("   CAT 52 COMPARAÇÃO DO ARQUIVO: ")
            lLinha.Append(lDir & lArq)
            lLinha.Append(" DA DATA: ")
            lLinha.Append(Format(CDate(lDataTratada), "dd/MM/yyyy"))
            lArquivoGravacao.WriteLine(lLinha.ToString())

            ' Encoding.Default reads the file in the system's ANSI code page.
            Dim lArquivoCat52 As StreamReader = New StreamReader(lDir & lArq, Encoding.Default)
            ' Try/Finally with no Catch: a parse error, such as CLng on a blank or non-numeric
            ' field, closes the reader and then propagates out of the method, ending the whole
            ' comparison.
            Try
            While lArquivoCat52.Peek() <> -1
                lLinhaArq = lArquivoCat52.ReadLine()
                ' Fields are fixed-width and 1-based through Mid; on a short line Mid returns a
                ' shorter or empty string instead of failing, so text comparisons simply mismatch
                ' while CLng on such a field raises.
                Select Case Mid(lLinhaArq, 1, 3)
                    Case "E01"
                        ' Characters 99 to 112 hold the CNPJ; a different company stops reading
                        ' this file only, and the loop moves on to the next day.
                        If Mid(lLinhaArq, 99, 14) <> lEmpresa.CNPJ Then
                            lLinha.Clear()
                            lLinha.Append("   ** O arquivo lido não se refere ao CNPJ da empresa selecionada.")
                            lArquivoGravacao.WriteLine(lLinha.ToString())
                            Exit While
                        End If
                    Case "E12"
                        ' lSbSQL is one shared builder reused for every filter expression, so it
                        ' is cleared before each one.
                        lSbSQL.Clear()
                        lSbSQL.Append("[ECF Numero] = ")
                        lSbSQL.Append(pNumeroECF.ToString())
                        lSbSQL.Append(" AND Data = ")
                        lSbSQL.Append(gFuncoesDiversas.PreparaData(CDate(lDataTratada), gFuncoesDiversas.bdEnumAzure))
                        ' Filters Z reductions to this ECF and day, with the date literal
                        ' formatted by PreparaData for the Azure database type.
                        lViewReducao.RowFilter = lSbSQL.ToString()
                        If lViewReducao.Count > 0 Then
                            'Verificar com o CAT 52
                            If Mid(lLinhaArq, 47, 6) <> lViewReducao(0)("Contador de Reducoes Z") Then
                                lLinha.Clear()
                                lLinha.Append("     CAT 52 ECF: ")
                                lLinha.Append(Format(lViewReducao(0)("ECF Numero"), "##0"))
                                lLinha.Append(" O CONTADOR DE REDUÇÕES Z: ")
                                lLinha.Append(Format(lViewReducao(0)("Contador de Reducoes Z"), "##000000"))
                                lLinha.Append(" ESTA DIVERGENTE DO CAT52, DEVERIA SER: ")
                                lLinha.Append(Mid(lLinhaArq, 47, 6))
                                lArquivoGravacao.WriteLine(lLinha.ToString())
                            ElseIf Mid(lLinhaArq, 53, 6) <> lViewReducao(0)("Contagem de Operacao Final") Then
                                lLinha.Clear()
                                lLinha.Append("     CAT 52 ECF: ")
                                lLinha.Append(Format(lViewReducao(0)("ECF Numero"), "##0"))
                                lLinha.Append(" A CONTAGEM DE OPERACAO FINAL: ")
                                lLinha.Append(Format(lViewReducao(0)("Contagem de Operacao Final"), "##000000"))
                                lLinha.Append(" ESTA DIVERGENTE DO CAT52, DEVERIA SER: ")
                                lLinha.Append(Mid(lLinhaArq, 53, 6))
                                lArquivoGravacao.WriteLine(lLinha.ToString())
                            ElseIf Mid(lLinhaArq, 59, 6) <> lViewReducao(0)("Contagem de Reinicio de Operacao") Then
                                lLinha.Clear()
                                lLinha.Append("     CAT 52 ECF: ")
                                lLinha.Append(Format(lViewReducao(0)("ECF Numero"), "##0"))
                                lLinha.Append(" A CONTAGEM DE RENICIO DE OPERAÇÃO: ")
                                lLinha.Append(Format(lViewReducao(0)("Contagem de Reinicio de Operacao"), "##000000"))
                                lLinha.Append(" ESTA DIVERGENTE DO CAT52, DEVERIA SER: ")
                                lLinha.Append(Mid(lLinhaArq, 59, 6))
                                lArquivoGravacao.WriteLine(lLinha.ToString())
                            End If
                        End If
                    Case "E14"
                        ' The coupon number (characters 53-58) is recorded before the lookup, so
                        ' cancelled coupons and coupons absent from the database still count as
                        ' present in the file for the reverse pass.
                        lListaCupomCabecalho.Add(CLng(Mid(lLinhaArq, 53, 6)))
                        lSbSQL.Clear()
                        lSbSQL.Append("[Codigo da ECF] = ")
                        lSbSQL.Append(pNumeroECF.ToString())
                        lSbSQL.Append(" AND Data = ")
                        lSbSQL.Append(gFuncoesDiversas.PreparaData(CDate(lDataTratada), gFuncoesDiversas.bdEnumAzure))
                        lSbSQL.Append(" AND [Numero do Cupom] = ")
                        lSbSQL.Append(Mid(lLinhaArq, 53, 6))
                        lViewCupom.RowFilter = lSbSQL.ToString()
                        If lViewCupom.Count > 0 Then
                            ' Character 123 is the cancellation flag; a coupon cancelled in the
                            ' file only has its flag checked, with no value checks.
                            If Mid(lLinhaArq, 123, 1) = "S" Then
                                If lViewCupom(0)("Cupom Cancelado") = False Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewCupom(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                    lLinha.Append(Format(lViewCupom(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" Deve ser CANCELADO")
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                            Else
                                If lViewCupom(0)("Cupom Cancelado") Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewCupom(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                    lLinha.Append(Format(lViewCupom(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" NÃO pode ser CANCELADO")
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                                'Verificar com CAT 52
                                lValor = CLng(Mid(lLinhaArq, 67, 14)) / 100
                                lValor -= CLng(Mid(lLinhaArq, 81, 13)) / 100
                                lDiferenca = lValor - lViewCupom(0)("Valor Recebido")
                                ' When gEmpresaAzure is 31 the net value must match exactly; for
                                ' any other company the 0.05 band below applies.
                                If gFuncoesDiversas.gEmpresaAzure = 31 Then
                                    If lDiferenca <> 0 Then
                                        lLinha.Clear()
                                        lLinha.Append("     CAT 52 ECF: ")
                                        lLinha.Append(Format(lViewCupom(0)("Codigo da ECF"), "##0"))
                                        lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                        lLinha.Append(Format(lViewCupom(0)("Numero do Cupom"), "##000000"))
                                        lLinha.Append(" O VALOR RECEBIDO (Total Bruto - Desconto) DEVERIA SER: ")
                                        lLinha.Append(Format(lValor, "###,###,##0.00"))
                                        lLinha.Append(" - PORÉM ESTÁ: ")
                                        lLinha.Append(Format(lViewCupom(0)("Valor Recebido"), "###,###,##0.00"))
                                        lLinha.Append(" - DIFERENÇA: ")
                                        lLinha.Append(Format(lDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                        lArquivoGravacao.WriteLine(lLinha.ToString())
                                    End If
                                Else
                                    ' Both bounds are inclusive, so only differences strictly
                                    ' between -0.05 and 0.05 pass: 118.45 against 118.42 (0.03) is
                                    ' accepted, against 118.35 (0.10) is reported.
                                    If CDbl(lDiferenca) >= CDbl(0.05) Or CDbl(lDiferenca) <= CDbl(-0.05) Then
                                        lLinha.Clear()
                                        lLinha.Append("     CAT 52 ECF: ")
                                        lLinha.Append(Format(lViewCupom(0)("Codigo da ECF"), "##0"))
                                        lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                        lLinha.Append(Format(lViewCupom(0)("Numero do Cupom"), "##000000"))
                                        lLinha.Append(" O VALOR RECEBIDO (Total Bruto - Desconto) DEVERIA SER: ")
                                        lLinha.Append(Format(lValor, "###,###,##0.00"))
                                        lLinha.Append(" - PORÉM ESTÁ: ")
                                        lLinha.Append(Format(lViewCupom(0)("Valor Recebido"), "###,###,##0.00"))
                                        lLinha.Append(" - DIFERENÇA: ")
                                        lLinha.Append(Format(lDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                        lArquivoGravacao.WriteLine(lLinha.ToString())
                                    End If
                                End If
                                'Verificar com o CAT 52
                                lValor = CLng(Mid(lLinhaArq, 81, 13)) / 100
                                ' The discount alone (81-93) is compared with the database
                                ' discount; the message asks for header and item to be corrected
                                ' together.
                                lDiferenca = lValor - lViewCupom(0)("Valor do Desconto")
                                If CDbl(lDiferenca) >= CDbl(0.05) Or CDbl(lDiferenca) <= CDbl(-0.05) Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewCupom(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                    lLinha.Append(Format(lViewCupom(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" O VALOR DO DESCONTO DEVERIA SER: ")
                                    lLinha.Append(Format(lValor, "###,###,##0.00"))
                                    lLinha.Append(" - PORÉM ESTÁ: ")
                                    lLinha.Append(Format(lViewCupom(0)("Valor do Desconto"), "###,###,##0.00"))
                                    lLinha.Append(" - DIFERENÇA: ")
                                    lLinha.Append(Format(lDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                    lLinha.Append(" - *** FAVOR CORRIGIR CABEÇALHO E ITEM.")
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                                'Verificar com o CAT 52
                                lValor = CLng(Mid(lLinhaArq, 109, 14)) / 100
                                ' Characters 109-122 give a second received value compared against
                                ' the same Valor Recebido column as the net computation above, so
                                ' one database value can produce two messages.
                                lDiferenca = lValor - lViewCupom(0)("Valor Recebido")
                                If CDbl(lDiferenca) >= CDbl(0.05) Or CDbl(lDiferenca) <= CDbl(-0.05) Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewCupom(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                    lLinha.Append(Format(lViewCupom(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" O VALOR RECEBIDO DEVERIA SER: ")
                                    lLinha.Append(Format(lValor, "###,###,##0.00"))
                                    lLinha.Append(" - PORÉM ESTÁ: ")
                                    lLinha.Append(Format(lViewCupom(0)("Valor Recebido"), "###,###,##0.00"))
                                    lLinha.Append(" - DIFERENÇA: ")
                                    lLinha.Append(Format(lDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                            End If
                        Else
                            'Se não achar o cupom no banco, verifica no CAT 52 se o mesmo não foi cancelado, se não foi informa para incluir no Banco.
                            If Mid(lLinhaArq, 123, 1) = "S" Then
                            Else
                                ' Reached only for coupons neither cancelled in the file nor found
                                ' in the database; cancelled ones fall into the empty branch above
                                ' and are accepted without a message. The value shown comes from
                                ' characters 109-122.
                                lLinha.Clear()
                                lLinha.Append("     CAT 52 ECF: ")
                                lLinha.Append(pNumeroECF.ToString())
                                lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                                lLinha.Append(Format(CLng(Mid(lLinhaArq, 53, 6)), "##000000"))
                                lLinha.Append(" Cupom fiscal deve ser Incluído no Banco de Dados.")
                                lLinha.Append(" - Valor do Cupom: ")
                                lValor = CLng(Mid(lLinhaArq, 109, 14)) / 100
                                lLinha.Append(Format(lValor, "###,###,##0.00"))
                                lArquivoGravacao.WriteLine(lLinha.ToString())
                            End If
                        End If
                    Case "E15"
                        lSbSQL.Clear()
                        lSbSQL.Append("[Codigo da ECF] = ")
                        lSbSQL.Append(pNumeroECF.ToString())
                        lSbSQL.Append(" AND Data = ")
                        lSbSQL.Append(gFuncoesDiversas.PreparaData(CDate(lDataTratada), gFuncoesDiversas.bdEnumAzure))
                        lSbSQL.Append(" AND [Numero do Cupom] = ")
                        ' The item lookup key is the coupon number from characters 47-52 plus the
                        ' item order from 59-61, with the same ECF and day.
                        lSbSQL.Append(Mid(lLinhaArq, 47, 6))
                        lSbSQL.Append(" AND Ordem = ")
                        lSbSQL.Append(Mid(lLinhaArq, 59, 3))
                        lViewItem.RowFilter = lSbSQL.ToString()
                        If lViewItem.Count > 0 Then
                            ' Character 231 is the item's cancellation flag; as with headers,
                            ' cancelled items skip every value check.
                            If Mid(lLinhaArq, 231, 1) = "S" Then
                                If lViewItem(0)("Item Cancelado") = False Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewItem(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL ITEM: ")
                                    lLinha.Append(Format(lViewItem(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" Ordem: ")
                                    lLinha.Append(Format(lViewItem(0)("Ordem"), "##0"))
                                    lLinha.Append(" Data: ")
                                    lLinha.Append(Format(lViewItem(0)("Data"), "dd/MM/yyyy"))
                                    lLinha.Append(" Deve ser CANCELADO")
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                            Else
                                If lViewItem(0)("Item Cancelado") Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewItem(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL ITEM: ")
                                    lLinha.Append(Format(lViewItem(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" Ordem: ")
                                    lLinha.Append(Format(lViewItem(0)("Ordem"), "##0"))
                                    lLinha.Append(" Data: ")
                                    lLinha.Append(Format(lViewItem(0)("Data"), "dd/MM/yyyy"))
                                    lLinha.Append(" NÃO pode ser CANCELADO")
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                                'Verificar com CAT 52
                                lValor = CLng(Mid(lLinhaArq, 210, 14)) / 100
                                ' The item total (210-223, in cents) is compared first as is; if
                                ' it falls outside the band, the value at 202-209 is subtracted
                                ' and the difference recomputed. For example, 100.00 with 2.50
                                ' against a database 97.50 gives 2.50, then 0.00, so nothing is
                                ' written.
                                lDiferenca = lValor - lViewItem(0)("Valor Total")
                                If CDbl(lDiferenca) >= CDbl(0.05) Or CDbl(lDiferenca) <= CDbl(-0.05) Then
                                    lValor1 = CLng(Mid(lLinhaArq, 202, 8)) / 100
                                    lDiferenca = lValor - lValor1 - lViewItem(0)("Valor Total")
                                End If
                                ' The message shows the unadjusted file total but the difference
                                ' from whichever step ran last.
                                If CDbl(lDiferenca) >= CDbl(0.05) Or CDbl(lDiferenca) <= CDbl(-0.05) Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewItem(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL ITEM: ")
                                    lLinha.Append(Format(lViewItem(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" Ordem: ")
                                    lLinha.Append(Format(lViewItem(0)("Ordem"), "##0"))
                                    lLinha.Append(" Data: ")
                                    lLinha.Append(Format(lViewItem(0)("Data"), "dd/MM/yyyy"))
                                    lLinha.Append(" O VALOR TOTAL DEVERIA SER: ")
                                    lLinha.Append(Format(lValor, "###,###,##0.00"))
                                    lLinha.Append(" - PORÉM ESTÁ: ")
                                    lLinha.Append(Format(lViewItem(0)("Valor Total"), "###,###,##0.00"))
                                    lLinha.Append(" - DIFERENÇA: ")
                                    lLinha.Append(Format(lDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                                'Verificar com o CAT 52
                                lValor = CLng(Mid(lLinhaArq, 176, 7)) / 1000
                                ' Quantity (176-182) has three implied decimals, so 0001500 gives
                                ' 1.5; the message prints it with two decimals.
                                lDiferenca = lValor - lViewItem(0)("Quantidade")
                                If CDbl(lDiferenca) >= CDbl(0.05) Or CDbl(lDiferenca) <= CDbl(-0.05) Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewItem(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL ITEM: ")
                                    lLinha.Append(Format(lViewItem(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" Ordem: ")
                                    lLinha.Append(Format(lViewItem(0)("Ordem"), "##0"))
                                    lLinha.Append(" Data: ")
                                    lLinha.Append(Format(lViewItem(0)("Data"), "dd/MM/yyyy"))
                                    lLinha.Append(" A QUANTIDADE DEVERIA SER: ")
                                    lLinha.Append(Format(lValor, "###,###,##0.00"))
                                    lLinha.Append(" - PORÉM ESTÁ: ")
                                    lLinha.Append(Format(lViewItem(0)("Quantidade"), "###,###,##0.00"))
                                    lLinha.Append(" - DIFERENÇA: ")
                                    lLinha.Append(Format(lDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                                ' Character 267 selects the unit-value scale: 2 means two implied
                                ' decimals and any other digit means three, so 00001250 gives
                                ' 12.50 or 1.250; a non-digit there makes CLng raise.
                                If CLng(Mid(lLinhaArq, 267, 1)) = 2 Then
                                    lValor = CLng(Mid(lLinhaArq, 186, 8)) / 100
                                    lDiferenca = lValor - lViewItem(0)("Valor Unitario")
                                Else
                                    lValor = CLng(Mid(lLinhaArq, 186, 8)) / 1000
                                    lDiferenca = lValor - lViewItem(0)("Valor Unitario")
                                End If
                                If CDbl(lDiferenca) >= CDbl(0.05) Or CDbl(lDiferenca) <= CDbl(-0.05) Then
                                    lLinha.Clear()
                                    lLinha.Append("     CAT 52 ECF: ")
                                    lLinha.Append(Format(lViewItem(0)("Codigo da ECF"), "##0"))
                                    lLinha.Append(" CUPOM FISCAL ITEM: ")
                                    lLinha.Append(Format(lViewItem(0)("Numero do Cupom"), "##000000"))
                                    lLinha.Append(" Ordem: ")
                                    lLinha.Append(Format(lViewItem(0)("Ordem"), "##0"))
                                    lLinha.Append(" Data: ")
                                    lLinha.Append(Format(lViewItem(0)("Data"), "dd/MM/yyyy"))
                                    lLinha.Append(" O VALOR UNITÁRIO DEVERIA SER: ")
                                    lLinha.Append(Format(lValor, "###,###,##0.00"))
                                    lLinha.Append(" - PORÉM ESTÁ: ")
                                    lLinha.Append(Format(lViewItem(0)("Valor Unitario"), "###,###,##0.00"))
                                    lLinha.Append(" - DIFERENÇA: ")
                                    lLinha.Append(Format(lDiferenca, "###,###,##0.00;###,###,##0.00-"))
                                    lArquivoGravacao.WriteLine(lLinha.ToString())
                                End If
                            End If
                        Else
                            'Se não achar o cupom no banco, verifica no CAT 52 se o mesmo não foi cancelado, se não foi informa para incluir no Banco.
                            If Mid(lLinhaArq, 231, 1) = "S" Then
                            Else
                                ' Items neither cancelled in the file nor found in the database
                                ' are reported for inclusion; Val is used for the order, so a
                                ' non-numeric order prints 0 instead of raising.
                                lLinha.Clear()
                                lLinha.Append("     CAT 52 ECF: ")
                                lLinha.Append(pNumeroECF.ToString())
                                lLinha.Append(" CUPOM FISCAL ITEM: ")
                                lLinha.Append(Format(CLng(Mid(lLinhaArq, 47, 6)), "##000000"))
                                lLinha.Append(" Ordem: ")
                                lLinha.Append(Format(Val(Mid(lLinhaArq, 59, 3)), "##0"))
                                lLinha.Append(" Item de Cupom fiscal deve ser Incluído no Banco de Dados.")
                                lLinha.Append(" - Valor do Ítem: ")
                                lValor = CLng(Mid(lLinhaArq, 210, 14)) / 100
                                lLinha.Append(Format(lValor, "###,###,##0.00"))
                                lArquivoGravacao.WriteLine(lLinha.ToString())
                            End If
                        End If
                    ' This is a string comparison: any record type sorting after E15 ends reading,
                    ' which relies on the file keeping records in type order; unlisted types
                    ' before it, such as E13, pass through untouched.
                    Case Is > "E15" 'Após não ser mais E15
                        Exit While
                End Select
            End While
            Finally
                ' Runs on a normal end, on Exit While and on exceptions, releasing the file before
                ' the next day.
                lArquivoCat52.Close()
            End Try


        Next

        ' Reverse pass filtered by ECF only, so database coupons of every date loaded for this ECF
        ' are checked against numbers pooled from all days read, and coupons of days whose file
        ' was skipped are reported as missing.
        If lListaCupomCabecalho.Count > 0 Then
            lSbSQL.Clear()
            lSbSQL.Append("[Codigo da ECF] = ")
            lSbSQL.Append(pNumeroECF.ToString())
            lViewCupom.RowFilter = lSbSQL.ToString()
            If lViewCupom.Count > 0 Then
                ' The label shows lDataTratada, which here still holds the last day of the loop.
                lblMensagem.Text = "Aguarde... Comparando Cupom Fiscal Cabecalho x CAT 52... " & Format(CDate(lDataTratada), "dd/MM/yyyy")
                Application.DoEvents()

                For I = 0 To lViewCupom.Count - 1
                    Try
                        ' List.Find returns the matching number, or the Long default 0 when none
                        ' matches, so 0 is read as absent from the file.
                        If lListaCupomCabecalho.Find(Function(J) J = lViewCupom(I)("Numero do Cupom")) = 0 Then
                            lLinha.Clear()
                            lLinha.Append("     CAT 52 ECF: ")
                            lLinha.Append(Format(lViewCupom(I)("Codigo da ECF"), "##0"))
                            lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                            lLinha.Append(Format(lViewCupom(I)("Numero do Cupom"), "##000000"))
                            lLinha.Append(" VALOR: ")
                            lLinha.Append(Format(lViewCupom(I)("Valor Recebido"), "###,###,##0.00"))
                            lLinha.Append(" - NÃO EXISTE NO ECF, POR ISSO DEVE SER REMOVIDO DO BANCO DE DADOS")
                            lArquivoGravacao.WriteLine(lLinha.ToString())
                        End If
                    Catch ex As Exception
                        ' Errors while comparing or formatting a row are logged with its
                        ' identifying fields, and the loop continues with the next row.
                        lLinha.Clear()
                        lLinha.Append("   *** ERRO AO CRITICAR CUPOM FISCAL CABECALHO X CAT 52")
                        lLinha.Append(vbNewLine)
                        lLinha.Append("        ECF: ")
                        lLinha.Append(Format(lViewCupom(I)("Codigo da ECF"), "##0"))
                        lLinha.Append(" CUPOM FISCAL CABECALHO: ")
                        lLinha.Append(Format(lViewCupom(I)("Numero do Cupom"), "##000000"))
                        lLinha.Append(" VALOR: ")
                        lLinha.Append(Format(lViewCupom(I)("Valor Recebido"), "###,###,##0.00"))
                        lArquivoGravacao.WriteLine(lLinha.ToString())
                    End Try
                Next
            End If
        End If
        ' Same reverse pass for items, driven by lListaCupomItem, which this method reads but
        ' never adds to; it runs only when that list is non-empty.
        If lListaCupomItem.Count > 0 Then
            lSbSQL.Clear()
            lSbSQL.Append("[Codigo da ECF] = ")
            lSbSQL.Append(pNumeroECF.ToString())
            lViewItem.RowFilter = lSbSQL.ToString()
            If lViewItem.Count > 0 Then
                lblMensagem.Text = "Aguarde... Comparando Cupom Fiscal Item x CAT 52... " & Format(CDate(lDataTratada), "dd/MM/yyyy")
                Application.DoEvents()

                For I = 0 To lViewItem.Count - 1
                    Try
                        ' The Long returned by Find is used as a Boolean: any nonzero match means
                        ' present and nothing is written, while 0 means absent.
                        If lListaCupomItem.Find(Function(J) J = lViewItem(I)("Numero do Cupom")) Then

                        Else
                            lLinha.Clear()
                            lLinha.Append("     CAT 52 ECF: ")
                            lLinha.Append(Format(lViewItem(I)("Codigo da ECF"), "##0"))
                            lLinha.Append(" CUPOM FISCAL ITEM: ")
                            lLinha.Append(Format(lViewItem(I)("Numero do Cupom"), "##000000"))
                            lLinha.Append(" ORDEM: ")
                            lLinha.Append(Format(lViewItem(I)("Ordem"), "##0"))
                            lLinha.Append(" Data: ")
                            lLinha.Append(Format(lViewItem(I)("Data"), "dd/MM/yyyy"))
                            lLinha.Append(" VALOR: ")
                            lLinha.Append(Format(lViewItem(I)("Valor Total"), "###,###,##0.00"))
                            lLinha.Append(" - NÃO EXISTE NO ECF, POR ISSO DEVE SER REMOVIDO DO BANCO DE DADOS")
                            lArquivoGravacao.WriteLine(lLinha.ToString())
                        End If
                    Catch ex As Exception
                        ' The error entry repeats the removal message after the error header, so a
                        ' row that failed reads like one that is missing.
                        lLinha.Clear()
                        lLinha.Append("   *** ERRO AO CRITICAR CUPOM FISCAL ITEM X CAT 52")
                        lLinha.Append(vbNewLine)
                        lLinha.Append("        ECF: ")
                        lLinha.Append(Format(lViewItem(I)("Codigo da ECF"), "##0"))
                        lLinha.Append(" CUPOM FISCAL ITEM: ")
                        lLinha.Append(Format(lViewItem(I)("Numero do Cupom"), "##000000"))
                        lLinha.Append(" ORDEM: ")
                        lLinha.Append(Format(lViewItem(I)("Ordem"), "##0"))
                        lLinha.Append(" Data: ")
                        lLinha.Append(Format(lViewItem(I)("Data"), "dd/MM/yyyy"))
                        lLinha.Append(" VALOR: ")
                        lLinha.Append(Format(lViewItem(I)("Valor Total"), "###,###,##0.00"))
                        lLinha.Append(" - NÃO EXISTE NO ECF, POR ISSO DEVE SER REMOVIDO DO BANCO DE DADOS")
                        lArquivoGravacao.WriteLine(lLinha.ToString())
                    End Try
                Next

            End If
        End If
    End Sub

End Class
