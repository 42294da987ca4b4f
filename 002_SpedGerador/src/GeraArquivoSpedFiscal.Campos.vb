' Windows Forms event handlers and helpers that pick a company and period, query its fiscal data
' from the Azure database, and create, close and upload the generated SPED text file. The company
' combo and code box keep each other in sync, and each choice of company decides whether Upload is
' enabled. DefineEmpresa copies the chosen company into the global gFuncoesDiversas fields and the
' form-level lEmpresa; the queries, the file name and the ICMS apuração routines then read these.
' lSbSQL is one builder shared by every query method, so each clears it first. The output file is
' opened by CriaArquivoSpedFiscal, held in lArquivoGravacao for writing, and released by
' FechaArquivoSpedFiscal.
Imports System.IO
Imports System.Text
Imports BrabeRio

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    Private Sub btnUpload_Click(sender As System.Object, e As System.EventArgs) Handles btnUpload.Click

        ' The Finally closes the connection on every path, including when AbreConexao returns
        ' False or the upload throws.
        Try
            If gConexaoAzure.AbreConexao Then

                If UploadArquivo() Then
                    ' With the box checked the email goes out at once; otherwise the user is
                    ' asked, and the default button is No.
                    If chkEnviarEmail.Checked Then
                        EnviarEmail()
                    ElseIf MessageBox.Show("Deseja enviar o email notificando o upload?", "Confirmação de Envio de Email", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                        EnviarEmail()
                    End If
                End If

            End If

        Finally
            gConexaoAzure.FechaConexao()
        End Try

    End Sub

    Private Sub btnSair_Click(sender As System.Object, e As System.EventArgs) Handles btnSair.Click
        Me.Close()
    End Sub

    Private Sub txtDataInicial_GotFocus(sender As Object, e As System.EventArgs) Handles txtDataInicial.GotFocus
        txtDataInicial.Text = gFuncoesDiversas.DesmascaraData(txtDataInicial.Text)
        ' Selecting the first four characters lets the user type over them at once.
        txtDataInicial.Select(0, 4)
    End Sub

    Private Sub txtDataInicial_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataInicial.KeyPress

        Dim lKeyAscii As Short = Asc(e.KeyChar)

        ' Enter is turned into code 0 so that it moves focus to the final date and is not typed
        ' into the box.
        If lKeyAscii = Keys.Enter Then
            lKeyAscii = 0
            Me.txtDataFinal.Focus()
        End If

        ' ValidaInteiro gets the key code and can set it to 0; any key left at 0 is marked
        ' handled, so the character is not inserted.
        gFuncoesDiversas.ValidaInteiro(lKeyAscii)

        If lKeyAscii = 0 Then e.Handled = True

    End Sub

    Private Sub txtDataInicial_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataInicial.LostFocus
        txtDataInicial.Text = gFuncoesDiversas.MascaraData(txtDataInicial.Text)
    End Sub

    Private Sub txtDataFinal_GotFocus(sender As Object, e As System.EventArgs) Handles txtDataFinal.GotFocus

        txtDataFinal.Text = gFuncoesDiversas.DesmascaraData(txtDataFinal.Text)
        ' Same focus behaviour as the initial date: the first four characters are selected for
        ' overwrite.
        txtDataFinal.Select(0, 4)

    End Sub

    Private Sub txtDataFinal_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataFinal.KeyPress

        Dim lKeyAscii As Short = Asc(e.KeyChar)

        ' Enter moves focus to the OK button instead of being typed.
        If lKeyAscii = Keys.Enter Then
            lKeyAscii = 0
            Me.btnOk.Focus()
        End If

        gFuncoesDiversas.ValidaInteiro(lKeyAscii)

        If lKeyAscii = 0 Then e.Handled = True

    End Sub

    Private Sub txtDataFinal_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataFinal.LostFocus

        txtDataFinal.Text = gFuncoesDiversas.MascaraData(txtDataFinal.Text)

        If IsDate(txtDataFinal.Text) Then
            ' DateDiff with "M" counts month boundaries between the final date and today. For
            ' example, a final date of 31/01 checked on 15/04 gives 3, which is over 1, so
            ' Substituto is forced on; checked during February it gives 1 and nothing changes.
            If DateDiff("M", CDate(txtDataFinal.Text), Now.Date) > 1 Then
                If Not rbtArquivoSubstituto.Checked Then
                    MessageBox.Show("Por ser um arquivo mais antigo, será marcado como RETIFICAÇÃO!", "Mudança para Retificação!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    rbtArquivoSubstituto.Checked = True
                End If
            End If

            ' Each month maps to the last day of the month two months earlier; January and
            ' February fall back into the previous year (January gives 30/11, February gives
            ' 31/12).
            If Month(CDate(txtDataFinal.Text)) = 1 Then
                lDataInventario = CDate("30/11/" & Year(CDate(txtDataFinal.Text)) - 1)
            ElseIf Month(CDate(txtDataFinal.Text)) = 2 Then
                lDataInventario = CDate("31/12/" & Year(CDate(txtDataFinal.Text)) - 1)
            ElseIf Month(CDate(txtDataFinal.Text)) = 3 Then
                lDataInventario = CDate("31/01/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 4 Then
                lDataInventario = CDate("28/02/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 5 Then
                lDataInventario = CDate("31/03/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 6 Then
                lDataInventario = CDate("30/04/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 7 Then
                lDataInventario = CDate("31/05/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 8 Then
                lDataInventario = CDate("30/06/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 9 Then
                lDataInventario = CDate("31/07/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 10 Then
                lDataInventario = CDate("31/08/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 11 Then
                lDataInventario = CDate("30/09/" & Year(CDate(txtDataFinal.Text)))
            ElseIf Month(CDate(txtDataFinal.Text)) = 12 Then
                lDataInventario = CDate("31/10/" & Year(CDate(txtDataFinal.Text)))
            End If

            ' The inventory date shown in the message below and kept in lDataInventario is the
            ' final date itself.
            lDataInventario = CDate(txtDataFinal.Text)

            If lDataInventario <> CDate("01/01/2000") Then
                MessageBox.Show("Deverá ser gerado o inventário da data: " & Format(lDataInventario, "dd/MM/yyyy"), "Atenção, Inventário Necessário!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                chkbGeraInventario.Checked = False
            End If
        End If

    End Sub

    ''' <summary>
    ''' Selecting the whole code lets a new code replace it when typed.
    ''' </summary>
    Private Sub txtCodigo_GotFocus(sender As Object, e As System.EventArgs) Handles txtCodigo.GotFocus
        txtCodigo.SelectAll()
    End Sub

    Private Sub txtCodigo_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtCodigo.KeyPress

        Dim lKeyAscii As Short = Asc(e.KeyChar)

        If lKeyAscii = Keys.Enter Then
            lKeyAscii = 0
            Me.txtDataInicial.Focus()
        End If

        gFuncoesDiversas.ValidaInteiro(lKeyAscii)

        If lKeyAscii = 0 Then e.Handled = True

    End Sub

    Private Sub txtCodigo_LostFocus(sender As Object, e As System.EventArgs) Handles txtCodigo.LostFocus
        ' A code of zero or one that Val reads as zero leaves the combo unchanged.
        If Val(txtCodigo.Text) > 0 Then
            ' Setting SelectedValue raises SelectedValueChanged, which writes the value back into
            ' txtCodigo.
            Me.cboEmpresa.SelectedValue = CShort(Me.txtCodigo.Text)
        End If
    End Sub

    Private Sub cboEmpresa_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles cboEmpresa.KeyDown

        ' KeyDown gives a key code rather than a character, so Enter is compared directly with
        ' Keys.Enter.
        Dim lKeyAscii As Short = CInt(e.KeyCode)

        If lKeyAscii = Keys.Enter Then
            lKeyAscii = 0
            Me.txtDataInicial.Focus()
        End If

        If lKeyAscii = 0 Then e.Handled = True

    End Sub

    Private Sub cboEmpresa_LostFocus(sender As Object, e As System.EventArgs) Handles cboEmpresa.LostFocus
        Me.txtCodigo.Text = Me.cboEmpresa.SelectedValue
    End Sub

    ''' <summary>
    ''' Keeps the code box equal to the combo's value whenever the selection changes.
    ''' </summary>
    Private Sub cboEmpresa_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles cboEmpresa.SelectedValueChanged
        Me.txtCodigo.Text = Me.cboEmpresa.SelectedValue
    End Sub

    Private Sub cboEmpresa_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles cboEmpresa.SelectedIndexChanged

        ' A local cEmpresa is used here, so the form-level lEmpresa used by DefineEmpresa is left
        ' untouched.
        Dim lEmpresa As New cEmpresa

        Try
            ' Upload starts disabled. It is enabled only when the company is found and
            ' VerificaExistenciaArquivoDaEmpresa returns True for its CNPJ.
            btnUpload.Enabled = False

            If Me.cboEmpresa.SelectedIndex >= 0 Then
                gConexaoAzure.AbreConexao()
                If lEmpresa.LocalizarCodigo(CShort(Me.cboEmpresa.SelectedValue)) Then
                    btnUpload.Enabled = VerificaExistenciaArquivoDaEmpresa(lEmpresa.CNPJ)
                End If
            End If

        Finally
            ' Runs even when no item is selected and the connection was never opened.
            gConexaoAzure.FechaConexao()
        End Try

    End Sub

    ''' <summary>
    ''' Loads the number and coupon number for every NFe/coupon row of the current company whose
    ''' emission date falls in the form's period, with both ends inclusive. The rows go into
    ''' lDsMovimentoNFeCupom.
    ''' </summary>
    Private Sub BuscaDados_MovimentoNFeCupom()

        lSbSQL.Clear()
        lSbSQL.Append("SELECT Numero, [Numero do Cupom]")
        lSbSQL.Append(" FROM MovimentoNFeCupom")
        ' Company 77 also takes in company 78's rows; the parentheses keep that OR apart from the
        ' date conditions that follow.
        If gFuncoesDiversas.gEmpresaAzure = 77 Then
            lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
        End If
        lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" ORDER BY Numero, [Numero do Cupom]")


        lDsMovimentoNFeCupom = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoNFeCupom")

    End Sub

    ''' <summary>
    ''' Loads the invoice item rows of the current company by entry date, not emission date, and
    ''' orders them by emission date, model, series, number and line order. The rows go into
    ''' lDsMovNfItem.
    ''' </summary>
    Private Sub BuscaDados_MovimentoNotaFiscalItem()

        lSbSQL.Clear()
        lSbSQL.Append("SELECT Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante], Ordem, Entrada,")
        lSbSQL.Append(" Saida, [Movimentacao Fisica], CFOP, [Codigo da Natureza de Operacao], [Codigo da Conta Analitica Contabil],")
        lSbSQL.Append(" [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Valor Desconto], [CST do ICMS], [Valor BC ICMS],")
        lSbSQL.Append(" [Aliquota ICMS], [Valor ICMS], [Valor BC ICMS ST], [Aliquota ICMS ST], [Valor ICMS ST], [Apuracao do IPI Mensal],")
        lSbSQL.Append(" [Codigo de Enquadramento do IPI], [CST IPI], [Valor BC IPI], [Aliquota IPI], [Valor IPI], [CST PIS], [Valor BC PIS],")
        lSbSQL.Append(" [Aliquota PIS], [Quantidade BC PIS], [Valor Aliquota PIS], [Valor PIS], [CST COFINS], [Valor BC COFINS],")
        lSbSQL.Append(" [Aliquota COFINS], [Quantidade BC COFINS], [Valor Aliquota COFINS], [Valor COFINS], [Numero do Tanque], Cancelada,")
        lSbSQL.Append(" [Valor Nao Tributado Reducao BC ICMS], [Data da Entrada]")
        lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
        If gFuncoesDiversas.gEmpresaAzure = 77 Then
            lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
            lSbSQL.Append("    OR Empresa = 78 )")
        Else
            lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
        End If
        ' 01/01/0001 is the default Date value; any other value adds a second entry-date range,
        ' lDataExtemporaneaInicial to lDataExtemporaneaFinal, joined to the period by OR.
        If lDataExtemporaneaInicial <> CDate("01/01/0001") Then
            lSbSQL.Append("   AND (([Data da Entrada] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND [Data da Entrada] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure) + ")")
            lSbSQL.Append("        OR ([Data da Entrada] >= " + gFuncoesDiversas.PreparaData(CDate(lDataExtemporaneaInicial), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("        AND [Data da Entrada] <= " + gFuncoesDiversas.PreparaData(CDate(lDataExtemporaneaFinal), gFuncoesDiversas.bdEnumAzure) + "))")
        Else
            lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        End If
        lSbSQL.Append(" ORDER BY [Data da Emissao], [Codigo do Modelo], Serie, Numero, Ordem")

        lDsMovNfItem = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoNotaFiscalItem")

    End Sub

    ''' <summary>
    ''' Returns a value from the ICMS apuração record of the current company. When pRegistroIgual is
    ''' True it looks up the record dated exactly on the final date; otherwise it uses
    ''' LocalizarAnteriorA for the final date. The result is 0 when no record is found or when
    ''' pTipoDeCampo is neither of the two accepted names.
    ''' </summary>
    Private Function BuscaValorApuracao(pRegistroIgual As Boolean, pTipoDeCampo As String) As Decimal

        BuscaValorApuracao = 0

        If pRegistroIgual Then
            If Not lMovimentoApuracaoICMS.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, CDate(Me.txtDataFinal.Text)) Then Exit Function
        Else
            If Not lMovimentoApuracaoICMS.LocalizarAnteriorA(gFuncoesDiversas.gEmpresaAzure, CDate(Me.txtDataFinal.Text)) Then Exit Function
        End If

        If pTipoDeCampo = "Saldo Credor do ICMS" Then
            BuscaValorApuracao = lMovimentoApuracaoICMS.ValorSaldoCredorICMS
        ElseIf pTipoDeCampo = "Ajustes a Debito" Then
            BuscaValorApuracao = lMovimentoApuracaoICMS.ValorTotalAjustesDebito
        End If

    End Function

    ''' <summary>
    ''' Must run before the queries and file creation, because they read gEmpresaAzure and lEmpresa.
    ''' It returns True only when the selected code is found. The UF index falls back to 0 when the
    ''' company's state is not found.
    ''' </summary>
    Private Function DefineEmpresa() As Boolean

        DefineEmpresa = False

        If gConexaoAzure.AbreConexao Then

            If lEmpresa.LocalizarCodigo(CShort(Me.cboEmpresa.SelectedValue)) Then

                gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
                gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
                gFuncoesDiversas.gEmpresaRazaoSocial = lEmpresa.RazaoSocial

                If lUnidadeFederacao.LocalizarCodigo(lEmpresa.Estado) Then
                    lIndiceUfLocal = lUnidadeFederacao.Indice
                Else
                    lIndiceUfLocal = 0
                End If

                DefineEmpresa = True

            End If

            gConexaoAzure.FechaConexao()

        Else
            ' Without a connection the program logs the failure and ends the whole process through
            ' End.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".DefineEmpresa Erro ao conectar com o Azure.", "", "")
            End
        End If

    End Function

    ''' <summary>
    ''' Sums PIS and COFINS for one coupon, matched by ECF code, date and coupon number, from the
    ''' first table of lDsCupomFiscalItem. The sums are left in lVlrPisCupomFiscal and
    ''' lVlrCofinsCupomFiscal, which are reset to 0 first.
    ''' </summary>
    Private Sub CalculaValorPisCofinsCupomFiscal(pCodigoECF As Short, pData As Date, pNumeroCupom As Integer, pTipoCombustivel As String)

        Dim lDataView As DataView

        lDataView = lDsCupomFiscalItem.Tables(0).DefaultView

        lVlrPisCupomFiscal = 0
        lVlrCofinsCupomFiscal = 0

        lSbSQL.Clear()
        lSbSQL.Append("[Codigo da ECF] = ")
        lSbSQL.Append(pCodigoECF.ToString)
        lSbSQL.Append(" AND Data = ")
        lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" AND [Numero do Cupom] = ")
        lSbSQL.Append(pNumeroCupom.ToString)

        ' "TUDO" adds no fuel condition. "**" keeps rows whose fuel type differs from what
        ' PreparaTexto gives for an empty text, "" keeps rows equal to it, and any other text
        ' keeps rows of exactly that type.
        If pTipoCombustivel <> "TUDO" Then
            If pTipoCombustivel = "**" Then
                lSbSQL.Append(" AND [Tipo de Combustivel] <> ")
                lSbSQL.Append(gFuncoesDiversas.PreparaTexto("", gFuncoesDiversas.bdEnumAzure))
            ElseIf pTipoCombustivel = "" Then
                lSbSQL.Append(" AND [Tipo de Combustivel] = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaTexto("", gFuncoesDiversas.bdEnumAzure))
            ElseIf pTipoCombustivel <> "" Then
                lSbSQL.Append(" AND [Tipo de Combustivel] = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gFuncoesDiversas.bdEnumAzure))
            End If
        End If

        ' The filter is set on the table's shared DefaultView and stays in place after this method
        ' returns.
        lDataView.RowFilter = lSbSQL.ToString

        If lDataView.Count > 0 Then
            For lIndice As Integer = 0 To lDataView.Count - 1
                ' Only rows with both value and rate above 0 count. Each row is rounded on its own
                ' before it is added: value 200 at rate 1.65 gives 3.3, formatted as "3.30" and
                ' added as 3.30.
                If lDataView.Item(lIndice).Item("Valor PIS") > 0 And lDataView.Item(lIndice).Item("Aliquota PIS") > 0 Then
                    lVlrPisCupomFiscal += Convert.ToDecimal(Format((lDataView.Item(lIndice).Item("Valor PIS") * lDataView.Item(lIndice).Item("Aliquota PIS")) / 100, "#########0.00"))
                End If
                If lDataView.Item(lIndice).Item("Valor COFINS") > 0 And lDataView.Item(lIndice).Item("Aliquota COFINS") > 0 Then
                    lVlrCofinsCupomFiscal += Convert.ToDecimal(Format((lDataView.Item(lIndice).Item("Valor COFINS") * lDataView.Item(lIndice).Item("Aliquota COFINS")) / 100, "#########0.00"))
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Opens a new SPED output file and leaves its writer in lArquivoGravacao; it returns True only
    ''' when the writer was created. The O/R letter in the name comes from the Original option, and
    ''' every other choice gives R.
    ''' </summary>
    Private Function CriaArquivoSpedFiscal() As Boolean

        Dim lTipoDados As String

        CriaArquivoSpedFiscal = False

        If Me.rbtArquivoOriginal.Checked Then
            lTipoDados = "O"
        Else
            lTipoDados = "R"
        End If

        If Not System.IO.Directory.Exists("c:\Arquivos_SpedCerrado") Then
            System.IO.Directory.CreateDirectory("c:\Arquivos_SpedCerrado")
        End If

        ' The name is Sped_<versao>_S<sequencial>_<CNPJ>_<O|R>_<yyyy-MM of the initial
        ' date>_<razão social>.TXT. The sequence is looked up by the final date and by whether the
        ' file is original. Characters of the razão social that are invalid in a file name become
        ' "_".
        lNomeArquivo = "c:\Arquivos_SpedCerrado\Sped_" & gFuncoesDiversas.gVersaoSped & "_S" & lMovimentoUpload.ProximoSequencialUpload(lEmpresa.Codigo, CStr(1), CDate(Me.txtDataFinal.Text), Me.rbtArquivoOriginal.Checked) & "_" & lEmpresa.CNPJ & "_" & lTipoDados & "_" & Format(CDate(Me.txtDataInicial.Text), "yyyy-MM") & "_" & gFuncoesDiversas.NomeDeArquivo(lEmpresa.RazaoSocial) & ".TXT"

        ' When the user declines to replace an existing file, the function returns False and
        ' nothing is created.
        If File.Exists(lNomeArquivo) Then
            If MessageBox.Show("O arquivo a ser criado já existe." & vbNewLine & "Deseja substituí-lo?", "Arquivo Existente!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                IO.File.Delete(lNomeArquivo)
            Else
                Exit Function
            End If
        End If

        Try
            lArquivoGravacao = File.CreateText(lNomeArquivo) 'Create or open a file For writing
            CriaArquivoSpedFiscal = True
        Catch ex As Exception
            ' A failure is only logged, and the False result tells the caller not to write.
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".CriaArquivoSpedFiscal Erro ao criar o arquivo do sped.", Err.Description, "lNomeArquivo=" & lNomeArquivo)
        End Try

    End Function

    Private Sub FechaArquivoSpedFiscal()

        Dim lValue As Integer

        Try
            ' Flush comes before Close so any buffered lines reach the disk before the file is
            ' shown.
            lArquivoGravacao.Flush()
            lArquivoGravacao.Close()

            ' The finished file opens in Notepad++ when it exists at this path, and in Windows
            ' Notepad otherwise. The path is quoted so names with spaces stay one argument.
            If IO.File.Exists("c:\Program Files (x86)\Notepad++\notepad++.exe") Then
                lValue = Shell("c:\Program Files (x86)\Notepad++\notepad++.exe """ & lNomeArquivo & """", AppWinStyle.NormalFocus)
            Else
                lValue = Shell("C:\Windows\System32\notepad.exe """ & lNomeArquivo & """", AppWinStyle.NormalFocus)
            End If

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".FechaArquivoSpedFiscal Erro ao fechar o arquivo do sped.", Err.Description, "lNomeArquivo=" & lNomeArquivo)
        End Try

    End Sub

    ''' <summary>
    ''' Saves the saldo credor for the current company and final date, updating the record when one
    ''' exists and inserting one when not. It returns False and shows an error when the save fails.
    ''' </summary>
    Private Function GravaApuracaoICMS(pValorSaldoCredor As Decimal) As Boolean

        Dim lApuracaoICMSJaExiste As Boolean

        GravaApuracaoICMS = False

        lApuracaoICMSJaExiste = lMovimentoApuracaoICMS.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, CDate(Me.txtDataFinal.Text))

        If lApuracaoICMSJaExiste Then

            ' On update only the saldo credor is changed; ajustes a débito keeps the value loaded
            ' by LocalizarCodigo.
            lMovimentoApuracaoICMS.ValorSaldoCredorICMS = pValorSaldoCredor

            If lMovimentoApuracaoICMS.Alterar(gFuncoesDiversas.gEmpresaAzure, CDate(Me.txtDataFinal.Text)) Then
                GravaApuracaoICMS = True
            Else
                MessageBox.Show("Não foi possível alterar o registro de ApuracaoICMS!", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Else

            lMovimentoApuracaoICMS.Empresa = gFuncoesDiversas.gEmpresaAzure
            lMovimentoApuracaoICMS.Data = CDate(Me.txtDataFinal.Text)
            ' A new record starts with ajustes a débito at 0.
            lMovimentoApuracaoICMS.ValorTotalAjustesDebito = 0
            lMovimentoApuracaoICMS.ValorSaldoCredorICMS = pValorSaldoCredor

            If lMovimentoApuracaoICMS.Incluir() Then
                GravaApuracaoICMS = True
            Else
                MessageBox.Show("Não foi possível incluir o registro de ApuracaoICMS!", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End If

    End Function

End Class
