' Handles the events and helper routines of the form that builds the PIS/COFINS contribution text
' file for a company and period. The code box and the company combo keep each other in sync, and a
' company change re-checks whether the upload button can be enabled. Before generating,
' ValidaCampos and DefineEmpresa check the dates and load the company into global fields, and
' ZeraVariaveis clears all counters. CriaArquivoSpedFiscal opens the output writer held in
' lArquivoGravacao, which FechaArquivoSpedFiscal must later flush and close. Helper functions read
' and write the ICMS assessment record for the final date.
Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    Private Sub txtDataFinal_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataFinal.LostFocus
        txtDataFinal.Text = gFuncoesDiversas.MascaraData(txtDataFinal.Text)
        ' The text has already been put through the date mask. Only a valid date is compared with
        ' today, and when the DateDiff result is above 2 the replacement option is selected once,
        ' with a notice, unless it is already checked.
        If IsDate(txtDataFinal.Text) Then
            If DateDiff("M", CType(txtDataFinal.Text, Date), Now.Date) > 2 Then
                If Not rbtArquivoSubstituto.Checked Then
                    MessageBox.Show("Por ser um arquivo mais antigo, será marcado como RETIFICAÇÃO!", "Mudança para Retificação!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    rbtArquivoSubstituto.Checked = True
                End If
            End If
        End If
    End Sub

    Private Sub txtCodigo_GotFocus(sender As Object, e As System.EventArgs) Handles txtCodigo.GotFocus
        txtCodigo.SelectAll()
    End Sub

    Private Sub txtCodigo_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtCodigo.KeyPress
        ' Enter is turned into 0 after moving focus to the initial date, so the key is swallowed
        ' instead of reaching the text box. Any value that is 0 after ValidaInteiro is also marked
        ' handled.
        Dim vKeyAscii As Short = Asc(e.KeyChar)
        If vKeyAscii = 13 Then
            vKeyAscii = 0
            txtDataInicial.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(vKeyAscii)
        If vKeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtCodigo_LostFocus(sender As Object, e As System.EventArgs) Handles txtCodigo.LostFocus
        ' Empty or zero codes are ignored. Setting SelectedValue raises the combo's change events,
        ' which write the code back into this box and re-run the upload check.
        If Val(txtCodigo.Text) > 0 Then
            cboEmpresa.SelectedValue = CType(txtCodigo.Text, Short)
        End If
    End Sub

    Private Sub txtNumeroReciboAnterior_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtNumeroReciboAnterior.KeyPress
        Dim vKeyAscii As Short = Asc(e.KeyChar)
        ' Only Enter is intercepted: it moves focus to the OK button and is marked handled. Every
        ' other key reaches the box unfiltered.
        If vKeyAscii = 13 Then
            vKeyAscii = 0
            btnOk.Focus()
        End If
        If vKeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub cboEmpresa_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles cboEmpresa.KeyDown
        Dim vKeyCode As Short = e.KeyCode
        ' Enter (key code 13) jumps to the initial date and is consumed. Other keys keep their
        ' normal combo behaviour.
        If vKeyCode = 13 Then
            vKeyCode = 0
            txtDataInicial.Focus()
        End If
        If vKeyCode = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub cboEmpresa_LostFocus(sender As Object, e As System.EventArgs) Handles cboEmpresa.LostFocus
        ' Copies the selected value back into the code box, so a code typed without a matching
        ' entry is replaced by the combo's current value.
        txtCodigo.Text = cboEmpresa.SelectedValue
    End Sub

    Private Sub cboEmpresa_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles cboEmpresa.SelectedValueChanged
        txtCodigo.Text = cboEmpresa.SelectedValue
    End Sub

    Private Sub cboEmpresa_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cboEmpresa.SelectedIndexChanged
        Dim vFuncoesSQL As BrabeRio.cEmpresa = New BrabeRio.cEmpresa
        Try
            ' The upload button starts disabled and is enabled only when the company is found and
            ' VerificaExistenciaArquivoDaEmpresa accepts its CNPJ. The Finally closes the
            ' connection even when no index is selected.
            btnUpload.Enabled = False
            If cboEmpresa.SelectedIndex >= 0 Then
                gConexaoAzure.AbreConexao()
                If vFuncoesSQL.LocalizarCodigo(CType(cboEmpresa.SelectedValue, Short)) Then
                    btnUpload.Enabled = VerificaExistenciaArquivoDaEmpresa(vFuncoesSQL.CNPJ)
                End If
            End If
        Finally
            gConexaoAzure.FechaConexao()
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when the record is not found or when pTipoDeCampo matches neither label. With
    ''' pRegistroIgual True it reads the record dated exactly at the final date; with False it reads
    ''' the one found by LocalizarAnteriorA. For example, (True, "Ajustes a Debito") returns
    ''' ValorTotalAjustesDebito of the final-date record.
    ''' </summary>
    Private Function BuscaValorApuracao(ByVal pRegistroIgual As Boolean, ByVal pTipoDeCampo As String) As Decimal
        BuscaValorApuracao = 0
        If pRegistroIgual Then
            If Not lMovimentoApuracaoICMS.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, txtDataFinal.Text) Then
                Exit Function
            End If
        Else
            If Not lMovimentoApuracaoICMS.LocalizarAnteriorA(gFuncoesDiversas.gEmpresaAzure, txtDataFinal.Text) Then
                Exit Function
            End If
        End If
        ' The labels are compared exactly, including case and the missing accent, so callers must
        ' pass these literal strings.
        If pTipoDeCampo = "Saldo Credor do ICMS" Then
            BuscaValorApuracao = lMovimentoApuracaoICMS.ValorSaldoCredorICMS
        ElseIf pTipoDeCampo = "Ajustes a Debito" Then
            BuscaValorApuracao = lMovimentoApuracaoICMS.ValorTotalAjustesDebito
        End If
    End Function

    Private Function DefineEmpresa() As Boolean
        DefineEmpresa = False
        ' On success this stores the company's code, database code and name in the global fields
        ' used by later queries, and it returns True only when the company exists.
        If gConexaoAzure.AbreConexao Then
            If lEmpresa.LocalizarCodigo(CType(cboEmpresa.SelectedValue, Short)) Then
                gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
                gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
                gFuncoesDiversas.gEmpresaRazaoSocial = lEmpresa.RazaoSocial
                ' lIndiceUfLocal falls back to 0 when the company's state is not registered.
                If lUnidadeFederacao.LocalizarCodigo(lEmpresa.Estado) Then
                    lIndiceUfLocal = lUnidadeFederacao.Indice
                Else
                    lIndiceUfLocal = 0
                End If
                DefineEmpresa = True
            End If
            gConexaoAzure.FechaConexao()
        Else
            ' A failed connection is logged and the End statement terminates the whole application
            ' instead of returning False.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".DefineEmpresa Erro ao conectar com o Azure.", "", "")
            End
        End If
    End Function

    Private Function CriaArquivoSpedFiscal() As Boolean
        CriaArquivoSpedFiscal = False
        Dim vOriginal As String
        If rbtArquivoOriginal.Checked Then
            vOriginal = "O"
        Else
            vOriginal = "R"
        End If
        ' Creates the fixed output folder if it does not exist.
        If Not System.IO.Directory.Exists("c:\Arquivos_FendaNix") Then
            System.IO.Directory.CreateDirectory("c:\Arquivos_FendaNix")
        End If
        Try
            If gConexaoAzure.AbreConexao Then
                ' The name joins the version, an "S" plus the next upload sequence, the CNPJ, "O"
                ' for original or "R" for replacement, the initial date as yyyy-MM, and the
                ' company name passed through NomeDeArquivo. The sequence depends on whether the
                ' original option is checked, so the file name changes with that choice.
                lNomeArquivo = "c:\Arquivos_FendaNix\" & "Sped_Contribuicoes_" & gFuncoesDiversas.gVersaoSped & "_S" & CInt(lMovimentoUpload.ProximoSequencialUpload(lEmpresa.Codigo, "2", txtDataFinal.Text, rbtArquivoOriginal.Checked)) & "_" & lEmpresa.CNPJ & "_" & vOriginal & "_" & Format(CType(txtDataInicial.Text, Date), "yyyy-MM") & "_" & gFuncoesDiversas.NomeDeArquivo(lEmpresa.RazaoSocial) & ".TXT"
            End If
        Finally
            gConexaoAzure.FechaConexao()
        End Try
        If System.IO.File.Exists(lNomeArquivo) Then
            ' If the user declines to overwrite, the function returns False and nothing is opened.
            If MessageBox.Show("O arquivo a ser criado já existe." & vbNewLine & "Deseja substituí-lo?", "Arquivo Existente!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                System.IO.File.Delete(lNomeArquivo)
            Else
                Exit Function
            End If
        End If
        Try
            ' The writer stays open in lArquivoGravacao for the record writers. A creation failure
            ' is only logged, and the result stays False.
            lArquivoGravacao = System.IO.File.CreateText(lNomeArquivo)
            CriaArquivoSpedFiscal = True
        Catch cErro As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".CriaArquivoSpedFiscal Erro ao criar o arquivo do sped.", Err.Description, "lNomeArquivo=" & lNomeArquivo)
        End Try
    End Function

    Private Sub FechaArquivoSpedFiscal()
        Try
            ' Flushes and closes the writer, then opens the file for viewing. It uses the editor
            ' at the fixed Program Files path if present, otherwise Windows Notepad. Any error is
            ' logged and not rethrown.
            lArquivoGravacao.Flush()
            lArquivoGravacao.Close()
            Dim MeuAp As Integer
            If System.IO.File.Exists("c:\Program Files (x86)\Notepad++\notepad++.exe") Then
                MeuAp = Shell("c:\Program Files (x86)\Notepad++\notepad++.exe """ & lNomeArquivo & """", AppWinStyle.NormalFocus)
            Else
                MeuAp = Shell("C:\Windows\System32\notepad.exe """ & lNomeArquivo & """", AppWinStyle.NormalFocus)
            End If
        Catch cErro As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".FechaArquivoSpedFiscal Erro ao fechar o arquivo do sped.", Err.Description, "lNomeArquivo=" & lNomeArquivo)
        End Try
    End Sub

    Private Function GravaApuracaoICMS(ByVal pValorSaldoCredor As Decimal) As Boolean
        GravaApuracaoICMS = False
        ' Updates the saldo credor of the record for the final date if it exists. Otherwise it
        ' inserts a new record for that date with zero debit adjustments. Either failure shows a
        ' message and returns False.
        If lMovimentoApuracaoICMS.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, txtDataFinal.Text) Then
            lMovimentoApuracaoICMS.ValorSaldoCredorICMS = pValorSaldoCredor
            If lMovimentoApuracaoICMS.Alterar(gFuncoesDiversas.gEmpresaAzure, txtDataFinal.Text) Then
                GravaApuracaoICMS = True
            Else
                MessageBox.Show("Não foi possível alterar o registro de ApuracaoICMS!", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            'Não encontrou, vai incluir um novo movimento.
            lMovimentoApuracaoICMS.Empresa = gFuncoesDiversas.gEmpresaAzure
            lMovimentoApuracaoICMS.Data = txtDataFinal.Text
            lMovimentoApuracaoICMS.ValorTotalAjustesDebito = 0
            lMovimentoApuracaoICMS.ValorSaldoCredorICMS = pValorSaldoCredor
            If lMovimentoApuracaoICMS.Incluir() Then
                GravaApuracaoICMS = True
            Else
                MessageBox.Show("Não foi possível incluir o registro de ApuracaoICMS!", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End If
    End Function

    Private Sub PreparaData()
        Dim vDtStr As String
        vDtStr = Format(Now.Date(), "dd/MM/yyyy")
        ' Mid overwrites the first two characters, which hold the day because of the dd/MM/yyyy
        ' format. The string produced from the Date on the next line must keep that layout. Moving
        ' to day 05 and going back 40 days always lands two months back. For example, with today
        ' in month 5, day 05 minus 40 days falls in month 3.
        Mid(vDtStr, 1, 2) = "05"
        vDtStr = CType(vDtStr, Date).AddDays(-40)
        ' Replaces the day with that month's length, formatted as two digits (30 for a 30-day
        ' month), so the final date is the month's last day and the initial date, set below, is
        ' day 01.
        Mid(vDtStr, 1, 2) = Format(Val(Date.DaysInMonth(CType(vDtStr, Date).Year, CType(vDtStr, Date).Month)), "00")
        txtDataFinal.Text = vDtStr
        Mid(vDtStr, 1, 2) = "01"
        txtDataInicial.Text = vDtStr
    End Sub

    Private Function TestaMatriz(ByVal pCodigoEmpresa As Short) As Boolean
        TestaMatriz = False
        If gConexaoAzure.AbreConexao Then
            ' Reads the combo's value again rather than the parameter. It returns True only for a
            ' head-office company; for a branch it names the head-office code taken from the first
            ' item of Filiais.
            If lEmpresa.LocalizarCodigo(CType(Val(cboEmpresa.SelectedValue), Short)) Then
                If lEmpresa.Matriz Then
                    TestaMatriz = True
                    Exit Function
                Else
                    MessageBox.Show("Esta é uma empresa filial, favor gerar pela matriz!" & vbNewLine & "Código da matriz: " & gFuncoesDiversas.RetiraString(1, lEmpresa.Filiais), "Empresa Filial!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                MessageBox.Show("Empresa não cadastrada!", "Registro Inexistente!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            gConexaoAzure.FechaConexao()
        Else
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".cboEmpresa_LostFocus Erro ao conectar com o Azure.", "", "")
        End If
    End Function

    Private Function ValidaCampos(ByVal pTextaMatriz As Boolean) As Boolean
        ValidaCampos = False
        ' The checks run in order and stop at the first failure. Each failure shows a message and
        ' moves focus to the field to correct, and the result stays False.
        If Not IsDate(txtDataInicial.Text) Then
            MessageBox.Show("Informe uma data inicial válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataInicial.Focus()
        ElseIf Not IsDate(txtDataFinal.Text) Then
            MessageBox.Show("Informe uma data final válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
        ElseIf CType(txtDataFinal.Text, Date) < CType(txtDataInicial.Text, Date) Then
            MessageBox.Show("A data final não pode ser menor que a data inicial.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
        ElseIf pTextaMatriz Then
            ' The head-office check runs only when requested and both dates are valid and in
            ' order.
            If TestaMatriz(Val(cboEmpresa.SelectedValue)) Then
                ValidaCampos = True
            Else
                txtCodigo.Focus()
            End If
        Else
            ValidaCampos = True
        End If
    End Function

    Private Sub ZeraVariaveis()
        ' Every total and flag is zeroed so that a new generation in the same form session does
        ' not add onto the previous run's values.
        lExisteRegistroBlocoC = False
        lExisteRegistroBlocoD = False
        lVlAjDebitos = 0
        lVlTotDebitos = 0
        lVlSldCredorAnt = 0
        lVlTotCreditos = 0
        lVlTotDed = 0
        lVlTotDebitoPis = 0
        lVlTotDebitoCofins = 0
        lVlTotCreditoPis = 0
        lVlTotCreditoCofins = 0
        lBcDebitoPis = 0
        lBcDebitoCofins = 0
        lBcCreditoPis = 0
        lBcCreditoCofins = 0
        Dim I As Short
        ' One loop clears four arrays by the length of lVlDevolST, so the other three must be at
        ' least as long.
        For I = 0 To Val(lVlDevolST.Length - 1)
            lVlDevolST(I) = 0
            lVlRessarcST(I) = 0
            lVlOutCredST(I) = 0
            lVlRetencaoST(I) = 0
        Next I
        lIndiceUfLocal = 0
        lVlSldDevAntST = 0
        lVlSldCredStTran = 0

        lValorTotalEstoque = 0


        ' These counters are grouped by block (0, A, C, D, F, M, 1, 9). Each block's counters are
        ' reset alongside its block total.
        lTotalBloco0 = 0
        lTotal0000 = 0
        lTotal0001 = 0
        lTotal0005 = 0
        lTotal0100 = 0
        lTotal0110 = 0
        lTotal0140 = 0
        lTotal0150 = 0
        lTotal0190 = 0
        lTotal0200 = 0
        lTotal0990 = 0

        lTotalBlocoA = 0
        lTotalA001 = 0
        lTotalA990 = 0

        lTotalBlocoC = 0
        lTotalC001 = 0
        lTotalC010 = 0
        lTotalC100 = 0
        lTotalC170 = 0
        lTotalC171 = 0
        lTotalC180 = 0
        lTotalC181 = 0
        lTotalC185 = 0
        lTotalC190 = 0
        lTotalC300 = 0
        lTotalC310 = 0
        lTotalC320 = 0
        lTotalC321 = 0
        lTotalC350 = 0
        lTotalC370 = 0
        lTotalC390 = 0
        lTotalC400 = 0
        lTotalC405 = 0
        lTotalC410 = 0
        lTotalC420 = 0
        lTotalC425 = 0
        lTotalC460 = 0
        lTotalC470 = 0
        lTotalC481 = 0
        lTotalC485 = 0
        lTotalC500 = 0
        lTotalC501 = 0
        lTotalC505 = 0
        lTotalC590 = 0
        lTotalC990 = 0

        lTotalBlocoD = 0
        lTotalD001 = 0
        lTotalD100 = 0
        lTotalD190 = 0
        lTotalD500 = 0
        lTotalD590 = 0
        lTotalD990 = 0

        lTotalBlocoF = 0
        lTotalF001 = 0
        lTotalF990 = 0

        lTotalBlocoM = 0
        lTotalM001 = 0
        lTotalM100 = 0
        lTotalM116 = 0
        lTotalM200 = 0
        lTotalM210 = 0
        lTotalM400 = 0
        lTotalM410 = 0
        lTotalM500 = 0
        lTotalM505 = 0
        lTotalM600 = 0
        lTotalM610 = 0
        lTotalM800 = 0
        lTotalM810 = 0
        lTotalM990 = 0

        lTotalBloco1 = 0
        lTotal1001 = 0
        lTotal1300 = 0
        lTotal1310 = 0
        lTotal1320 = 0
        lTotal1350 = 0
        lTotal1360 = 0
        lTotal1370 = 0
        lTotal1600 = 0
        lTotal1990 = 0

        lTotalBloco9 = 0
        lTotal9001 = 0
        lTotal9900 = 0
    End Sub

#Region "Controles"

#End Region

End Class
