' Lists the cloud companies for the user to pick, keeps a checklist grid of data groups, and
' copies the chosen groups for the chosen company from that company's own SQL Server or PostgreSQL
' database. LoopImportaDaNuvemParaBdDoCliente builds the connection string from lEmpresa, opens
' lConexaoSgp or lConexaoPostgre, and then calls one import routine for each checked grid row. The
' client routines load rows into the shared view lDvCliente and pass each index to IncluiCliente.
' lEmpresa and gEmpresaAzure must already point at a company, and the loop must have opened the
' connection, before any import routine runs.
Imports System.Text

Partial Public Class ImportaNuvemParaCliente
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads the company list from Azure, builds the grid once, and makes the company first in the
    ''' list the active one.
    ''' </summary>
    Private Sub ImportaNuvemParaCliente_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        PreparaData()

        ' If Azure cannot be opened, End stops the whole application after the message and the log
        ' entry, so nothing below runs.
        If mServidorFuncoesDiversas.gConexaoAzure.AbreConexao Then
            ' Only companies flagged as Posto or Conveniencia are listed, sorted by the combined
            ' "Razao Social (Nome Fantasia)" text. PreparaBooleano renders the True literal for
            ' the Azure dialect.
            lSQL = "SELECT Codigo, [Razao Social] + ' (' + [Nome Fantasia] + ')' AS Nome"
            lSQL &= " FROM Empresa"
            lSQL &= " WHERE [Tipo de Empresa Posto] = " + mServidorFuncoesDiversas.gFuncoesDiversas.PreparaBooleano(True, mServidorFuncoesDiversas.gFuncoesDiversas.bdEnumAzure)
            lSQL &= " OR [Tipo de Empresa Conveniencia] = " + mServidorFuncoesDiversas.gFuncoesDiversas.PreparaBooleano(True, mServidorFuncoesDiversas.gFuncoesDiversas.bdEnumAzure)
            lSQL &= " ORDER BY Nome"

            ' The combo shows Nome and returns Codigo as SelectedValue, which is read as a company
            ' code further down.
            cboEmpresa.DisplayMember = "Nome"
            cboEmpresa.ValueMember = "Codigo"
            cboEmpresa.DataSource = mServidorFuncoesDiversas.gConexaoAzure.MontaDS(lSQL, "Cliente").Tables(0).DefaultView
        Else
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            mServidorFuncoesDiversas.gFuncoesDiversas.CriaLog(Me.GetType().Name + ".Menu_Load Erro ao conectar com o Azure.", "", "")
            End
        End If

        PreencheGridTabela()

        ' Sets the same globals as DefineEmpresa except the company's legal name.
        If cboEmpresa.SelectedValue > 0 Then
            If lEmpresa.LocalizarCodigo(CShort(cboEmpresa.SelectedValue)) Then
                mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
                mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
            End If
        End If
        mServidorFuncoesDiversas.gConexaoAzure.FechaConexao()

        Me.ActiveControl = txtCodigo
    End Sub

    ''' <summary>
    ''' Looks up the company by code in lEmpresa and copies its cloud code, database code and legal
    ''' name into the globals. Returns False and leaves the globals unchanged when the code is not
    ''' found.
    ''' </summary>
    Private Function DefineEmpresa(pCodigo As Int16) As Boolean
        DefineEmpresa = False

        If lEmpresa.LocalizarCodigo(pCodigo) Then
            mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
            mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
            mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaRazaoSocial = lEmpresa.RazaoSocial
            DefineEmpresa = True
        End If
    End Function

    ''' <summary>
    ''' Connects to the active company's own database and runs the import routine for each checked
    ''' row of the grid. It shows a completion message only when the connection opened.
    ''' </summary>
    Private Sub LoopImportaDaNuvemParaBdDoCliente()
        Dim lSbConexaoBD As New StringBuilder
        Dim lRegistro As Int16
        Dim lConectou As Boolean = True

        Try
            ' The connection string format depends on lEmpresa.TipoBD. Only the exact texts
            ' "SQLSERVER" and "POSTGRESQL" are handled.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lSbConexaoBD.Clear()
                ' SQL Server OLE DB form: host and port are joined by a comma inside DATA SOURCE.
                lSbConexaoBD.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
                lSbConexaoBD.Append(lEmpresa.IPBD)
                lSbConexaoBD.Append(",")
                lSbConexaoBD.Append(lEmpresa.PortaBD)
                lSbConexaoBD.Append(";INITIAL CATALOG=")
                lSbConexaoBD.Append(lEmpresa.NomeBD)
                lSbConexaoBD.Append(";USER ID=")
                lSbConexaoBD.Append(lEmpresa.UsuarioBD)
                lSbConexaoBD.Append(";PASSWORD=")
                lSbConexaoBD.Append(lEmpresa.SenhaBD)
                lSbConexaoBD.Append(";")
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lSbConexaoBD.Clear()
                ' PostgreSQL form: host and port go into separate Server and Port keys.
                lSbConexaoBD.Append("Server=")
                lSbConexaoBD.Append(lEmpresa.IPBD)
                lSbConexaoBD.Append(";Port=")
                lSbConexaoBD.Append(lEmpresa.PortaBD)
                lSbConexaoBD.Append(";Database=")
                lSbConexaoBD.Append(lEmpresa.NomeBD)
                lSbConexaoBD.Append(";User Id=")
                lSbConexaoBD.Append(lEmpresa.UsuarioBD)
                lSbConexaoBD.Append(";Password=")
                lSbConexaoBD.Append(lEmpresa.SenhaBD)
                lSbConexaoBD.Append(";")
            Else
                ' For any other database type the user is told, and lConectou is set to False. No
                ' connection is created and no row is imported.
                MessageBox.Show("O SGBD=" + lEmpresa.TipoBD + vbNewLine + "Da empresa=" + CStr(CInt(lEmpresa.Codigo)) + " - " + lEmpresa.NomeFantasia + vbNewLine + "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                lConectou = False
            End If

            ' The connection object is kept in a form field so that the import routines called
            ' below use this same open connection.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lConexaoSgp = New cConexaoSgp(lSbConexaoBD.ToString)
                lConectou = lConexaoSgp.AbreConexao
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lConexaoPostgre = New BrabeRio.cConexaoPostgre(lSbConexaoBD.ToString)
                lConectou = lConexaoPostgre.AbreConexao
            End If

            If lConectou Then
                ' Column 0 holds the Importar check box and column 1 the label. The label must
                ' match one of the texts added in PreencheGridTabela exactly; unchecked rows and
                ' unmatched labels are skipped. The import routines report their own failures, so
                ' their results are not checked here.
                For lRegistro = 0 To dtgvTabela.Rows.Count - 1
                    If dtgvTabela.Item(0, lRegistro).Value Then
                        If dtgvTabela.Item(1, lRegistro).Value = "Cliente (Completo)" Then
                            SgpImportaClienteCompleto()
                        ElseIf dtgvTabela.Item(1, lRegistro).Value = "Fornecedor (Completo)" Then
                            SgpImportaFornecedorCompleto()
                        ElseIf dtgvTabela.Item(1, lRegistro).Value = "Produto (Completo)" Then
                            NuvemImportaProdutoCompleto()
                        End If
                    End If
                Next

                ' The connection is closed only after every selected row has been processed.
                If lEmpresa.TipoBD = "SQLSERVER" Then
                    lConexaoSgp.FechaConexao()
                ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                    lConexaoPostgre.FechaConexao()
                End If

                ' Clears the progress text that the import routines leave in lblMensagem.
                lblMensagem.Text = ""

                MessageBox.Show("Importação das Tabelas selecionadas concluída!", "Importação de Dados Concluída!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Errors here are logged and shown, and the open connection is closed.
            mServidorFuncoesDiversas.gFuncoesDiversas.CriaLog(Me.GetType().Name + ".LoopImportaDoSgp Erro desconhecido.", Err.Description, "")
            MessageBox.Show(Me.GetType().Name & ".LoopImportaDoSgp Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The Nothing checks guard the case where the failure happened before a connection
            ' object was created.
            If lEmpresa.TipoBD = "SQLSERVER" AndAlso lConexaoSgp IsNot Nothing Then
                lConexaoSgp.FechaConexao()
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" AndAlso lConexaoPostgre IsNot Nothing Then
                lConexaoPostgre.FechaConexao()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the check box of every grid row to pMarcar. The loop count comes from the bound
    ''' DataTable.
    ''' </summary>
    Private Sub MarcaDesmarcaGrid(pMarcar As Boolean)
        Dim lRegistro As Int16

        For lRegistro = 0 To dsTabela.Tables(0).Rows.Count - 1
            dtgvTabela.Rows(lRegistro).Cells(0).Value = pMarcar
        Next
        ' Rows(0) needs at least one row, which holds once PreencheGridTabela has added its three
        ' rows.
        dtgvTabela.Rows(0).Cells(0).Selected = True
    End Sub

    Private Sub PreencheGridTabela()
        ' The flag makes this run only once, so repeated calls do not add duplicate columns or
        ' rows.
        If Not lColunaGridTabelaCriada Then
            lColunaGridTabelaCriada = True

            Dim dgvcImportar As New DataGridViewCheckBoxColumn
            ' DataPropertyName links each column to the DataTable column of the same name created
            ' below, so those names must stay in step.
            dgvcImportar.DataPropertyName = "Importar"
            dgvcImportar.HeaderText = "Importar"
            dgvcImportar.ReadOnly = False
            dgvcImportar.Width = 50
            dtgvTabela.Columns.Add(dgvcImportar)

            Dim dgvtcDados As New DataGridViewTextBoxColumn
            dgvtcDados.DataPropertyName = "Dados"
            dgvtcDados.HeaderText = "Dados à Importar"
            dgvtcDados.ReadOnly = True
            dgvtcDados.Width = 300
            dtgvTabela.Columns.Add(dgvtcDados)

            dsTabela = New DataSet
            dsTabela.Tables.Add("Tabela")
            dsTabela.Tables(0).Columns.Add("Importar", GetType(Boolean))
            dsTabela.Tables(0).Columns.Add("Dados", GetType(String))

            ' All three groups start checked. These labels are the exact texts matched in
            ' LoopImportaDaNuvemParaBdDoCliente.
            PreencheGridTabela_AdicionaRegistro(True, "Cliente (Completo)")
            PreencheGridTabela_AdicionaRegistro(True, "Fornecedor (Completo)")
            PreencheGridTabela_AdicionaRegistro(True, "Produto (Completo)")

            ' With auto-generation off, binding to the DataSet does not add a second set of
            ' columns taken from the table.
            dtgvTabela.AutoGenerateColumns = False
            dtgvTabela.DataSource = dsTabela
            dtgvTabela.DataMember = "Tabela"
        End If
    End Sub

    ''' <summary>
    ''' Appends one Importar/Dados row to the grid's backing table.
    ''' </summary>
    Private Sub PreencheGridTabela_AdicionaRegistro(pImportar As Boolean, pDados As String)
        Dim drwLinha As DataRow
        drwLinha = dsTabela.Tables(0).NewRow

        drwLinha("Importar") = pImportar
        drwLinha("Dados") = pDados

        dsTabela.Tables(0).Rows.Add(drwLinha)
        ' AcceptChanges marks the new row as Unchanged, so the table holds no pending changes.
        dsTabela.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Fills the date range with the whole previous month. On any day of month M, the final date
    ''' becomes the last day of M-1 and the initial date the first day of M-1.
    ''' </summary>
    Private Sub PreparaData()
        Dim lData As String
        lData = Format(Now.Date, "dd/MM/yyyy")
        ' Overwrites the day with "01" to get the first day of the current month. This depends on
        ' the string starting with a two-digit day.
        Mid(lData, 1, 2) = "01"
        ' One day before the first of the month is the last day of the previous month. Assigning
        ' the Date back to a String formats it in the current culture.
        lData = CDate(lData).AddDays(-1)
        txtDataFinal.Text = lData
        ' Replacing the day of that last-day string gives the first day of the same previous
        ' month.
        Mid(lData, 1, 2) = "01"
        txtDataInicial.Text = lData
    End Sub

    ''' <summary>
    ''' Returns True only when both boxes hold valid dates and the final date is not earlier than
    ''' the initial one. On failure it shows a message and focuses the box that needs correcting.
    ''' </summary>
    Private Function ValidaCampos() As Boolean
        ValidaCampos = False

        If Not IsDate(txtDataInicial.Text) Then
            MessageBox.Show("Informe uma data inicial válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataInicial.Focus()
        ElseIf Not IsDate(txtDataFinal.Text) Then
            MessageBox.Show("Informe uma data final válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
        ElseIf CDate(txtDataFinal.Text) < CDate(txtDataInicial.Text) Then
            MessageBox.Show("A data final não pode ser menor que a data inicial.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
        Else
            ValidaCampos = True
        End If
    End Function

    ''' <summary>
    ''' Incremental client import. It finds the latest change date among this company's clients in
    ''' Azure and then sends every local client changed on or after that moment to IncluiCliente
    ''' with True.
    ''' </summary>
    Private Function SgpImportaClienteAtualizacao() As Boolean
        Dim lRegistro As Integer
        Dim lContaAlteracao As Integer = 0

        SgpImportaClienteAtualizacao = False

        Try
            Dim lDvAzure As Data.DataView

            lSbSQL.Clear()
            ' TOP 1 with DESC gives the newest change date. If the company has no clients in
            ' Azure, Item(0) raises an error, the catch below reports it, and nothing is imported.
            lSbSQL.Append("SELECT TOP 1 [Data da Alteracao]")
            lSbSQL.Append(" FROM Cliente")
            lSbSQL.Append(" WHERE Empresa = " + mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append(" ORDER BY [Data da Alteracao] DESC")

            lDvAzure = mServidorFuncoesDiversas.gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView
            Dim lDataAlteracaoCliente As Date = lDvAzure.Item(0).Item("Data da Alteracao")
            lDvAzure.Dispose()

            lSbSQL.Clear()
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lSbSQL.Append("SELECT Codigo, [Razao Social], CGC, CPF, [Inscricao Estadual], Endereco, Bairro, Cidade, UF, CEP, ")
                lSbSQL.Append("Telefone, Fax, Email, [Data da Alteracao]")
                lSbSQL.Append(" FROM Cliente")
                ' The >= comparison also picks up rows changed at exactly that instant.
                ' PreparaDataHora formats the date for the bdEnumSgp dialect, and this is used for
                ' both database types.
                lSbSQL.Append(" WHERE [Data da Alteracao] >= " + mServidorFuncoesDiversas.gFuncoesDiversas.PreparaDataHora(lDataAlteracaoCliente, mServidorFuncoesDiversas.gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(" ORDER BY Codigo")
                lDvCliente = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                ' The PostgreSQL columns are aliased to the SQL Server names so IncluiCliente can
                ' read one shape from lDvCliente. CPF is filled from cgc here.
                lSbSQL.Append("SELECT codigo AS Codigo, razao_social AS ""Razao Social"", cgc AS CGC, cgc AS CPF, inscricao_estadual AS ""Inscricao Estadual"", endereco AS Endereco, bairro AS Bairro, cidade AS Cidade, uf AS UF, cep AS CEP, ")
                lSbSQL.Append("telefone AS Telefone, fax AS Fax, email AS Email, data_alteracao AS ""Data da Alteracao""")
                lSbSQL.Append(" FROM cliente")
                lSbSQL.Append(" WHERE data_alteracao >= " + mServidorFuncoesDiversas.gFuncoesDiversas.PreparaDataHora(lDataAlteracaoCliente, mServidorFuncoesDiversas.gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(" ORDER BY codigo")
                lDvCliente = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            End If

            If lDvCliente.Count > 0 Then
                For lRegistro = 0 To lDvCliente.Count - 1
                    ' Updates the progress count, and DoEvents repaints the form while the loop
                    ' runs on the UI thread.
                    lblMensagem.Text = "Aguarde... Importando Cliente (" + (lRegistro + 1).ToString + " de " + lDvCliente.Count.ToString + " )"
                    Application.DoEvents()

                    ' A failed row only shows a message; the loop goes on with the next client.
                    If Not IncluiCliente(lRegistro, True) Then
                        MessageBox.Show("Não foi possível incluir o Cliente Codigo=" & lDvCliente(lRegistro)("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Next
            End If

            lDvCliente.Dispose()
        Catch ex As Exception
            MessageBox.Show(Me.GetType().Name + ".SgpImportaClienteAtualizacao Erro desconhecido." + vbNewLine + Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The log keeps the last SQL text built, so the failing statement can be identified.
            mServidorFuncoesDiversas.gFuncoesDiversas.CriaLog(Me.GetType().Name + ".SgpImportaClienteAtualizacao Erro desconhecido.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Full client import. It offers to delete this company's existing clients in Azure first, and
    ''' then passes every local client, without a date filter, to IncluiCliente with False.
    ''' </summary>
    Private Function SgpImportaClienteCompleto() As Boolean
        Dim lRegistro As Integer
        Dim lContaExclusao As Integer = 0

        SgpImportaClienteCompleto = False

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
            lSbSQL.Append(" FROM Cliente")
            lSbSQL.Append(" WHERE Empresa = " + mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaAzure.ToString)

            Dim lDvAzure As Data.DataView

            lDvAzure = mServidorFuncoesDiversas.gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView

            ' The question is only asked when Azure already holds clients for this company.
            If lDvAzure.Item(0).Item("Quantidade") > 0 Then
                ' Button2 (No) is the default, so pressing Enter keeps the existing records.
                If MessageBox.Show("Existe " & lDvAzure.Item(0).Item("Quantidade") & " registro(s) na tabela Cliente!" & vbNewLine &
                                   "Deseja Excluí-los antes de importar?", "Exclusão de Cliente!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    lSbSQL.Clear()
                    lSbSQL.Append("DELETE")
                    lSbSQL.Append(" FROM Cliente")
                    lSbSQL.Append(" WHERE Empresa = " + mServidorFuncoesDiversas.gFuncoesDiversas.gEmpresaAzure.ToString)

                    ' The returned value is treated as the number of rows deleted; zero leads to
                    ' the error message below.
                    lContaExclusao = mServidorFuncoesDiversas.gConexaoAzure.ExecutaComandoSQLSemRetorno(lSbSQL.ToString, 1000)

                    If lContaExclusao > 0 Then
                        MessageBox.Show("Foi excluído " & lContaExclusao & " registro(s) da tabela Cliente!", "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        ' The count read before the delete is still available here because
                        ' lDvAzure is disposed only afterwards.
                        MessageBox.Show("Não foi possível excluir os " & lDvAzure.Item(0).Item("Quantidade") & " registro(s) da tabela Cliente!", "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End If

            lDvAzure.Dispose()

            lSbSQL.Clear()

            ' Same column set and aliases as the incremental import, but every client row is read.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lSbSQL.Append("SELECT Codigo, [Razao Social], CGC, CPF, [Inscricao Estadual], Endereco, Bairro, Cidade, UF, CEP, ")
                lSbSQL.Append("Telefone, Fax, Email, [Data da Alteracao]")
                lSbSQL.Append(" FROM Cliente")
                lSbSQL.Append(" ORDER BY Codigo")
                lDvCliente = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lSbSQL.Append("SELECT codigo AS Codigo, razao_social AS ""Razao Social"", cgc AS CGC, cgc AS CPF, inscricao_estadual AS ""Inscricao Estadual"", endereco AS Endereco, bairro AS Bairro, cidade AS Cidade, uf AS UF, cep AS CEP, ")
                lSbSQL.Append("telefone AS Telefone, fax AS Fax, email AS Email, data_alteracao AS ""Data da Alteracao""")
                lSbSQL.Append(" FROM cliente")
                lSbSQL.Append(" ORDER BY codigo")
                lDvCliente = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            End If

            If lDvCliente.Count > 0 Then
                For lRegistro = 0 To lDvCliente.Count - 1
                    lblMensagem.Text = "Aguarde... Importando Cliente (" + (lRegistro + 1).ToString + " de " + lDvCliente.Count.ToString + " )"
                    Application.DoEvents()

                    ' False marks this as the full import, unlike the True passed by the
                    ' incremental routine.
                    If Not IncluiCliente(lRegistro, False) Then
                        MessageBox.Show("Não foi possível incluir o Cliente Codigo=" & lDvCliente(lRegistro)("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Next
            End If

            lDvCliente.Dispose()
        Catch ex As Exception
            ' As in the incremental routine, the error is shown and then logged together with the
            ' SQL text last built.
            MessageBox.Show(Me.GetType().Name + ".SgpImportaClienteCompleto Erro desconhecido." + vbNewLine + Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            mServidorFuncoesDiversas.gFuncoesDiversas.CriaLog(Me.GetType().Name + ".SgpImportaClienteCompleto Erro desconhecido.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Function

End Class
