Partial Public Class ImportaNuvemParaCliente
    Inherits System.Windows.Forms.Form

#Region "Eventos"

    ''' <summary>
    ''' A click first validates both dates, then opens Azure, applies the combo's company with
    ''' DefineEmpresa and runs the import loop. The loop catches its own errors, so FechaConexao is
    ''' reached after every selected table has been processed. If Azure cannot be opened, End
    ''' terminates the whole application rather than just this form.
    ''' </summary>
    Private Sub btnImportaTabelaSelecionada_Click(sender As System.Object, e As System.EventArgs) Handles btnImportaTabelaSelecionada.Click
        If ValidaCampos() Then
            ' ValidaCampos has already confirmed that both texts pass IsDate, so these CDate calls
            ' run only on parseable dates.
            lDataInicial = CDate(txtDataInicial.Text)
            lDataFinal = CDate(txtDataFinal.Text)
            If gConexaoAzure.AbreConexao Then
                ' The Boolean result is not checked. On a miss, the shared company codes keep the
                ' values from the last successful lookup, and the import runs against them.
                DefineEmpresa(cboEmpresa.SelectedValue)
                LoopImportaDaNuvemParaBdDoCliente()
                gConexaoAzure.FechaConexao()
            Else
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnImportaTabelaSelecionada_Click Erro ao conectar com o Azure.", "", "")
                End
            End If
        End If
    End Sub

    Private Sub btnDesmarcar_Click(sender As System.Object, e As System.EventArgs) Handles btnDesmarcar.Click
        ' MarcaDesmarcaGrid writes False into the "Importar" checkbox of every grid row.
        MarcaDesmarcaGrid(False)
    End Sub

    Private Sub btnMarcar_Click(sender As System.Object, e As System.EventArgs) Handles btnMarcar.Click
        MarcaDesmarcaGrid(True)
    End Sub

    Private Sub txtDataInicial_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtDataInicial.GotFocus
        txtDataInicial.Text = gFuncoesDiversas.DesmascaraData(txtDataInicial.Text)
        ' Once the mask is removed, the first four characters are selected, so typing overwrites
        ' them instead of appending.
        txtDataInicial.Select(0, 4)
    End Sub

    Private Sub txtDataInicial_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataInicial.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Enter (13) is turned into 0 before ValidaInteiro runs, and a zero marks the key as
        ' handled, so the Enter is never inserted into the box. If ValidaInteiro zeroes any other
        ' key, that key is dropped by the same test.
        If KeyAscii = 13 Then
            KeyAscii = 0
            txtDataFinal.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtDataInicial_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataInicial.LostFocus
        ' The mask is put back on exit, and this masked text is what ValidaCampos and the Click
        ' handler later parse.
        txtDataInicial.Text = gFuncoesDiversas.MascaraData(txtDataInicial.Text)
    End Sub

    Private Sub txtDataFinal_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtDataFinal.GotFocus
        txtDataFinal.Text = gFuncoesDiversas.DesmascaraData(txtDataFinal.Text)
        txtDataFinal.Select(0, 4)
    End Sub

    Private Sub txtDataFinal_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataFinal.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            KeyAscii = 0
            ' With Enter, focus moves from txtCodigo to txtDataInicial, then to txtDataFinal and
            ' finally to the import button, so a user can fill the form using only the keyboard.
            btnImportaTabelaSelecionada.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtDataFinal_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataFinal.LostFocus
        txtDataFinal.Text = gFuncoesDiversas.MascaraData(txtDataFinal.Text)
    End Sub

    Private Sub txtParcial_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtParcial.GotFocus
        txtParcial.SelectAll()
    End Sub

    ' txtParcial leva um trecho de SQL (condição), então só o Enter é tratado.
    Private Sub txtParcial_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtParcial.KeyPress
        If Asc(e.KeyChar) = 13 Then
            ' Marking the key handled keeps the carriage return out of the text, and focus jumps
            ' to the import button.
            e.Handled = True
            btnImportaTabelaSelecionada.Focus()
        End If
    End Sub

    Private Sub txtParcial_LostFocus(sender As Object, e As System.EventArgs) Handles txtParcial.LostFocus
        ' Surrounding spaces are removed when focus leaves the box.
        txtParcial.Text = txtParcial.Text.Trim
    End Sub

    Private Sub txtCodigo_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtCodigo.GotFocus
        txtCodigo.SelectAll()
    End Sub

    Private Sub txtCodigo_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtCodigo.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            KeyAscii = 0
            ' Enter jumps past the combo straight to the initial date. Like the date boxes, this
            ' box accepts only keys that ValidaInteiro leaves non-zero.
            txtDataInicial.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtCodigo_LostFocus(sender As System.Object, e As System.EventArgs) Handles txtCodigo.LostFocus
        ' Val returns 0 for empty or non-numeric text, so a blank box leaves the combo unchanged.
        ' CShort needs the text to fit in Int16 (up to 32,767).
        If Val(txtCodigo.Text) > 0 Then
            cboEmpresa.SelectedValue = CShort(txtCodigo.Text)
            ' MostraConexao opens and closes its own Azure connection, so every code change costs
            ' one Azure round trip.
            MostraConexao()
        End If
    End Sub

    Private Sub cboEmpresa_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles cboEmpresa.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            ' Marking Enter as handled stops the combo from processing it further while focus
            ' moves to the initial date.
            txtDataInicial.Focus()
        End If
    End Sub

    Private Sub cboEmpresa_LostFocus(sender As Object, e As System.EventArgs) Handles cboEmpresa.LostFocus
        ' This handler, together with SelectedValueChanged, keeps txtCodigo and the combo in step
        ' in both directions. Each time the combo loses focus, MostraConexao also makes an Azure
        ' round trip.
        txtCodigo.Text = cboEmpresa.SelectedValue
        MostraConexao()
    End Sub

    Private Sub cboEmpresa_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cboEmpresa.SelectedValueChanged
        txtCodigo.Text = cboEmpresa.SelectedValue
    End Sub

    ''' <summary>
    ''' Como em VerificaConsistenciaDados: define a empresa do combo e mostra o IP e a porta do BD
    ''' dela; sem o Azure, a aplicação termina.
    ''' </summary>
    Private Sub MostraConexao()
        ' The label is reset first, so a failed company lookup leaves only "Conexão: " with
        ' nothing after it.
        lblConexao.Text = "Conexão: "
        If gConexaoAzure.AbreConexao() Then
            If DefineEmpresa(cboEmpresa.SelectedValue) Then
                ' The host and port are shown joined by a comma, in the same form the SQL Server
                ' DATA SOURCE uses in LoopImportaDaNuvemParaBdDoCliente. For example, IPBD "srv"
                ' with PortaBD 1433 shows "Conexão: srv,1433".
                lblConexao.Text &= lEmpresa.IPBD & "," & lEmpresa.PortaBD
            End If
            gConexaoAzure.FechaConexao()
        Else
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".MostraConexao Erro ao conectar com o Azure.")
            End
        End If
    End Sub

