' Lets the user pick a company flagged as Posto or Conveniencia in the Azure database, set a date
' range and tick consistency checks in a grid, then runs them into a text report. Load fills the
' company combo and the checklist, sets default dates and may prefill fields from gString.
' LoopConsistencia creates the report and its header, runs the routine for each ticked row, then
' closes the file and opens it in Notepad. AbreBdSgp and AbreBdSgpNuvem build connection strings
' from lEmpresa, so a company must be located first, by Load or DefineEmpresa. The routines share
' lEmpresa, lArquivoGravacao, lNomeArquivo, lLinha and dsTabela.
Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

    Private Sub VerificaConsistenciaDados_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = Me.Text & " " & gFuncoesDiversas.gVersaoSped

        ' Default dates are set first so that a prefill from gString further down can overwrite
        ' them.
        Call PreparaData()

        If gConexaoAzure.AbreConexao() Then
            lSQL = "SELECT Codigo, [Razao Social] + ' (' + [Nome Fantasia] + ')' AS Nome"
            lSQL = lSQL & " FROM Empresa"
            lSQL = lSQL & " WHERE [Tipo de Empresa Posto] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)
            lSQL = lSQL & " OR [Tipo de Empresa Conveniencia] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)
            lSQL = lSQL & " ORDER BY Nome"
            ' DisplayMember and ValueMember are set before DataSource, so the binding shows Nome
            ' and returns Codigo as soon as the rows arrive.
            cboEmpresa.DisplayMember = "Nome"
            cboEmpresa.ValueMember = "Codigo"
            cboEmpresa.DataSource = gConexaoAzure.MontaDS(lSQL, "Cliente").Tables(0).DefaultView
            ' The connection closes as soon as the rows are loaded; the combo keeps working from
            ' the in-memory DefaultView.
            gConexaoAzure.FechaConexao()
        Else
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' After logging, the End statement ends the whole application, not just this form,
            ' because without the company list nothing here can run.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".Load Erro ao conectar com o Azure.", "", "")
            End
        End If

        Call PreencheGridTabela()

        ' Right after binding, SelectedValue holds the first company in name order, so the global
        ' company codes are set even if the user never touches the combo.
        If cboEmpresa.SelectedValue > 0 Then
            If lEmpresa.LocalizarCodigo(CShort(cboEmpresa.SelectedValue)) Then
                gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
                gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
            End If
        End If

        ' When gString is set, it holds a code and two dates, read as fields 1, 2 and 3 by
        ' RetiraString. Field 1 fills both the code box and the combo selection. Clearing gString
        ' makes the prefill happen only once.
        If gString.Trim.Length > 0 Then
            Me.txtCodigo.Text = gFuncoesDiversas.RetiraString(1, gString)
            cboEmpresa.SelectedValue = CShort(gFuncoesDiversas.RetiraString(1, gString))
            Me.txtDataInicial.Text = gFuncoesDiversas.RetiraString(2, gString)
            Me.txtDataFinal.Text = gFuncoesDiversas.RetiraString(3, gString)
            gString = ""
        End If

        Me.ActiveControl = txtCodigo

    End Sub
    ''' <summary>
    ''' Returns True only when the client database opens. For example, host srv with PortaBD 1433
    ''' gives DATA SOURCE=srv,1433. An unsupported TipoBD shows a message and returns False.
    ''' </summary>
    Private Function AbreBdSgp() As Boolean
        Dim lStringConexao As New System.Text.StringBuilder

        AbreBdSgp = False

        Try
            ' Only the exact text SQLSERVER is accepted; any other TipoBD takes the message
            ' branch.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lStringConexao.Clear()
                lStringConexao.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
                lStringConexao.Append(lEmpresa.IPBD)
                lStringConexao.Append(",")
                lStringConexao.Append(lEmpresa.PortaBD)
                lStringConexao.Append(";INITIAL CATALOG=")
                lStringConexao.Append(lEmpresa.NomeBD)
                lStringConexao.Append(";USER ID=")
                lStringConexao.Append(lEmpresa.UsuarioBD)
                lStringConexao.Append(";PASSWORD=")
                lStringConexao.Append(lEmpresa.SenhaBD)
                lStringConexao.Append(";")
            Else
                MessageBox.Show("O SGBD=" & lEmpresa.TipoBD & vbNewLine & _
                                "Da empresa=" & lEmpresa.Codigo & " - " & lEmpresa.NomeFantasia & vbNewLine & _
                                "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End If

            ' The new connection replaces lConexaoSgp in the form-level field, where the
            ' consistency routines find it.
            lConexaoSgp = New BrabeRio.cConexaoSgp(lStringConexao.ToString)
            If lConexaoSgp.AbreConexao Then
                AbreBdSgp = True
            End If
        Catch ex As Exception
            ' The logged text is cut off at ";PASSWORD=". A string ending in "USER
            ' ID=u;PASSWORD=x;" is logged only up to "USER ID=u", so the password never reaches
            ' the log.
            Dim lTextoLog As String = lStringConexao.ToString
            Dim lPosicaoSenha As Integer = lTextoLog.IndexOf(";PASSWORD=")
            If lPosicaoSenha >= 0 Then lTextoLog = lTextoLog.Substring(0, lPosicaoSenha)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".AbreBdSgp Erro desconhecido.", Err.Description, "xStringConexao.ToString=" & lTextoLog)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' Same steps as AbreBdSgp, but it uses IPBDNuvem, the fixed catalog sgp_nuvem and
    ''' SenhaBDNuvem. The port and user are the same as for the local database.
    ''' </summary>
    Private Function AbreBdSgpNuvem() As Boolean
        Dim lStringConexao As New System.Text.StringBuilder

        AbreBdSgpNuvem = False

        Try
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lStringConexao.Clear()
                lStringConexao.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
                lStringConexao.Append(lEmpresa.IPBDNuvem)
                lStringConexao.Append(",")
                lStringConexao.Append(lEmpresa.PortaBD)
                lStringConexao.Append(";INITIAL CATALOG=")
                lStringConexao.Append("sgp_nuvem")
                lStringConexao.Append(";USER ID=")
                lStringConexao.Append(lEmpresa.UsuarioBD)
                lStringConexao.Append(";PASSWORD=")
                lStringConexao.Append(lEmpresa.SenhaBDNuvem)
                lStringConexao.Append(";")
            Else
                MessageBox.Show("O SGBD=" & lEmpresa.TipoBD & vbNewLine & _
                                "Da empresa=" & lEmpresa.Codigo & " - " & lEmpresa.NomeFantasia & vbNewLine & _
                                "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End If

            lConexaoSgpNuvem = New BrabeRio.cConexaoSgpNuvem(lStringConexao.ToString)
            If lConexaoSgpNuvem.AbreConexao Then
                AbreBdSgpNuvem = True
            End If
        Catch ex As Exception
            Dim lTextoLog As String = lStringConexao.ToString
            Dim lPosicaoSenha As Integer = lTextoLog.IndexOf(";PASSWORD=")
            If lPosicaoSenha >= 0 Then lTextoLog = lTextoLog.Substring(0, lPosicaoSenha)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".AbreBdSgpNuvem Erro desconhecido.", Err.Description, "xStringConexao.ToString=" & lTextoLog)
            Exit Function
        End Try
    End Function
    Private Function CriaArquivoDeConsistencia() As Boolean

        CriaArquivoDeConsistencia = False

        If Not System.IO.Directory.Exists("c:\Arquivos_SpedCerrado") Then
            System.IO.Directory.CreateDirectory("c:\Arquivos_SpedCerrado")
        End If

        ' The name is built from the CNPJ, the yyyy-MM of the initial date and the sanitized
        ' company name. Every run for the same company and start month therefore targets the same
        ' file. A non-date txtDataInicial makes CDate throw out of this function, since this line
        ' sits outside the Try.
        lNomeArquivo = "c:\Arquivos_SpedCerrado\" & "Critica de Consistencia" & "_" & lEmpresa.CNPJ & "_" & Format(CDate(txtDataInicial.Text), "yyyy-MM") & "_" & gFuncoesDiversas.NomeDeArquivo(lEmpresa.RazaoSocial) & ".TXT"
        ' If the user declines to replace the file, the function returns False and
        ' LoopConsistencia runs no checks.
        If System.IO.File.Exists(lNomeArquivo) Then
            If MessageBox.Show("O arquivo a ser criado já existe." & vbNewLine & _
                               "Deseja substituí-lo?", "Arquivo Existente!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                System.IO.File.Delete(lNomeArquivo)
            Else
                Exit Function
            End If
        End If

        Try
            ' The writer stays open in lArquivoGravacao so the check routines can append to it.
            ' FechaArquivoSpedFiscal closes it.
            lArquivoGravacao = System.IO.File.CreateText(lNomeArquivo)
            'Cabecalho
            lLinha.Clear()
            lLinha.Append("CRITICA DO SPED FISCAL ")
            lLinha.Append(gFuncoesDiversas.gVersaoSped)
            lLinha.Append("            DATA: ")
            lLinha.Append(Format(Now.Date, "dd/MM/yyyy"))
            lArquivoGravacao.WriteLine(lLinha.ToString)

            lLinha.Clear()
            lLinha.Append("EMPRESA: ")
            ' Uses the combo's display text, which is Razao Social plus Nome Fantasia in
            ' parentheses.
            lLinha.Append(cboEmpresa.Text)
            lArquivoGravacao.WriteLine(lLinha.ToString)

            ' Becomes True only after the file is created and both header lines are written.
            CriaArquivoDeConsistencia = True
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".CriaArquivoDeConsistencia Erro ao criar o arquivo de consistência.", Err.Description, "lNomeArquivo=" & lNomeArquivo)
        End Try

    End Function
    ''' <summary>
    ''' Loads the company into lEmpresa and copies its codes and company name into the globals. On
    ''' failure it returns False and the globals keep their old values.
    ''' </summary>
    Private Function DefineEmpresa(ByVal pCodigo As Short) As Boolean
        DefineEmpresa = False

        If lEmpresa.LocalizarCodigo(pCodigo) Then
            gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
            gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
            gFuncoesDiversas.gEmpresaRazaoSocial = lEmpresa.RazaoSocial
            DefineEmpresa = True
        End If

    End Function
    Private Sub FechaArquivoSpedFiscal()

        Try
            lArquivoGravacao.Flush()
            lArquivoGravacao.Close()
            ' Shell returns the Notepad process id without waiting for it; the form carries on at
            ' once.
            Dim lResultado As Integer = Shell("C:\Windows\System32\notepad.exe " & lNomeArquivo, AppWinStyle.NormalFocus)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".FechaArquivoSpedFiscal Erro ao fechar o arquivo do sped.", Err.Description, "lNomeArquivo=" & lNomeArquivo)
        End Try

    End Sub
    ''' <summary>
    ''' Runs nothing unless the report file was created. Rows run in grid order and are matched by
    ''' exact text, so these strings must equal the ones added in PreencheGridTabela; a row with any
    ''' other text is skipped. An exception stops the remaining checks, but the file is still closed
    ''' and shown.
    ''' </summary>
    Private Sub LoopConsistencia()

        If CriaArquivoDeConsistencia() Then
            Try
                Dim lContador As Short
                For lContador = 0 To dtgvTabela.Rows.Count - 1
                    If dtgvTabela(0, lContador).Value Then

                        If dtgvTabela(1, lContador).Value = "Redução Z" Then
                            ConsisteReducaoZ()
                        ElseIf dtgvTabela(1, lContador).Value = "CAT 52 (Cupom Fiscal)" Then
                            ConsisteCAT52()
                        ElseIf dtgvTabela(1, lContador).Value = "Registros BC Cliente x Azure" Then
                            ConsisteBdClienteXAzure()
                        ElseIf dtgvTabela(1, lContador).Value = "Relação de Produtos com CST/CFOP" Then
                            RelacionaProdutosCstCfop()
                        ElseIf dtgvTabela(1, lContador).Value = "Crítica do LMC (Cliente)" Then
                            CriticaLmcCliente()
                        ElseIf dtgvTabela(1, lContador).Value = "Encerrante do LMC x Bomba (Cliente)" Then
                            CriticaEncerranteLmcBomba()
                        ElseIf dtgvTabela(1, lContador).Value = "Demonstração dos Encerrantes do LMC (Cliente)" Then
                            CriticaDemonstracaoEncerranteLmc()
                        ElseIf dtgvTabela(1, lContador).Value = CUPOM_CABECALHO_ITEM_SGP Then
                            CriticaCabecalhoEItemCupom()
                        End If

                    End If
                Next
                ' Clears the status label, which the check routines may have filled with progress
                ' text.
                lblMensagem.Text = ""
                MessageBox.Show("A consistência das informações selecionadas foram concluídas!", "Consistência dos dados Concluída!", MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopImportaDoSgp Erro desconhecido.", Err.Description, "")
                MessageBox.Show("Erro durante a consistência dos dados. O relatório pode estar incompleto." & vbNewLine & ex.Message, "Erro na Consistência dos Dados!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try

            ' Sits outside the Try, so the writer is flushed and closed after success and after
            ' failure alike.
            Call FechaArquivoSpedFiscal()
        End If

    End Sub
    ''' <summary>
    ''' Sets the checkbox on every row, or only on rows whose text contains pSomenteSemelhante
    ''' through a Like pattern. For example, "LMC" matches at least the three LMC rows. The loop
    ''' counts rows in dsTabela, so grid rows must mirror the table rows. The final selection
    ''' assumes at least one row exists.
    ''' </summary>
    Private Sub MarcaDesmarcaGrid(ByVal pMarcar As Boolean, ByVal pSomenteSemelhante As String)
        Dim lContador As Short
        For lContador = 0 To dsTabela.Tables(0).Rows.Count - 1
            If pSomenteSemelhante = "" Then
                dtgvTabela.Rows(lContador).Cells(0).Value = pMarcar
            Else
                If dtgvTabela.Rows(lContador).Cells(1).Value Like "*" & pSomenteSemelhante & "*" Then
                    dtgvTabela.Rows(lContador).Cells(0).Value = pMarcar
                End If
            End If
        Next
        dtgvTabela.Rows(0).Cells(0).Selected = True
    End Sub
    Private Sub PreencheGridTabela()

        ' The flag keeps repeated calls from adding the columns and rows a second time.
        If lColunaGridTabelaCriada = False Then
            lColunaGridTabelaCriada = True
            Dim lColunaCheckBox As New DataGridViewCheckBoxColumn
            lColunaCheckBox.DataPropertyName = "Verificar"
            lColunaCheckBox.HeaderText = "Verificar"
            lColunaCheckBox.ReadOnly = False
            lColunaCheckBox.Width = 50
            dtgvTabela.Columns.Add(lColunaCheckBox)

            Dim lColunaTexto As New DataGridViewTextBoxColumn
            lColunaTexto.DataPropertyName = "Dados"
            lColunaTexto.HeaderText = "Dados à Verificar"
            lColunaTexto.ReadOnly = True
            lColunaTexto.Width = 300
            dtgvTabela.Columns.Add(lColunaTexto)

            dsTabela = New System.Data.DataSet
            dsTabela.Tables.Add("Tabela")
            dsTabela.Tables(0).Columns.Add("Verificar", GetType(Boolean))
            dsTabela.Tables(0).Columns.Add("Dados", GetType(String))

            ' The first four checks start ticked and the LMC-related ones start unticked.
            PreencheGridTabela_AdicionaRegistro(True, "Redução Z")
            PreencheGridTabela_AdicionaRegistro(True, "CAT 52 (Cupom Fiscal)")
            PreencheGridTabela_AdicionaRegistro(True, "Registros BC Cliente x Azure")
            PreencheGridTabela_AdicionaRegistro(True, CUPOM_CABECALHO_ITEM_SGP)
            PreencheGridTabela_AdicionaRegistro(False, "Relação de Produtos com CST/CFOP")
            PreencheGridTabela_AdicionaRegistro(False, "Crítica do LMC (Cliente)")
            PreencheGridTabela_AdicionaRegistro(False, "Encerrante do LMC x Bomba (Cliente)")
            PreencheGridTabela_AdicionaRegistro(False, "Demonstração dos Encerrantes do LMC (Cliente)")


            ' Turning off AutoGenerateColumns before binding stops the grid from adding its own
            ' Verificar and Dados columns next to the two made above, which bind through
            ' DataPropertyName.
            dtgvTabela.AutoGenerateColumns = False
            dtgvTabela.DataSource = dsTabela
            dtgvTabela.DataMember = "Tabela"
        End If

    End Sub
    Private Sub PreencheGridTabela_AdicionaRegistro(ByVal pVerificar As Boolean, ByVal pDados As String)
        Dim lLinha As DataRow = dsTabela.Tables(0).NewRow()
        lLinha.Item("Verificar") = pVerificar
        lLinha.Item("Dados") = pDados
        dsTabela.Tables(0).Rows.Add(lLinha)
        ' AcceptChanges marks each new row as unchanged, so the table starts with no pending
        ' changes.
        dsTabela.AcceptChanges()

    End Sub
    ''' <summary>
    ''' Fills the range with the previous whole month. On any day of a month, the day is set to 01,
    ''' and subtracting one day gives the last day of the prior month, the final date. Overwriting
    ''' its day with 01 then gives the first of that month.
    ''' </summary>
    Private Sub PreparaData()
        Dim lData As String
        lData = Format(Now.Date, "dd/MM/yyyy")
        Mid(lData, 1, 2) = "01"
        ' Assigning the Date back to a String formats it with the current culture. The Mid on the
        ' next step assumes that format still puts a two-digit day first.
        lData = CDate(lData).AddDays(-1)
        txtDataFinal.Text = lData
        Mid(lData, 1, 2) = "01"
        txtDataInicial.Text = lData
    End Sub
End Class
