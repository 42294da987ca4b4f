' Imports data from a company's local SGP database, on SQL Server or PostgreSQL, into the Azure
' database, driven by a checkbox grid on the server menu form. PreencheGridTabela builds the grid
' once from an in-memory DataSet, and LoopImportaDoSgp reads the text of each ticked row and
' dispatches to the matching SgpImporta routine, so the texts in both places must match character
' for character. Connections live in form fields rather than being passed as arguments, so the
' routines here reach them directly while LoopImportaDoSgp holds them open, and lEmpresa.TipoBD
' decides which connection applies. The customer routines check what Azure already holds for
' gEmpresaAzure, then hand each row index of the shared lDvCliente view to IncluiCliente.
Imports System.Text
Imports SpedServidor.mServidorFuncoesDiversas
Imports BrabeRio

Partial Public Class MenuServidor
    Inherits Form

#Region "Declaração das Variáveis"

#End Region

#Region "Eventos do SGP"

    ''' <summary>
    ''' Builds a local connection string from lEmpresa for SQL Server (OLE DB form) or PostgreSQL
    ''' (Npgsql-style keys), then runs either the cloud integration or the copy of each ticked grid
    ''' row. Any exception is logged and shown to the user.
    ''' </summary>
    Private Sub LoopImportaDoSgp(ByVal pTipoImportacao As String)

        ' One builder serves both dialects; only the key names differ (SQL Server uses OLE DB keys
        ' with "host,port" in DATA SOURCE, PostgreSQL uses separate Server and Port keys).
        Dim lConnectionStringSgp As New StringBuilder
        Dim lConnectionStringSgpNuvem As String
        Dim lCont As Short
        Dim lConecta As Boolean

        ' Starts True so that, if TipoBD matches neither branch below, no connection is opened and
        ' the value is left unchanged.
        lConecta = True

        Try

            ' TipoBD is compared case-sensitively, so it must be stored exactly as "SQLSERVER" or
            ' "POSTGRESQL" for either branch to be taken.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lConnectionStringSgp.Clear()
                lConnectionStringSgp.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
                lConnectionStringSgp.Append(lEmpresa.IPBD)
                lConnectionStringSgp.Append(",")
                lConnectionStringSgp.Append(lEmpresa.PortaBD)
                lConnectionStringSgp.Append(";INITIAL CATALOG=")
                lConnectionStringSgp.Append(lEmpresa.NomeBD)
                lConnectionStringSgp.Append(";USER ID=")
                lConnectionStringSgp.Append(lEmpresa.UsuarioBD)
                lConnectionStringSgp.Append(";PASSWORD=")
                lConnectionStringSgp.Append(lEmpresa.SenhaBD)
                lConnectionStringSgp.Append(";")
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lConnectionStringSgp.Clear()
                lConnectionStringSgp.Append("Server=")
                lConnectionStringSgp.Append(lEmpresa.IPBD)
                lConnectionStringSgp.Append(";Port=")
                lConnectionStringSgp.Append(lEmpresa.PortaBD)
                lConnectionStringSgp.Append(";Database=")
                lConnectionStringSgp.Append(lEmpresa.NomeBD)
                lConnectionStringSgp.Append(";User Id=")
                lConnectionStringSgp.Append(lEmpresa.UsuarioBD)
                lConnectionStringSgp.Append(";Password=")
                lConnectionStringSgp.Append(lEmpresa.SenhaBD)
                lConnectionStringSgp.Append(";")
            Else
                ' For an unrecognised SGBD the message is shown but execution continues with an
                ' empty connection string into the branches below.
                MessageBox.Show("O SGBD=" & lEmpresa.TipoBD & vbNewLine & "Da empresa=" & CStr(lEmpresa.Codigo) & " - " & _
                                lEmpresa.NomeFantasia & vbNewLine & "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", _
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            ' The cloud path always opens the local side through cConexaoSgp, whatever TipoBD is,
            ' so it only takes the SQL Server connection string into account.
            If pTipoImportacao = "IntegracaoNuvem" Then

                lConexaoSgp = New cConexaoSgp(lConnectionStringSgp.ToString)

                gFuncoesDiversas.CriaLog(Me.GetType.Name & ":LoopImportaDoSgp - Teste 2", "", "")

                If lConexaoSgp.AbreConexao Then

                    ' StringBuilder.Replace changes lConnectionStringSgp in place, so after this
                    ' line the builder itself holds the cloud catalog name. For example, INITIAL
                    ' CATALOG=sgp_data becomes INITIAL CATALOG=sgp_nuvem; if the catalog name does
                    ' not contain sgp_data, it stays as it is.
                    lConnectionStringSgpNuvem = lConnectionStringSgp.Replace("sgp_data", "sgp_nuvem").ToString
                    ' This is String.Replace on the copy: every occurrence of the local IP text is
                    ' swapped for IPBDNuvem, which points the cloud connection at another host
                    ' while keeping port, user and password.
                    lConnectionStringSgpNuvem = lConnectionStringSgpNuvem.Replace(lEmpresa.IPBD, lEmpresa.IPBDNuvem).ToString

                    lConexaoSgpNuvem = New cConexaoSgpNuvem(lConnectionStringSgpNuvem)
                    ' The cloud connection is opened only after the local one succeeds and is
                    ' closed before it, so IntegracaoNuvem always runs with both open.
                    If lConexaoSgpNuvem.AbreConexao Then

                        ' Entra no processo da funcão de integração com a nuvem.
                        IntegracaoNuvem()

                        lConexaoSgpNuvem.FechaConexao()

                    End If

                    lConexaoSgp.FechaConexao()

                End If

            Else

                ' For a manual import, only the connection that matches TipoBD is created; the
                ' other connection field keeps whatever it held before.
                If lEmpresa.TipoBD = "SQLSERVER" Then

                    lConexaoSgp = New cConexaoSgp(lConnectionStringSgp.ToString)

                    lConecta = lConexaoSgp.AbreConexao

                ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then

                    lConexaoPostgre = New cConexaoPostgre(lConnectionStringSgp.ToString)
                    lConecta = lConexaoPostgre.AbreConexao

                End If

                ' lConecta is the result of AbreConexao for the chosen database, or True when
                ' TipoBD matched neither branch.
                If lConecta Then

                    ' A CNPJ mismatch stops the whole import before any table is touched. Only the
                    ' SQL Server connection needs closing here, because ValidaCnpjAzureSgp returns
                    ' True for PostgreSQL, so that path never reaches this exit.
                    If Not ValidaCnpjAzureSgp() Then
                        If lEmpresa.TipoBD = "SQLSERVER" Then lConexaoSgp.FechaConexao()
                        Exit Sub
                    End If

                    ' Rows are visited in grid order, so dependent tables run after the ones
                    ' listed above them (for example, header before item), as laid out in
                    ' PreencheGridTabela.
                    For lCont = 0 To dtgvTabela.Rows.Count - 1
                        ' Se esta marcado
                        If dtgvTabela.Item(0, lCont).Value Then
                            ' Column 1 holds the Dados text; a ticked row whose text matches none
                            ' of these branches is skipped silently.
                            If dtgvTabela.Item(1, lCont).Value = "Cliente (Atualização)" Then
                                SgpImportaClienteAtualizacao()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "Cliente (Completo)" Then
                                SgpImportaClienteCompleto()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "Fornecedor (Atualização)" Then
                                SgpImportaFornecedorAtualizacao()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "Fornecedor (Completo)" Then
                                SgpImportaFornecedorCompleto()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "Produto (Atualização)" Then
                                SgpImportaProdutoAtualizacao()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "Produto (Completo)" Then
                                SgpImportaProdutoCompleto()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "Grupo" Then
                                SgpImportaProdutoGrupo()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "CupomFiscalCabecalho" Then
                                SgpImportaCupomFiscalCabecalho()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "CupomFiscalItem" Then
                                SgpImportaCupomFiscalItem()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "EntradaCombustivelCabecalho" Then
                                SgpImportaEntradaCombustivelCabecalho()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "EntradaCombustivelItem" Then
                                SgpImportaEntradaCombustivelItem()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "EntradaProdutoCabecalho" Then
                                SgpImportaEntradaProdutoCabecalho()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "EntradaProdutoItem" Then
                                SgpImportaEntradaProdutoItem()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "EntradaProdutoAguaEnergia" Then
                                SgpImportaNotaFiscalAguaEnergia()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "InventarioContabil" Then
                                SgpImportaInventarioContabil()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "LmcEntradaCombustivel" Then
                                SgpImportaLmcEntradaCombustivel()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "LmcMedicaoCombustivel" Then
                                SgpImportaLmcMedicaoCombustivel()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "LmcMovimentoBico" Then
                                SgpImportaLmcMovimentoBico()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "MovimentoCartao" Then
                                SgpImportaMovimentoCartao()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "NFeSaidaCabecalho" Then
                                SgpImportaNFeSaidaCabecalho()
                                ' When gEmpresaAzure equals 99, the cancelled-note import runs
                                ' right after the regular one for the same ticked row; for any
                                ' other company it is skipped.
                                If gFuncoesDiversas.gEmpresaAzure = 99 Then
                                    SgpImportaNFeSaidaCabecalhoCancelada()
                                End If
                            ElseIf dtgvTabela.Item(1, lCont).Value = "NFeSaidaItem" Then
                                SgpImportaNFeSaidaItem()
                                If gFuncoesDiversas.gEmpresaAzure = 99 Then
                                    SgpImportaNFeSaidaItemCancelada()
                                End If
                            ElseIf dtgvTabela.Item(1, lCont).Value = "NFeSaidaInutilizada" Then
                                SgpImportaNFeSaidaInutilizada()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "NFeCupom" Then
                                SgpImportaNFeCupom()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "NF Saida Cabecalho Doc(02)" Then
                                SgpImportaNFSaida02Cabecalho()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "NF Saida Item Doc(02)" Then
                                SgpImportaNFSaida02Item()
                            ElseIf dtgvTabela.Item(1, lCont).Value = "ReducaoZ" Then
                                SgpImportaReducaoZ()
                            End If
                        End If
                    Next
                    '' CLOSE CONEXAO COM BANCO DE DADOS após importação dos dados.
                    If lEmpresa.TipoBD = "SQLSERVER" Then
                        lConexaoSgp.FechaConexao()
                    ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                        lConexaoPostgre.FechaConexao()
                    End If

                    ' Clears the per-record progress text left behind by the import routines
                    ' before the completion message is shown.
                    lblMensagem.Text = ""

                    ' Exibi mensagem informando termino da importacao dos dados.
                    MessageBox.Show("Importação das Tabelas selecionadas concluída!", "Importação de Dados Concluída!", _
            MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else

                    ' A failed open only shows a message here for PostgreSQL; for SQL Server
                    ' nothing is shown at this point.
                    If lEmpresa.TipoBD = "POSTGRESQL" Then
                        MessageBox.Show("Erro ao abrir conexão com o banco de dados!", "Erro com Banco de Dados", _
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                End If
            End If

        Catch ex As Exception

            ' Cria log.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".LoopImportaDoSgp Erro desconhecido.", Err.Description, "")
            ' Err.Description mirrors the caught exception's message through VB's legacy Err
            ' object.
            MessageBox.Show(Me.GetType().Name & ".LoopImportaDoSgp Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)

            ' Cleanup follows the same branching used to open: in the cloud path both connection
            ' fields may be open, otherwise only the one that matches TipoBD. The Nothing checks
            ' cover failures that happen before the fields are first assigned.
            If pTipoImportacao = "IntegracaoNuvem" Then
                If lConexaoSgpNuvem IsNot Nothing Then lConexaoSgpNuvem.FechaConexao()
                If lConexaoSgp IsNot Nothing Then lConexaoSgp.FechaConexao()
            ElseIf lEmpresa.TipoBD = "SQLSERVER" AndAlso lConexaoSgp IsNot Nothing Then
                lConexaoSgp.FechaConexao()
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" AndAlso lConexaoPostgre IsNot Nothing Then
                lConexaoPostgre.FechaConexao()
            End If

        End Try

    End Sub

#End Region

#Region "Funções e Subs"

#Region "Private"

    ''' <summary>
    ''' Sets every checkbox to pMarcar. The loop bound comes from the DataSet table, which matches
    ''' the grid's row count only after PreencheGridTabela has bound it.
    ''' </summary>
    Private Sub MarcaDesmarcaGrid(ByVal pMarcar As Boolean)

        Dim lCont As Short

        For lCont = 0 To dsTabela.Tables(0).Rows.Count - 1
            dtgvTabela.Rows(lCont).Cells(0).Value = pMarcar
        Next
        ' Rows(0) must exist, so this is only valid once the grid has been filled.
        dtgvTabela.Rows(0).Cells(0).Selected = True
    End Sub

    ''' <summary>
    ''' The lColunaGridTabelaCriada flag makes this run its body once per form instance; later calls
    ''' leave the columns, rows and user ticks untouched.
    ''' </summary>
    Private Sub PreencheGridTabela()

        Dim lCheckTabela As DataGridViewCheckBoxColumn
        Dim lTextoTabela As DataGridViewTextBoxColumn


        If Not lColunaGridTabelaCriada Then

            lColunaGridTabelaCriada = True

            ' The DataPropertyName values bind these hand-made columns to the DataTable columns of
            ' the same name added below, so the grid's column 0 is the Boolean and column 1 the
            ' text that LoopImportaDoSgp reads.
            lCheckTabela = New DataGridViewCheckBoxColumn
            lCheckTabela.DataPropertyName = "Importar"
            lCheckTabela.HeaderText = "Importar"
            lCheckTabela.ReadOnly = False
            lCheckTabela.Width = 50
            dtgvTabela.Columns.Add(lCheckTabela)

            lTextoTabela = New DataGridViewTextBoxColumn
            lTextoTabela.DataPropertyName = "Dados"
            lTextoTabela.HeaderText = "Dados à Importar"
            lTextoTabela.ReadOnly = True
            lTextoTabela.Width = 300
            dtgvTabela.Columns.Add(lTextoTabela)

            dsTabela = New DataSet

            dsTabela.Tables.Add("Tabela")

            dsTabela.Tables(0).Columns.Add("Importar", GetType(Boolean))
            dsTabela.Tables(0).Columns.Add("Dados", GetType(String))

            ' The order here sets the order in which LoopImportaDoSgp runs the imports, and every
            ' text must equal its comparison string there exactly.
            PreencheGridTabela_AdicionaRegistro(False, "Cliente (Atualização)")
            PreencheGridTabela_AdicionaRegistro(False, "Cliente (Completo)")
            PreencheGridTabela_AdicionaRegistro(False, "Fornecedor (Atualização)")
            PreencheGridTabela_AdicionaRegistro(False, "Fornecedor (Completo)")
            PreencheGridTabela_AdicionaRegistro(False, "Produto (Atualização)")
            PreencheGridTabela_AdicionaRegistro(False, "Produto (Completo)")
            PreencheGridTabela_AdicionaRegistro(False, "Grupo")
            PreencheGridTabela_AdicionaRegistro(False, "CupomFiscalCabecalho")
            PreencheGridTabela_AdicionaRegistro(False, "CupomFiscalItem")
            PreencheGridTabela_AdicionaRegistro(False, "EntradaCombustivelCabecalho")
            PreencheGridTabela_AdicionaRegistro(False, "EntradaCombustivelItem")
            PreencheGridTabela_AdicionaRegistro(False, "EntradaProdutoCabecalho")
            PreencheGridTabela_AdicionaRegistro(False, "EntradaProdutoItem")
            PreencheGridTabela_AdicionaRegistro(False, "EntradaProdutoAguaEnergia")
            PreencheGridTabela_AdicionaRegistro(False, "InventarioContabil")
            PreencheGridTabela_AdicionaRegistro(False, "LmcEntradaCombustivel")
            PreencheGridTabela_AdicionaRegistro(False, "LmcMedicaoCombustivel")
            PreencheGridTabela_AdicionaRegistro(False, "LmcMovimentoBico")
            PreencheGridTabela_AdicionaRegistro(False, "MovimentoCartao")
            PreencheGridTabela_AdicionaRegistro(False, "NFeSaidaCabecalho")
            PreencheGridTabela_AdicionaRegistro(False, "NFeSaidaItem")
            PreencheGridTabela_AdicionaRegistro(False, "NFeSaidaInutilizada")
            PreencheGridTabela_AdicionaRegistro(False, "NFeCupom")
            PreencheGridTabela_AdicionaRegistro(False, "NF Saida Cabecalho Doc(02)")
            PreencheGridTabela_AdicionaRegistro(False, "NF Saida Item Doc(02)")
            PreencheGridTabela_AdicionaRegistro(False, "ReducaoZ")

            ' Without AutoGenerateColumns set to False, binding would add a second pair of columns
            ' for Importar and Dados next to the manual ones.
            dtgvTabela.AutoGenerateColumns = False
            dtgvTabela.DataSource = dsTabela
            dtgvTabela.DataMember = "Tabela"

        End If

    End Sub

    ''' <summary>
    ''' Adds one unticked-or-ticked row and accepts changes right away, so the table starts with
    ''' every row Unchanged rather than Added.
    ''' </summary>
    Private Sub PreencheGridTabela_AdicionaRegistro(ByVal pImportar As Boolean, ByVal pDados As String)

        Dim lRow As DataRow

        lRow = dsTabela.Tables(0).NewRow
        lRow("Importar") = pImportar
        lRow("Dados") = pDados
        dsTabela.Tables(0).Rows.Add(lRow)
        dsTabela.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Fills the date range with the whole previous month. The day is forced to 01, stepping back
    ''' one day gives the last day of the previous month (the final date), and forcing the day to 01
    ''' again gives its first day (the initial date). For example, on any day in March, the final
    ''' date is the last day of February and the initial date is the first of February.
    ''' </summary>
    Private Sub PreparaData()
        Dim lData As String


        ' The Mid replacements below assume the day sits in the first two characters, so the
        ' current culture must also read and print dates day-first for CDate and the implicit
        ' Date-to-String step to keep that layout.
        lData = Format(Now.Date, "dd/MM/yyyy")
        Mid(lData, 1, 2) = "01"

        ' Assigning the Date back to a String converts it with the current culture's short date
        ' format.
        lData = CDate(lData).AddDays(-1)

        txtDataFinal.Text = lData

        Mid(lData, 1, 2) = "01"

        txtDataInicial.Text = lData

    End Sub

    ''' <summary>
    ''' Checks in order and stops at the first failure, putting focus on the field at fault; only
    ''' when both texts parse as dates and the final date is not earlier than the initial date does
    ''' it return True. An equal start and end date is accepted.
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
    ''' Returns True only when the local SQL Server company record carries the same CNPJ as
    ''' lEmpresa. When no local row matches CodigoBD, it returns False without a message, PostgreSQL
    ''' is accepted without a query, and any other TipoBD gives False.
    ''' </summary>
    Private Function ValidaCnpjAzureSgp() As Boolean

        Dim lDvAzure As DataView
        Dim lConsiste As Boolean


        ValidaCnpjAzureSgp = False

        lConsiste = True

        If lEmpresa.TipoBD = "SQLSERVER" Then

            ' Uses the form-level lSQL field and the already open lConexaoSgp, so it can only be
            ' called while LoopImportaDoSgp holds the SQL Server connection.
            lSQL = "SELECT CGC"
            lSQL = lSQL & " FROM Empresas"
            lSQL = lSQL & " WHERE Codigo = " & lEmpresa.CodigoBD.ToString

            lDvAzure = lConexaoSgp.MontaDS(lSQL).Tables(0).DefaultView

            If lDvAzure.Count > 0 Then

                ' The comparison is a plain text match, so a different format of the same number
                ' (punctuation, spaces) counts as a mismatch.
                If lEmpresa.CNPJ = lDvAzure(0)("CGC") Then

                    ValidaCnpjAzureSgp = True

                Else

                    MessageBox.Show("O CNPJ da empresa selecionada não confere entre o Banco de Dados do Cliente x Banco de Dados do Azure." & vbNewLine & _
                            "Por esse motivo não será feito a importação dos dados.", "Erro de Inconsistência!", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End If

            End If

        ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then

            ValidaCnpjAzureSgp = True

        End If

    End Function

    ''' <summary>
    ''' Incremental customer import: it finds the newest change date Azure holds for this company,
    ''' then sends every local customer changed at or after that moment.
    ''' </summary>
    Private Function SgpImportaClienteAtualizacao() As Boolean

        Dim lDvAzure As DataView
        Dim lDateCliente As DateTime
        Dim lCont As Integer
        Dim lQuntidadeDeletada As Integer


        SgpImportaClienteAtualizacao = False

        lQuntidadeDeletada = 0

        Try

            lSbSQL.Clear()
            ' TOP 1 with a descending ORDER BY returns the single latest Data da Alteracao. If
            ' Azure has no customers for the company, the view is empty and lDvAzure(0) throws,
            ' which ends up in the Catch below.
            lSbSQL.Append("SELECT TOP 1 [Data da Alteracao]")
            lSbSQL.Append(" FROM Cliente")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append(" ORDER BY [Data da Alteracao] DESC")

            lDvAzure = gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView

            lDateCliente = lDvAzure(0)("Data da Alteracao")

            lDvAzure.Dispose()

            lSbSQL.Clear()

            If lEmpresa.TipoBD = "SQLSERVER" Then

                lSbSQL.Append("SELECT Codigo, [Razao Social], CGC, CPF, [Inscricao Estadual], Endereco, Bairro, Cidade, UF, CEP, ")
                lSbSQL.Append("Telefone, Fax, Email, [Data da Alteracao]")
                lSbSQL.Append(" FROM Cliente")
                ' Using >= rather than > re-sends the rows stamped exactly at the last known time,
                ' so a change saved in that same instant is not lost; IncluiCliente is called with
                ' True for these rows.
                lSbSQL.Append(" WHERE [Data da Alteracao] >= " & gFuncoesDiversas.PreparaDataHora(lDateCliente, gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(" ORDER BY Codigo")

                lDvCliente = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then

                ' The PostgreSQL columns are aliased to the SQL Server names so later code can
                ' read lDvCliente with the same column names for both databases; cgc fills both
                ' CGC and CPF.
                lSbSQL.Append("SELECT codigo AS Codigo, razao_social AS ""Razao Social"", cgc AS CGC, cgc AS CPF, inscricao_estadual AS ""Inscricao Estadual"", endereco AS Endereco, bairro AS Bairro, cidade AS Cidade, uf AS UF, cep AS CEP, ")
                lSbSQL.Append("telefone AS Telefone, fax AS Fax, email AS Email, data_alteracao AS ""Data da Alteracao""")
                lSbSQL.Append(" FROM cliente")
                lSbSQL.Append(" WHERE data_alteracao >= " & gFuncoesDiversas.PreparaDataHora(lDateCliente, gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(" ORDER BY codigo")

                lDvCliente = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

            End If

            ' lDvCliente is a form field, so the view stays reachable by row index while
            ' IncluiCliente is called with lCont.
            If lDvCliente.Count > 0 Then

                For lCont = 0 To lDvCliente.Count - 1

                    lblMensagem.Text = "Aguarde... Importando Cliente (" & (lCont + 1).ToString & " de " & lDvCliente.Count.ToString & " )"

                    ' DoEvents lets the label repaint and the form respond between records, since
                    ' the loop runs on the UI thread.
                    Application.DoEvents()

                    ' A failed record is reported and skipped, so the loop goes on with the next
                    ' customer instead of stopping.
                    If Not IncluiCliente(lCont, True) Then
                        MessageBox.Show("Não foi possível incluir o Cliente Codigo=" & lDvCliente(lCont)("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                Next

            End If

            lDvCliente.Dispose()

        Catch ex As Exception
            MessageBox.Show(Me.GetType().Name & ".SgpImportaClienteAtualizacao Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Cria log.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".SgpImportaClienteAtualizacao Erro desconhecido.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Full customer import: it can optionally wipe the company's customers in Azure first, then
    ''' sends every local customer with no date filter; IncluiCliente is called with False.
    ''' </summary>
    Private Function SgpImportaClienteCompleto() As Boolean

        Dim lDvAzure As DataView
        Dim lCont As Integer
        Dim lQuntidadeDeletada As Integer

        SgpImportaClienteCompleto = False

        lQuntidadeDeletada = 0


        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
            lSbSQL.Append(" FROM Cliente")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)

            lDvAzure = gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView

            ' The deletion prompt appears only when Azure already holds rows for gEmpresaAzure,
            ' and it defaults to No (Button2), so pressing Enter keeps the existing rows.
            If lDvAzure(0)("Quantidade") > 0 Then
                If MessageBox.Show("Existe " & lDvAzure(0)("Quantidade") & " registro(s) na tabela Cliente!" & vbNewLine & "Deseja Excluí-los antes de importar?", _
                                   "Exclusão de Cliente!", _
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

                    lSbSQL.Clear()
                    lSbSQL.Append("DELETE")
                    lSbSQL.Append(" FROM Cliente")
                    lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)

                    ' Delata os cadastros de Clientes.
                    lQuntidadeDeletada = gConexaoAzure.ExecutaComandoSQLSemRetorno(lSbSQL.ToString, 1000)

                    If lQuntidadeDeletada > 0 Then
                        MessageBox.Show("Foi excluído " & lQuntidadeDeletada & " registro(s) da tabela Cliente!", "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("Não foi possível excluir os " & lDvAzure(0)("Quantidade") & " registro(s) da tabela Cliente!", "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                End If
            End If

            ' Answering No leaves the existing Azure rows in place, and the import below still
            ' runs over them.
            lDvAzure.Dispose()

            lSbSQL.Clear()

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

                ' The progress label shows a 1-based position, for example "1 de 250" for the
                ' first of 250 customers.
                For lCont = 0 To lDvCliente.Count - 1

                    lblMensagem.Text = "Aguarde... Importando Cliente (" & (lCont + 1).ToString & " de " & lDvCliente.Count.ToString & " )"

                    Application.DoEvents()

                    If Not IncluiCliente(lCont, False) Then
                        MessageBox.Show("Não foi possível incluir o Cliente Codigo=" & lDvCliente(lCont)("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                Next

            End If

            lDvCliente.Dispose()

        Catch ex As Exception
            MessageBox.Show(Me.GetType().Name & ".SgpImportaClienteCompleto Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Cria log.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".SgpImportaClienteCompleto Erro desconhecido.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Function

#End Region

#End Region

End Class