#End Region

#Region "Importação"

    ''' <summary>
    ''' All suppliers of the chosen company are read from the local database and inserted one by one
    ''' into Azure with pSeExisteAltera False. Incluir is therefore attempted even for codes that
    ''' are already there. The calling loop ignores the Boolean result.
    ''' </summary>
    Private Function SgpImportaFornecedorCompleto() As Boolean
        Dim lRegistro As Integer
        Dim lDsFornecedor As New DataSet

        SgpImportaFornecedorCompleto = False

        Try
            ' The question about deleting Azure rows comes before any local read. If the user
            ' answers No, the existing cloud suppliers stay and the rows below are inserted
            ' alongside them.
            PerguntaExclusaoAzure("Fornecedor")

            ' lSbSQL is shared by the whole form, so it is cleared before each query. The catch
            ' logs its contents, so the log shows the last SQL that was built.
            lSbSQL.Clear()
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lSbSQL.Append("SELECT Codigo, [Razao Social], CGC, CPF, [Inscricao Estadual], Endereco, Bairro, Cidade, UF, CEP, ")
                lSbSQL.Append("Telefone, Fax, Email, [Data da Alteracao]")
                lSbSQL.Append(" FROM Fornecedor")
                ' Ao contrário do Cliente, o Fornecedor do SGP é separado por empresa.
                lSbSQL.Append(" WHERE Empresa = ?")
                lSbSQL.Append(" ORDER BY Codigo")
                ' This branch reads through gBdFuncoesDiversas.gConnSgp with an OleDb command, not
                ' through the lConexaoSgp connection the loop opened. OleDb binds "?" placeholders
                ' by position, so the order of parameters matters, not their names.
                Dim lCmdSgp As New OleDb.OleDbCommand(lSbSQL.ToString, gBdFuncoesDiversas.gConnSgp)
                ' gEmpresaBD is the local company code (lEmpresa.CodigoBD), unlike gEmpresaAzure,
                ' which keys the cloud rows.
                lCmdSgp.Parameters.AddWithValue("?", gFuncoesDiversas.gEmpresaBD)
                Call New OleDb.OleDbDataAdapter(lCmdSgp).Fill(lDsFornecedor)
                lDvFornecedor = lDsFornecedor.Tables(0).DefaultView
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                ' The PostgreSQL read has no company filter, and cgc fills both CGC and CPF.
                ' IncluiFornecedor then keeps only the one that fits by length.
                lSbSQL.Append("SELECT codigo AS Codigo, razao_social AS ""Razao Social"", cgc AS CGC, cgc AS CPF, inscricao_estadual AS ""Inscricao Estadual"", endereco AS Endereco, bairro AS Bairro, cidade AS Cidade, uf AS UF, cep AS CEP, ")
                lSbSQL.Append("telefone AS Telefone, fax AS Fax, email AS Email, data_alteracao AS ""Data da Alteracao""")
                lSbSQL.Append(" FROM fornecedor")
                lSbSQL.Append(" ORDER BY codigo")
                lDvFornecedor = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            End If

            ' The calling loop runs this only when TipoBD is "SQLSERVER" or "POSTGRESQL", so one
            ' of the branches above has just set lDvFornecedor.
            For lRegistro = 0 To lDvFornecedor.Count - 1
                lblMensagem.Text = "Aguarde... Importando Fornecedor (" + (lRegistro + 1).ToString + " de " + lDvFornecedor.Count.ToString + " )"
                Application.DoEvents()

                If Not IncluiFornecedor(lRegistro, False) Then
                    MessageBox.Show("Não foi possível incluir o Fornecedor Codigo=" & lDvFornecedor(lRegistro)("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Next

            ' If an exception occurs, this Dispose is skipped and control goes to the catch.
            lDvFornecedor.Dispose()
        Catch ex As Exception
            MessageBox.Show(Me.GetType().Name + ".SgpImportaFornecedorCompleto Erro desconhecido." + vbNewLine + Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".SgpImportaFornecedorCompleto Erro desconhecido.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' All products are read with no company filter and inserted into Azure with pSeExisteAltera
    ''' False. The SQL Server branch uses lConexaoSgp.MontaDS, unlike the OleDb command used for
    ''' suppliers.
    ''' </summary>
    Private Function NuvemImportaProdutoCompleto() As Boolean
        Dim lRegistro As Integer

        NuvemImportaProdutoCompleto = False

        Try
            PerguntaExclusaoAzure("Produto")

            lSbSQL.Clear()
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lSbSQL.Append("SELECT Codigo, Nome, [Codigo de Barra], Unidade, [Tipo de Produto], [Codigo NCM], [Codigo da Aliquota], ")
                lSbSQL.Append("[Tipo de Combustivel], [Codigo do Servico], [Data da Alteracao], [Codigo do Grupo], [Codigo ANP]")
                lSbSQL.Append(" FROM Produto")
                lSbSQL.Append(" ORDER BY Codigo")
                lDvProduto = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                ' PostgreSQL has no matching columns for the product type, service code and fuel
                ' type. Constants 0 and '' stand in for them, so IncluiProduto finds every column
                ' name it reads.
                lSbSQL.Append("SELECT subcodigo AS Codigo, descricao AS Nome, codigo_barras AS ""Codigo de Barra"", unidade AS Unidade, 0 AS ""Tipo de Produto"", codificacao_fiscal AS ""Codigo NCM"", aliquota_estadual AS ""Codigo da Aliquota"", ")
                lSbSQL.Append("'' AS ""Tipo de Combustivel"", 0 AS ""Codigo do Servico"", data_alteracao AS ""Data da Alteracao"", codigo_grupo AS ""Codigo do Grupo""")
                lSbSQL.Append(" FROM produto")
                lSbSQL.Append(" ORDER BY Codigo")
                lDvProduto = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            End If

            For lRegistro = 0 To lDvProduto.Count - 1
                lblMensagem.Text = "Aguarde... Importando Produto (" + (lRegistro + 1).ToString + " de " + lDvProduto.Count.ToString + " )"
                Application.DoEvents()

                If Not IncluiProduto(lRegistro, False) Then
                    MessageBox.Show("Não foi possível incluir o Produto Codigo=" & lDvProduto(lRegistro)("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Next

            lDvProduto.Dispose()
        Catch ex As Exception
            MessageBox.Show(Me.GetType().Name + ".NuvemImportaProdutoCompleto Erro desconhecido." + vbNewLine + Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".NuvemImportaProdutoCompleto Erro desconhecido.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Como em SgpImportaClienteCompleto: conta os registros da empresa em pTabela no Azure e, se o
    ''' usuário confirmar (o padrão é Não), exclui-os antes de importar.
    ''' </summary>
    Private Sub PerguntaExclusaoAzure(ByVal pTabela As String)
        ' pTabela is pasted into the SQL text as a table name, so callers pass literal names. Only
        ' the company code travels as the @Empresa parameter. The scalar COUNT is converted
        ' implicitly to Integer.
        Dim lQuantidade As Integer = ComandoAzure("SELECT COUNT(1) FROM " & pTabela & " WHERE Empresa = @Empresa").ExecuteScalar
        Dim lContaExclusao As Integer

        If lQuantidade > 0 Then
            If MessageBox.Show("Existe " & lQuantidade & " registro(s) na tabela " & pTabela & "!" & vbNewLine & "Deseja Excluí-los antes de importar?", "Exclusão de " & pTabela & "!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                lContaExclusao = ComandoAzure("DELETE FROM " & pTabela & " WHERE Empresa = @Empresa").ExecuteNonQuery
                ' ExecuteNonQuery returns the number of rows affected, so a zero here is reported
                ' as a failure to delete.
                If lContaExclusao > 0 Then
                    MessageBox.Show("Foi excluído " & lContaExclusao & " registro(s) da tabela " & pTabela & "!", "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    MessageBox.Show("Não foi possível excluir os " & lQuantidade & " registro(s) da tabela " & pTabela & "!", "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
    End Sub

    Private Function ComandoAzure(ByVal pSQL As String) As SqlClient.SqlCommand
        ComandoAzure = New SqlClient.SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
        ComandoAzure.Parameters.AddWithValue("@Empresa", gFuncoesDiversas.gEmpresaAzure)
    End Function

    ''' <summary>
    ''' The row pI of lDvCliente is copied into the form-wide lCliente object. Alterar is used only
    ''' when pSeExisteAltera is True and the code already exists; otherwise Incluir is used. The
    ''' incremental import passes True and the full import passes False.
    ''' </summary>
    Private Function IncluiCliente(ByVal pI As Integer, ByVal pSeExisteAltera As Boolean) As Boolean
        IncluiCliente = False

        Try
            With lDvCliente.Item(pI)
                lCliente.Empresa = gFuncoesDiversas.gEmpresaAzure
                lCliente.Codigo = .Item("Codigo")
                ' Razao Social, CGC and CPF are read without an IsDBNull check, so a null in any
                ' of them raises and the catch reports the row. The name is cut to 40 characters.
                lCliente.Nome = Mid(.Item("Razao Social"), 1, 40)
                ' Length decides which document is kept. A 14-character CGC stays as CNPJ, while
                ' the same value copied as CPF is cleared because it is longer than 11. An
                ' 11-character value clears CNPJ and keeps CPF.
                lCliente.CNPJ = .Item("CGC")
                If lCliente.CNPJ.Length < 14 Then lCliente.CNPJ = ""
                lCliente.CPF = .Item("CPF")
                If lCliente.CPF.Length > 11 Then lCliente.CPF = ""
                ' When the value is present, it passes through gFuncoesDiversas.RetiraCacacter. A
                ' null becomes an empty string.
                lCliente.InscricaoEstadual = If(IsDBNull(.Item("Inscricao Estadual")), "", gFuncoesDiversas.RetiraCacacter(.Item("Inscricao Estadual").ToString))
                lCliente.InscricaoSuframa = ""
                lCliente.Endereco = If(IsDBNull(.Item("Endereco")), "", Mid(.Item("Endereco").ToString, 1, 40))
                lCliente.Numero = ""
                lCliente.Complemento = ""
                lCliente.Bairro = If(IsDBNull(.Item("Bairro")), "", Mid(.Item("Bairro").ToString, 1, 30))
                lCliente.Cidade = .Item("Cidade").ToString.ToUpper
                lCliente.Estado = .Item("UF").ToString.ToUpper
                ' A missing CEP falls back to a fixed value, and every record gets the same fixed
                ' CodigoPais.
                lCliente.CEP = If(IsDBNull(.Item("CEP")), "74000000", .Item("CEP").ToString)
                lCliente.CodigoPais = "01058"
                lCliente.Telefone = TelefoneSemMascara(.Item("Telefone"))
                lCliente.Fax = TelefoneSemMascara(.Item("Fax"))
                lCliente.Email = .Item("Email").ToString
                ' A missing change date becomes 1 January 2015. "01/01/2015" gives the same date
                ' whether the culture reads day first or month first.
                lCliente.DataAlteracao = If(IsDBNull(.Item("Data da Alteracao")), CDate("01/01/2015"), .Item("Data da Alteracao"))
            End With

            ' AndAlso skips ExisteCodigo entirely when pSeExisteAltera is False, so the full
            ' imports never query for existing codes.
            If pSeExisteAltera AndAlso lCliente.ExisteCodigo(lCliente.Empresa, lCliente.Codigo) Then
                IncluiCliente = lCliente.Alterar(lCliente.Empresa, lCliente.Codigo)
            Else
                IncluiCliente = lCliente.Incluir
            End If

        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".IncluiCliente Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".IncluiCliente Erro desconhecido.", Err.Description, "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Field by field, this mirrors IncluiCliente, writing into lFornecedor with the same length
    ''' rules for the name, CNPJ, CPF, address and neighbourhood.
    ''' </summary>
    Private Function IncluiFornecedor(ByVal pI As Integer, ByVal pSeExisteAltera As Boolean) As Boolean
        IncluiFornecedor = False

        Try
            With lDvFornecedor.Item(pI)
                lFornecedor.Empresa = gFuncoesDiversas.gEmpresaAzure
                lFornecedor.Codigo = .Item("Codigo")
                lFornecedor.Nome = Mid(.Item("Razao Social"), 1, 40)
                lFornecedor.CNPJ = .Item("CGC")
                If lFornecedor.CNPJ.Length < 14 Then lFornecedor.CNPJ = ""
                lFornecedor.CPF = .Item("CPF")
                If lFornecedor.CPF.Length > 11 Then lFornecedor.CPF = ""
                lFornecedor.InscricaoEstadual = If(IsDBNull(.Item("Inscricao Estadual")), "", gFuncoesDiversas.RetiraCacacter(.Item("Inscricao Estadual").ToString))
                lFornecedor.InscricaoSuframa = ""
                lFornecedor.Endereco = If(IsDBNull(.Item("Endereco")), "", Mid(.Item("Endereco").ToString, 1, 40))
                lFornecedor.Numero = ""
                lFornecedor.Complemento = ""
                lFornecedor.Bairro = If(IsDBNull(.Item("Bairro")), "", Mid(.Item("Bairro").ToString, 1, 30))
                lFornecedor.Cidade = .Item("Cidade").ToString.ToUpper
                lFornecedor.Estado = .Item("UF").ToString.ToUpper
                lFornecedor.CEP = If(IsDBNull(.Item("CEP")), "74000000", .Item("CEP").ToString)
                lFornecedor.CodigoPais = "01058"
                lFornecedor.Telefone = TelefoneSemMascara(.Item("Telefone"))
                lFornecedor.Fax = TelefoneSemMascara(.Item("Fax"))
                lFornecedor.Email = .Item("Email").ToString
                lFornecedor.DataAlteracao = If(IsDBNull(.Item("Data da Alteracao")), CDate("01/01/2015"), .Item("Data da Alteracao"))
            End With

            If pSeExisteAltera AndAlso lFornecedor.ExisteCodigo(lFornecedor.Empresa, lFornecedor.Codigo) Then
                IncluiFornecedor = lFornecedor.Alterar(lFornecedor.Empresa, lFornecedor.Codigo)
            Else
                IncluiFornecedor = lFornecedor.Incluir
            End If

        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".IncluiFornecedor Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".IncluiFornecedor Erro desconhecido.", Err.Description, "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The product type, service, tax rate and group codes are assigned without conversion, so a
    ''' DBNull in any of them raises and the catch reports the row.
    ''' </summary>
    Private Function IncluiProduto(ByVal pI As Integer, ByVal pSeExisteAltera As Boolean) As Boolean
        IncluiProduto = False

        Try
            With lDvProduto.Item(pI)
                lProduto.Empresa = gFuncoesDiversas.gEmpresaAzure
                lProduto.Codigo = .Item("Codigo")
                lProduto.Nome = .Item("Nome").ToString
                lProduto.CodigoBarra = .Item("Codigo de Barra").ToString
                lProduto.Unidade = .Item("Unidade").ToString
                lProduto.TipoProduto = .Item("Tipo de Produto")
                lProduto.CodigoNCM = .Item("Codigo NCM").ToString
                lProduto.CodigoServico = .Item("Codigo do Servico")
                lProduto.CodigoAliquota = .Item("Codigo da Aliquota")
                lProduto.TipoCombustivel = .Item("Tipo de Combustivel").ToString
                lProduto.DataAlteracao = If(IsDBNull(.Item("Data da Alteracao")), CDate("01/01/2015"), .Item("Data da Alteracao"))
                lProduto.CodigoGrupo = .Item("Codigo do Grupo")
                ' A leitura do PostgreSQL não traz [Codigo ANP].
                lProduto.CodigoANP = If(lDvProduto.Table.Columns.Contains("Codigo ANP"), .Item("Codigo ANP").ToString, "")
            End With

            If pSeExisteAltera AndAlso lProduto.ExisteCodigo(lProduto.Empresa, lProduto.Codigo) Then
                IncluiProduto = lProduto.Alterar(lProduto.Empresa, lProduto.Codigo)
            Else
                IncluiProduto = lProduto.Incluir
            End If

        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".IncluiProduto Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".IncluiProduto Erro desconhecido.", Err.Description, "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Como em MenuServidor.IncluiCliente: 12 caracteres são desmascarados, e de 11 fica só a parte
    ''' depois do primeiro.
    ''' </summary>
    Private Function TelefoneSemMascara(ByVal pTelefone As Object) As String
        ' A null phone becomes an empty string. Lengths other than 11 and 12 pass through
        ' unchanged.
        If IsDBNull(pTelefone) Then Return ""
        Dim lTelefone As String = pTelefone.ToString
        ' If the unmasked result has 11 characters, the next line shortens it as well.
        If lTelefone.Length = 12 Then lTelefone = gFuncoesDiversas.DesmascaraTelefone(lTelefone)
        ' An 11-character value keeps characters 2 to 11. For example, "01234567890" becomes
        ' "1234567890".
        Return If(lTelefone.Length = 11, Mid(lTelefone, 2, 10), lTelefone)
    End Function

#End Region

End Class
