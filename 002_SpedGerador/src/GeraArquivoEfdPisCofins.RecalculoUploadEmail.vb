' Recalculates the PIS/COFINS tax fields of stored invoice items, then uploads the generated
' contribution file to Azure storage and sends notification email. LoopRecalculaPisCofins reads
' the item keys for the chosen company and date range. For each item it loads the item into the
' shared lMovimentoNotaFiscalItem and its product group into lProdutoGrupo. RecalculaPisCofins
' then derives the CST codes, rates, bases and values from those two objects and saves the item.
' For the upload, lNomeArquivo must already name the file, as VerificaExistenciaArquivoDaEmpresa
' sets it. UploadArquivo then inserts a cMovimentoUpload record before sending the file, and
' btnUpload_Click holds the Azure connection open around upload and email.
Imports System.IO
Imports BrabeRio

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

#Region "PIS COFINS"

    ''' <summary>
    ''' Works on the shared lMovimentoNotaFiscalItem and lProdutoGrupo, so both must already be
    ''' loaded for the same item, as LoopRecalculaPisCofins does. The remaining parameters are only
    ''' the item's key for Alterar. Returns True only when the save succeeds.
    ''' </summary>
    Public Function RecalculaPisCofins(ByVal pEntrada As Boolean, ByVal pCstPisCofins As Int16, ByVal pDataEmissao As DateTime, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoPartidipante As Int32, ByVal pOrdem As Int16) As Boolean

        Dim lCstPis As String = ""
        Dim lCstCofins As String = ""

        RecalculaPisCofins = False
        ' The product group supplies the starting CST, choosing its entry or exit code by the
        ' item's direction; the CFOP checks below may override it.
        If pEntrada Then
            lCstPis = lProdutoGrupo.CstPisEntrada
            lCstCofins = lProdutoGrupo.CstCofinsEntrada
        Else
            lCstPis = lProdutoGrupo.CstPisSaida
            lCstCofins = lProdutoGrupo.CstCofinsSaida
        End If

        ' CFOPs starting with 1 or 2 are entries (in-state or interstate) and those with 5 or 6
        ' are exits. The sets tested are disjoint, so at most one override applies.
        If lMovimentoNotaFiscalItem.CFOP = "1403" Or lMovimentoNotaFiscalItem.CFOP = "2403" Then
            lCstPis = "70"
            lCstCofins = "70"
        End If
        If lMovimentoNotaFiscalItem.CFOP = "1920" Or lMovimentoNotaFiscalItem.CFOP = "2920" Then
            lCstPis = "90"
            lCstCofins = "90"
        End If
        If lMovimentoNotaFiscalItem.CFOP = "1921" Or lMovimentoNotaFiscalItem.CFOP = "2921" Then
            lCstPis = "70"
            lCstCofins = "70"
        End If
        If lMovimentoNotaFiscalItem.CFOP = "1551" Or lMovimentoNotaFiscalItem.CFOP = "2551" Then
            lCstPis = "70"
            lCstCofins = "70"
        End If
        If lMovimentoNotaFiscalItem.CFOP = "1556" Or lMovimentoNotaFiscalItem.CFOP = "2556" Then
            lCstPis = "70"
            lCstCofins = "70"
        End If
        If lMovimentoNotaFiscalItem.CFOP = "1949" Or lMovimentoNotaFiscalItem.CFOP = "2949" Then
            lCstPis = "99"
            lCstCofins = "99"
        End If

        If lMovimentoNotaFiscalItem.CFOP = "5929" Or lMovimentoNotaFiscalItem.CFOP = "6929" Then
            lCstPis = "08"
            lCstCofins = "08"
        ElseIf lMovimentoNotaFiscalItem.CFOP = "5915" Or lMovimentoNotaFiscalItem.CFOP = "6915" Then
            lCstPis = "08"
            lCstCofins = "08"
        End If
        If lMovimentoNotaFiscalItem.CFOP = "5909" Or lMovimentoNotaFiscalItem.CFOP = "6909" Then
            lCstPis = "08"
            lCstCofins = "08"
        End If

        ' Runs after the CFOP overrides, so for these company codes every entry ends as CST 73.
        ' For example, a CFOP 1949 entry for company 52 becomes 73 rather than 99, and a 1403
        ' entry keeps the group rate, because the CST 70 zeroing below no longer matches.
        If gFuncoesDiversas.gEmpresaAzure = "52" Or gFuncoesDiversas.gEmpresaAzure = "59" Or gFuncoesDiversas.gEmpresaAzure = "55" _
            Or gFuncoesDiversas.gEmpresaAzure = "72" Or gFuncoesDiversas.gEmpresaAzure = "79" Then
            If pEntrada Then
                lCstPis = "73"
                lCstCofins = "73"
            End If
        End If

        lMovimentoNotaFiscalItem.CSTPIS = lCstPis
        lMovimentoNotaFiscalItem.CSTCOFINS = lCstCofins

        ' Rates come from the group, and bases and values are reset to zero first. Any item whose
        ' rate ends at zero is therefore saved with zero base and tax.
        lMovimentoNotaFiscalItem.AliquotaPIS = lProdutoGrupo.AliquotaPis
        lMovimentoNotaFiscalItem.ValorBCPIS = 0
        lMovimentoNotaFiscalItem.ValorAliquotaPIS = 0
        lMovimentoNotaFiscalItem.ValorPIS = 0

        lMovimentoNotaFiscalItem.AliquotaCOFINS = lProdutoGrupo.AliquotaCofins
        lMovimentoNotaFiscalItem.ValorBCCOFINS = 0
        lMovimentoNotaFiscalItem.ValorAliquotaCOFINS = 0
        lMovimentoNotaFiscalItem.ValorCOFINS = 0

        ' These exit CFOPs carry no PIS/COFINS, so their rates are zeroed. The 5920/6920 and
        ' 5929/6929 branches also rewrite the item's CST. The local lCstPis/lCstCofins used below
        ' are left unchanged.
        If lMovimentoNotaFiscalItem.CFOP = "5915" Or lMovimentoNotaFiscalItem.CFOP = "6915" Then
            lMovimentoNotaFiscalItem.AliquotaPIS = 0
            lMovimentoNotaFiscalItem.AliquotaCOFINS = 0
        ElseIf lMovimentoNotaFiscalItem.CFOP = "5920" Or lMovimentoNotaFiscalItem.CFOP = "6920" Then
            lMovimentoNotaFiscalItem.AliquotaPIS = 0
            lMovimentoNotaFiscalItem.AliquotaCOFINS = 0
            lMovimentoNotaFiscalItem.CSTPIS = 8
            lMovimentoNotaFiscalItem.CSTCOFINS = 8
        ElseIf lMovimentoNotaFiscalItem.CFOP = "5929" Or lMovimentoNotaFiscalItem.CFOP = "6929" Then
            lMovimentoNotaFiscalItem.AliquotaPIS = 0
            lMovimentoNotaFiscalItem.AliquotaCOFINS = 0
            lMovimentoNotaFiscalItem.CSTPIS = 8
            lMovimentoNotaFiscalItem.CSTCOFINS = 8
        End If

        ' CST 70 items keep no rate, so the base and value computation below is skipped for them.
        If lCstPis = "70" Then
            lMovimentoNotaFiscalItem.AliquotaPIS = 0
        End If
        If lCstCofins = "70" Then
            lMovimentoNotaFiscalItem.AliquotaCOFINS = 0
        End If

        ' Base is item total minus discount, and tax is base times rate over 100. It is formatted
        ' to two decimals and converted back into the numeric field. Example: total 210, discount
        ' 10, PIS rate 1.65 gives base 200 and ValorPIS 3.30. A COFINS rate of 7.6 on the same
        ' base gives 15.20.
        If lMovimentoNotaFiscalItem.AliquotaPIS > 0 Then
            lMovimentoNotaFiscalItem.ValorBCPIS = (lMovimentoNotaFiscalItem.ValorTotal - lMovimentoNotaFiscalItem.ValorDesconto)
            lMovimentoNotaFiscalItem.ValorPIS = Format(((lMovimentoNotaFiscalItem.ValorBCPIS * lMovimentoNotaFiscalItem.AliquotaPIS) / 100), "0000000000.00")
        End If

        If lMovimentoNotaFiscalItem.AliquotaCOFINS > 0 Then
            lMovimentoNotaFiscalItem.ValorBCCOFINS = (lMovimentoNotaFiscalItem.ValorTotal - lMovimentoNotaFiscalItem.ValorDesconto)
            lMovimentoNotaFiscalItem.ValorCOFINS = Format(((lMovimentoNotaFiscalItem.ValorBCCOFINS * lMovimentoNotaFiscalItem.AliquotaCOFINS) / 100), "0000000000.00")
        End If

        ' Persists the item under its full key (company, emission date, model, series, number,
        ' participant, order).
        If lMovimentoNotaFiscalItem.Alterar(gFuncoesDiversas.gEmpresaAzure, pDataEmissao, pCodigoModelo, pSerie, pNumero, pCodigoPartidipante, pOrdem) Then
            RecalculaPisCofins = True
        Else
            MessageBox.Show("Não foi possível Alterar o Ítem da Nota Fiscal.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Function

    ''' <summary>
    ''' Recalculates every invoice item of the chosen company in the period from its product's
    ''' group. Opens and closes the Azure connection itself, as the button's handler does not.
    ''' </summary>
    Private Sub LoopRecalculaPisCofins()
        ' Loads every invoice item of the company and period and recalculates each one. Only key
        ' columns are fetched; each row is reloaded through LocalizarCodigo so the shared objects
        ' hold full data.
        Dim lDsItem As New DataSet
        Try
            If gConexaoAzure.AbreConexao Then
                lblMensagem.Text = "Aguarde... Recalculando PIS/COFINS!"
                ' DoEvents lets the label repaint before the synchronous query and loop block the
                ' UI.
                Application.DoEvents()
                Dim lCmd As New SqlClient.SqlCommand("SELECT [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante], Ordem FROM MovimentoNotaFiscalItem WHERE Empresa = @Empresa AND [Data da Emissao] >= @DataInicial AND [Data da Emissao] <= @DataFinal", gBdFuncoesDiversas.gConnAzure)
                lCmd.Parameters.AddWithValue("@Empresa", gFuncoesDiversas.gEmpresaAzure)
                ' CDate throws on an unparsable date text, which lands in the Catch below and is
                ' only logged.
                lCmd.Parameters.AddWithValue("@DataInicial", CDate(txtDataInicial.Text))
                lCmd.Parameters.AddWithValue("@DataFinal", CDate(txtDataFinal.Text))
                Dim lDataAdapter As New SqlClient.SqlDataAdapter(lCmd)
                lDataAdapter.Fill(lDsItem, "MovimentoNotaFiscalItem")
                For Each lItem As DataRow In lDsItem.Tables(0).Rows
                    If lMovimentoNotaFiscalItem.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lItem("Data da Emissao"), lItem("Codigo do Modelo"), lItem("Serie"), lItem("Numero"), lItem("Codigo do Participante"), lItem("Ordem")) Then
                        ' The group is found by first asking lProduto for the product's group
                        ' code. Items whose row or group cannot be loaded are skipped without a
                        ' message.
                        If lProdutoGrupo.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lProduto.TrazCodigoGrupo(gFuncoesDiversas.gEmpresaAzure, lMovimentoNotaFiscalItem.CodigoProduto)) Then
                            RecalculaPisCofins(lMovimentoNotaFiscalItem.Entrada, lMovimentoNotaFiscalItem.CSTPIS, lItem("Data da Emissao"), lItem("Codigo do Modelo"), lItem("Serie"), lItem("Numero"), lItem("Codigo do Participante"), lItem("Ordem"))
                        End If
                    End If
                Next
                ' The count is of rows fetched, so it includes items that were skipped or whose
                ' save failed.
                MessageBox.Show("PIS/COFINS recalculado em " & lDsItem.Tables(0).Rows.Count & " itens.", "Fim de Processamento.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".LoopRecalculaPisCofins Erro não identificado.", Err.Description, "")
        Finally
            ' Runs on success, failure and exception alike, so the label is cleared and the
            ' connection closed in every case.
            lblMensagem.Text = ""
            gConexaoAzure.FechaConexao()
        End Try
    End Sub

#End Region

    'Botão Upload
    Private Sub btnUpload_Click(sender As System.Object, e As System.EventArgs) Handles btnUpload.Click
        ' There is no Catch here, because UploadArquivo and EnviarEmail handle their own
        ' exceptions. The Finally still closes the connection opened below.
        Try

            If gConexaoAzure.AbreConexao Then
                If UploadArquivo() Then
                    ' When the checkbox is ticked, email goes out without asking. Otherwise the
                    ' user is asked, with No as the default button.
                    If chkEnviarEmail.Checked Then
                        EnviarEmail()
                    Else
                        If MessageBox.Show("Deseja enviar o email notificando o upload?",
                                           "Confirmação de Envio de Email",
                                           MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                            EnviarEmail()
                        End If
                    End If
                End If
            End If

        Finally
            gConexaoAzure.FechaConexao()
        End Try
    End Sub

    'Metodo de UPLOAD
    Private Function UploadArquivo() As Boolean
        ' Returns True only when the file exists, the user confirms, the upload record is inserted
        ' and the transfer succeeds. Declining the confirmation leaves it False without a message.
        UploadArquivo = False
        Try
            AtualizeProgresso("Verificando a existência do arquivo", "...")
            ' lNomeArquivo must be set beforehand, as VerificaExistenciaArquivoDaEmpresa does.
            If File.Exists(lNomeArquivo) Then

                lblMensagem.Text = String.Empty

                If MessageBox.Show("Deseja enviar arquivo " & lNomeArquivo & "?",
                                   "Confirmação de Envio",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    AtualizeProgresso("Salvando dados do upload", "...", True)

                    lMovimentoUpload = PreencheDadosMovimentoUpload()

                    If Not IsNothing(lMovimentoUpload) Then

                        ' The upload record is inserted before the transfer, so it stays saved
                        ' even if ExecuteUpload then returns False.
                        If lMovimentoUpload.Incluir Then
                            AtualizeProgresso("Enviando arquivo para windows azure", "...", True)
                            ' The file goes to the "sped" container.
                            If IntegracaoAzure.ExecuteUpload(lNomeArquivo, "sped") Then
                                AtualizeProgresso("Arquivo enviado com sucesso", "!!")
                                MessageBox.Show("Arquivo enviado com sucesso!", "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                UploadArquivo = True
                            Else
                                AtualizeProgresso("Não foi possível enviar o arquivo", ".")
                                MessageBox.Show("Não foi possível enviar o arquivo.", "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                UploadArquivo = False
                            End If

                        Else
                            MessageBox.Show("Não foi possível executar o upload, o sistema não conseguiu salvar as informações necessárias",
                                       "Envio de arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                            UploadArquivo = False
                        End If
                    Else
                        MessageBox.Show("Não foi possível executar o upload, o sistema não conseguiu salvar as informações necessárias",
                                           "Envio de arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                        UploadArquivo = False
                    End If
                End If

            Else
                MessageBox.Show("Arquivo não encontrado.", "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information)
                AtualizeProgresso("Arquivo não encontrado", ".")
                UploadArquivo = False
            End If
        Catch ex As Exception
            MessageBox.Show("Erro no envio do arquivo: " & ex.Message, "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Error)
            AtualizeProgresso("Erro no envio do arquivo: " & ex.Message, "")
            UploadArquivo = False
        Finally
            ' Restores the cursor that AtualizeProgresso may have left as a wait cursor, including
            ' after an exception.
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' Builds the upload record from the current form state and the file name in lNomeArquivo. It
    ''' is not saved here; UploadArquivo calls Incluir.
    ''' </summary>
    Private Function PreencheDadosMovimentoUpload() As cMovimentoUpload
        Dim mInfoArquivo As FileInfo = New FileInfo(lNomeArquivo)
        Dim mRetorno As New cMovimentoUpload()
        With mRetorno
            .Empresa = cboEmpresa.SelectedValue
            ' Competency is taken from the final date text as typed.
            .DataCompetencia = txtDataFinal.Text
            .ArquivoOriginal = rbtArquivoOriginal.Checked
            ' Type 2 marks a PIS/COFINS file, and EnviarEmail passes the same value.
            .TipoSped = 2 'Em 2016 é pis cofins - UF.Icms
            .DataUpload = Date.Now
            .NomeArquivo = mInfoArquivo.Name
            .CaminhoContainer = "http://arquivos.example/sped/"
            .ArquivoComLmc = False
            .ArquivoComCupomFiscal = chkbGeraCupom.Checked
            .ArquivoComInventario = False
            .CodigoUsuario = gFuncoesDiversas.gCodigoUsuarioWeb
            .Observacao = String.Empty
        End With
        Return mRetorno
    End Function

    ''' <summary>
    ''' Looks in NOME_DIRETORIO for a file matching the "*Contribuicoes*&lt;CNPJ&gt;*.TXT" pattern.
    ''' It keeps whichever match GetFiles returns first in lNomeArquivo. With no match it returns
    ''' False and leaves lNomeArquivo as it was.
    ''' </summary>
    Private Function VerificaExistenciaArquivoDaEmpresa(ByVal CnpjEmpresa As String) As Boolean
        VerificaExistenciaArquivoDaEmpresa = False
        Dim mDir As New DirectoryInfo(NOME_DIRETORIO)
        For Each fi As FileInfo In mDir.GetFiles("*Contribuicoes*" & CnpjEmpresa & "*.TXT")    'Pego o Nome do Arquivo
            lNomeArquivo = fi.FullName
            VerificaExistenciaArquivoDaEmpresa = True
            Exit For

        Next
    End Function


    'Metodo de ENVIO DE EMAIL
    Private Function EnviarEmail() As Boolean
        ' Returns False only when an exception occurs; the number of messages sent is shown but
        ' not returned.
        Dim MensagensEnviadas As Int32 = 0
        Try

            AtualizeProgresso("Enviando emails", "...")
            ' DefineEmpresa must run first because it fills lEmpresa for the call below.
            DefineEmpresa()
            ' Competency is month/year of the final date, so a final date in March gives "03/"
            ' followed by the year.
            MensagensEnviadas = IntegracaoAzure.EnviarEmail(CDate(txtDataFinal.Text).ToString("MM/yyyy"), 2, lEmpresa)

            AtualizeProgresso(String.Format("{0} Email(s) enviados com sucesso", MensagensEnviadas), "!!")

        Catch ex As Exception
            MessageBox.Show("Erro ao Tentar Enviar Emails: " & ex.Message)
            AtualizeProgresso("Erro ao Tentar Enviar Emails", "!!")
            Return False
        End Try
        Return True
    End Function

    'Atualiza Mensagem
    Private Sub AtualizeProgresso(ByVal mensagem As String, Optional ByVal Pontuacao As String = "...", Optional ByVal CursorDeEspera As Boolean = False)
        lblMensagem.Text = mensagem & Pontuacao
        Application.DoEvents()
        If CursorDeEspera Then
            Cursor.Current = Cursors.WaitCursor
        Else
            Cursor.Current = Cursors.Default
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Resolves a participant's state index: a customer for own emission, a supplier otherwise.
    ''' Returns 0 with an error message when either the participant or its state is not found. It
    ''' reuses the shared lCliente, lFornecedor and lUnidadeFederacao objects, which stay loaded
    ''' afterwards.
    ''' </summary>
    Private Function BuscaIndiceUF(ByVal pEmpresa As Int16, ByVal pCodigoParticipante As Int32, ByVal pEmissaoPropria As Boolean) As Int16
        BuscaIndiceUF = 0
        If pEmissaoPropria Then
            If lCliente.LocalizarCodigo(pEmpresa, pCodigoParticipante) Then
                If lUnidadeFederacao.LocalizarCodigo(lCliente.Estado) Then
                    BuscaIndiceUF = lUnidadeFederacao.Indice
                Else
                    MessageBox.Show("Não foi possível localizar a UF:" & lCliente.Estado, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                MessageBox.Show("Não foi possível localizar o cliente:" & pCodigoParticipante, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            If lFornecedor.LocalizarCodigo(pEmpresa, pCodigoParticipante) Then
                If lUnidadeFederacao.LocalizarCodigo(lFornecedor.Estado) Then
                    BuscaIndiceUF = lUnidadeFederacao.Indice
                Else
                    MessageBox.Show("Não foi possível localizar a UF:" & lFornecedor.Estado, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Else
                MessageBox.Show("Não foi possível localizar o Fornecedor:" & pCodigoParticipante, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Function


End Class
