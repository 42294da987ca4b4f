Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form

    ' Processamentos Especiais, Relatórios e Manutenção do BD do menu.
    Private lIntervencaoBico As New cIntervencaoBico
    Private lMovimentoUpload As New cMovimentoUpload
    Private lSgpCupomFiscal As New cSgpMovCupomFiscal
    Private lSgpCupomFiscalItem As New cSgpMovCupomFiscalItem
    Private lSfaMesa As New cSfaMesa
    Private lSfaMovimentoMesa As New cSfaMovimentoMesa
    ''' <summary>
    ''' These two fields hold the one open report between CriaArquivoRelatorio and
    ''' FechaArquivoRelatorio. GravaLinhaRelatorio writes to whatever report is open, so only one
    ''' report can be written at a time.
    ''' </summary>
    Private lArquivoRelatorio As IO.StreamWriter
    Private lNomeArquivoRelatorio As String

    Private Sub ManuteçãoDoBDToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ManuteçãoDoBDToolStripMenuItem.Click
        ' ExportaImportaDados lê a empresa e o período do gString.
        gString = cboEmpresa.SelectedValue & "|@|" & txtDataInicial.Text & "|@|" & txtDataFinal.Text & "|@|"
        ' gString must be set before the dialog opens. Each value ends in "|@|", so splitting it
        ' gives the three values plus an empty fourth part.
        Using lExportaImporta As New ExportaImportaDados
            lExportaImporta.ShowDialog()
        End Using
    End Sub

    Private Sub AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem.Click
        ' Each of these menu items only passes its loop, plus its own name for the connection
        ' error log, to ExecutaNoAzure.
        ExecutaNoAzure(AddressOf LoopAlteraGrupoCupomItem, "AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem")
    End Sub

    Private Sub RecalculaCSTIcmsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RecalculaCSTIcmsToolStripMenuItem.Click
        ExecutaNoAzure(AddressOf LoopRecalculaCstIcmsCupomItem, "RecalculaCSTIcmsToolStripMenuItem")
    End Sub

    Private Sub CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem.Click
        ExecutaNoAzure(AddressOf LoopCriaDescontoAcrescimoSgp, "CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem")
    End Sub

    Private Sub MovimentoDeUploadXDownloadDoSpedToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles MovimentoDeUploadXDownloadDoSpedToolStripMenuItem.Click
        ExecutaNoAzure(AddressOf RelatorioMovimentoUpload, "MovimentoDeUploadXDownloadDoSpedToolStripMenuItem")
    End Sub

    Private Sub CriticaDoLMCDoAzureToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CriticaDoLMCDoAzureToolStripMenuItem.Click
        ExecutaNoAzure(AddressOf RelatorioCriticaLmcAzure, "CriticaDoLMCDoAzureToolStripMenuItem")
    End Sub

    Private Sub BILHARImportaMesaToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles BILHARImportaMesaToolStripMenuItem.Click
        ' Unlike ExecutaNoAzure, this handler sets no company and does not end the program when a
        ' connection fails. It needs both the Sfa and the Azure Mobile connections.
        If ValidaCampos() Then
            lDataInicial = txtDataInicial.Text
            lDataFinal = txtDataFinal.Text
            ' A base do Sfa não tem colunas no cadastro da empresa: a conexão vem da configuração.
            Dim lConexaoSfa As New cConexaoSfa(System.Configuration.ConfigurationManager.AppSettings("Sfa"))
            Dim lConexaoAzureMobile As New cConexaoAzureMobile
            ' AndAlso skips Azure Mobile when Sfa fails to open. In that case only Sfa may need
            ' closing.
            If lConexaoSfa.AbreConexao() AndAlso lConexaoAzureMobile.AbreConexao() Then
                LoopImportaMesa()
                lConexaoAzureMobile.FechaConexao()
            Else
                MessageBox.Show("Erro ao conectar com banco de dados Sfa / Azure Mobile.", "Erro de Conexão.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".BILHARImportaMesaToolStripMenuItem Erro ao conectar com o Sfa / Azure Mobile.")
            End If
            ' Sfa is closed for both branches. The close is guarded by the global gConnSfa, not by
            ' the result of AbreConexao.
            If gBdFuncoesDiversas.gConnSfa IsNot Nothing Then lConexaoSfa.FechaConexao()
        End If
    End Sub

    ''' <summary>
    ''' O padrão dos itens do menu: valida as datas, abre o Azure, define a empresa escolhida, roda o
    ''' loop e fecha. Sem o Azure o programa termina, como nos demais.
    ''' </summary>
    Private Sub ExecutaNoAzure(ByVal pLoop As Action, ByVal pOrigem As String)
        ' When ValidaCampos fails, nothing is opened and this routine shows nothing.
        If ValidaCampos() Then
            ' These dates are the shared period read by MontaDSPeriodo, by the loops and by the
            ' report file name, so they must be set before pLoop runs.
            lDataInicial = txtDataInicial.Text
            lDataFinal = txtDataFinal.Text
            If gConexaoAzure.AbreConexao() Then
                DefineEmpresa(cboEmpresa.SelectedValue)
                pLoop()
                ' The connection is closed only after pLoop returns.
                gConexaoAzure.FechaConexao()
            Else
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gFuncoesDiversas.CriaLog(Me.GetType.Name & "." & pOrigem & " Erro ao conectar com o Azure.")
                End
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lê do Azure (pSQL com @Empresa, @DataInicial e @DataFinal) a empresa e o período escolhidos.
    ''' </summary>
    Private Function MontaDSPeriodo(ByVal pSQL As String, ByVal pNomeTabela As String) As DataView
        Dim lDs As New DataSet
        Try
            ' The dates go as the text typed in the form, and SQL Server converts them when they
            ' are compared with the date columns.
            Dim lCmd As New SqlClient.SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
            lCmd.Parameters.AddWithValue("@Empresa", gFuncoesDiversas.gEmpresaAzure)
            lCmd.Parameters.AddWithValue("@DataInicial", lDataInicial)
            lCmd.Parameters.AddWithValue("@DataFinal", lDataFinal)
            Call New SqlClient.SqlDataAdapter(lCmd).Fill(lDs, pNomeTabela)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".MontaDSPeriodo Erro inesperado.", Err.Description, pSQL)
        End Try
        ' If Fill fails before creating a table, an empty table is added. Callers always get a
        ' DataView and just loop zero times; the error is only logged.
        If lDs.Tables.Count = 0 Then lDs.Tables.Add(pNomeTabela)
        Return lDs.Tables(0).DefaultView
    End Function

    Private Function ProdutosDoCupomFiscalItem() As DataView
        lblMensagem.Text = "Aguarde... Lendo Produtos do Cupom Fiscal Item..."
        Application.DoEvents()
        ' DISTINCT returns each product once, so each per-product update below covers all of that
        ' product's items in the period in one call.
        Return MontaDSPeriodo("SELECT DISTINCT [Codigo do Produto] FROM MovimentoCupomFiscalItem WHERE Empresa = @Empresa AND Data >= @DataInicial AND Data <= @DataFinal ORDER BY [Codigo do Produto]", "MovimentoCupomFiscalItem")
    End Function

    Private Sub LoopAlteraGrupoCupomItem()
        Dim lQtd As Integer = 0
        Dim lCodigoGrupo As Short
        Try
            For Each lItem As DataRowView In ProdutosDoCupomFiscalItem()
                lCodigoGrupo = lProduto.TrazCodigoGrupo(gFuncoesDiversas.gEmpresaAzure, lItem("Codigo do Produto"))
                ' Products with a group code of zero or less are skipped. lQtd sums the counts
                ' that AlterarGrupo returns, so it counts items, not products.
                If lCodigoGrupo > 0 Then
                    lQtd += lMovimentoCupomFiscalItem.AlterarGrupo(gFuncoesDiversas.gEmpresaAzure, lItem("Codigo do Produto"), lDataInicial, lDataFinal, lCodigoGrupo)
                End If
            Next
            MessageBox.Show("Grupo alterado em " & lQtd & " ítens do Cupom Fiscal.", "Fim de Processamento.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopAlteraGrupoCupomItem Erro desconhecido.", Err.Description, "")
        End Try
        ' The status label is cleared even after a logged error.
        lblMensagem.Text = ""
    End Sub

    ''' <summary>
    ''' O cupom é venda: CST e CFOP de saída do grupo do produto.
    ''' </summary>
    Private Sub LoopRecalculaCstIcmsCupomItem()
        Dim lQtd As Integer = 0
        Dim lCodigoGrupo As Short
        Try
            For Each lItem As DataRowView In ProdutosDoCupomFiscalItem()
                lCodigoGrupo = lProduto.TrazCodigoGrupo(gFuncoesDiversas.gEmpresaAzure, lItem("Codigo do Produto"))
                ' Products whose group is not found are skipped. CstSaida goes through Val, so
                ' non-numeric text becomes 0.
                If lProdutoGrupo.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lCodigoGrupo) Then
                    lQtd += lMovimentoCupomFiscalItem.AlterarCstCfopProduto(gFuncoesDiversas.gEmpresaAzure, lItem("Codigo do Produto"), lDataInicial, lDataFinal,
                                                                            Val(lProdutoGrupo.CstSaida), lProdutoGrupo.CfopSaida, lCodigoGrupo)
                End If
            Next
            MessageBox.Show("CST ICMS/CFOP recalculado em " & lQtd & " ítens do Cupom Fiscal.", "Fim de Processamento.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopRecalculaCstIcmsCupomItem Erro desconhecido.", Err.Description, "")
        End Try
        lblMensagem.Text = ""
    End Sub

    ''' <summary>
    ''' No SGP da empresa, cada cupom cujo [Valor Recebido] difere da soma líquida dos seus ítens
    ''' recebe a diferença no último ítem: desconto (e no cabeçalho do mesmo ítem) quando recebeu
    ''' menos, acréscimo quando recebeu mais.
    ''' </summary>
    Private Sub LoopCriaDescontoAcrescimoSgp()
        Dim lQtd As Integer = 0
        Dim lDiferenca As Decimal
        Dim lDsCupom As New DataSet

        ' Only SQL Server client databases are handled, because the connection string below uses
        ' the SQLOLEDB provider.
        If lEmpresa.TipoBD <> "SQLSERVER" Then
            MessageBox.Show("O SGBD=" & lEmpresa.TipoBD & vbNewLine & "Da empresa=" & lEmpresa.Codigo & " - " & lEmpresa.NomeFantasia & vbNewLine & "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        lConexaoSgp = New cConexaoSgp("PROVIDER=SQLOLEDB.1;DATA SOURCE=" & lEmpresa.IPBD & "," & lEmpresa.PortaBD & ";INITIAL CATALOG=" & lEmpresa.NomeBD & ";USER ID=" & lEmpresa.UsuarioBD & ";PASSWORD=" & lEmpresa.SenhaBD & ";")
        ' If the client database won't open, the routine returns before reading anything.
        If Not lConexaoSgp.AbreConexao() Then
            MessageBox.Show("Erro ao conectar com banco do cliente.", "Erro de Conexão com bd Cliente.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Try
            lblMensagem.Text = "Aguarde... Lendo Cupons Fiscais do BD Cliente..."
            Application.DoEvents()
            ' This yields one row per non-cancelled cupom: its highest item Ordem and the net sum
            ' of its non-cancelled items. For example, items of 10.00 and 5.00 with a 0.50
            ' discount give a Total of 14.50.
            lSQL = "SELECT Item.[Codigo da Ecf], Item.Data, Item.[Numero do Cupom], MAX(Item.Ordem) AS Ordem, Cupom.[Valor Recebido],"
            lSQL += " SUM(Item.[Valor Total] - Item.[Valor do Desconto] + Item.[Valor do Acrescimo]) AS Total"
            lSQL += " FROM Movimento_Cupom_Fiscal_Item Item"
            ' DISTINCT on the cupom columns stops repeated header rows from multiplying the item
            ' sums in the join.
            lSQL += " INNER JOIN ( SELECT DISTINCT Empresa, [Codigo da Ecf], Data, [Numero do Cupom], [Valor Recebido] FROM Movimento_Cupom_Fiscal WHERE [Cupom Cancelado] = ? ) Cupom"
            lSQL += " ON ( Item.Empresa = Cupom.Empresa AND Item.[Codigo da Ecf] = Cupom.[Codigo da Ecf] AND Item.Data = Cupom.Data AND Item.[Numero do Cupom] = Cupom.[Numero do Cupom] )"
            lSQL += " WHERE Item.Empresa = ? AND Item.Data >= ? AND Item.Data <= ? AND Item.[Item Cancelado] = ?"
            lSQL += " GROUP BY Item.[Codigo da Ecf], Item.Data, Item.[Numero do Cupom], Cupom.[Valor Recebido]"
            lSQL += " ORDER BY Item.Data, Item.[Codigo da Ecf], Item.[Numero do Cupom]"
            Dim lCmd As New OleDb.OleDbCommand(lSQL, gBdFuncoesDiversas.gConnSgp)
            ' The values follow the order of the ? marks in the SQL: Cupom Cancelado, Empresa, the
            ' two dates, then Item Cancelado.
            For Each lValor As Object In New Object() {False, gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal, False}
                lCmd.Parameters.AddWithValue("?", lValor)
            Next
            Call New OleDb.OleDbDataAdapter(lCmd).Fill(lDsCupom)

            For Each lCupom As DataRow In lDsCupom.Tables(0).Rows
                ' For example, with a Valor Recebido of 14.00 and a Total of 14.50, the difference
                ' is -0.50, which becomes a 0.50 discount. A Valor Recebido of 15.00 gives a 0.50
                ' surcharge instead.
                lDiferenca = lCupom("Valor Recebido") - lCupom("Total")
                ' A zero difference is skipped. The item located is the one with the highest Ordem
                ' taken from the query.
                If lDiferenca <> 0 AndAlso lSgpCupomFiscalItem.LocalizarCodigo(gFuncoesDiversas.gEmpresaBD, lCupom("Codigo da Ecf"), lCupom("Data"), lCupom("Numero do Cupom"), lCupom("Ordem")) Then
                    If lDiferenca < 0 Then
                        ' The difference is added to any discount already on the item rather than
                        ' replacing it.
                        lSgpCupomFiscalItem.ValorDesconto += -lDiferenca
                        ' The header gets the same discount only when its lookup with these five
                        ' values succeeds. Surcharges go only to the item.
                        If lSgpCupomFiscal.LocalizarCodigo(gFuncoesDiversas.gEmpresaBD, lCupom("Codigo da Ecf"), lCupom("Data"), lCupom("Numero do Cupom"), lCupom("Ordem")) Then
                            lSgpCupomFiscal.ValorDesconto += -lDiferenca
                            lSgpCupomFiscal.Alterar(gFuncoesDiversas.gEmpresaBD, lCupom("Codigo da Ecf"), lCupom("Data"), lCupom("Numero do Cupom"), lCupom("Ordem"))
                        End If
                    Else
                        lSgpCupomFiscalItem.ValorAcrescimo += lDiferenca
                    End If
                    ' The item is written in both cases. A failed write is shown for that cupom
                    ' and not counted, and the loop continues.
                    If lSgpCupomFiscalItem.Alterar(gFuncoesDiversas.gEmpresaBD, lCupom("Codigo da Ecf"), lCupom("Data"), lCupom("Numero do Cupom"), lCupom("Ordem")) Then
                        lQtd += 1
                    Else
                        MessageBox.Show("Ítem do Cupom Fiscal " & lCupom("Numero do Cupom") & " no SGP NÃO foi Alterado.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    End If
                End If
            Next
            MessageBox.Show("Desconto/Acréscimo criado em " & lQtd & " Cupons Fiscais.", "Fim de Processamento.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopCriaDescontoAcrescimoSgp Erro desconhecido.", Err.Description, "lSQL=" & lSQL)
        End Try
        ' The client connection is closed after the Catch, so it is released even when the loop
        ' fails.
        lConexaoSgp.FechaConexao()
        lblMensagem.Text = ""
    End Sub

    ''' <summary>
    ''' Copia as mesas e, do período, os seus movimentos do Sfa para o Azure Mobile: altera as que já
    ''' existem, inclui as demais.
    ''' </summary>
    Private Sub LoopImportaMesa()
        Dim lQtdMesa, lQtdMovimento As Integer
        Dim lExiste As Boolean
        Dim lDsMovimento As New DataSet
        Try
            lblMensagem.Text = "Aguarde... Importando as Mesas do BILHAR..."
            Application.DoEvents()
            ' Only the codes are listed here. Each mesa is then loaded in full through
            ' LocalizarCodigo.
            For Each lMesa As DataRow In lSfaMesa.MontaDS("SELECT Codigo FROM Mesa ORDER BY Codigo").Tables(0).Rows
                If lSfaMesa.LocalizarCodigo(lMesa("Codigo")) Then
                    ' A new instance is created for each mesa, so no values from the previous one
                    ' carry into an insert.
                    Dim lSfanMesa As New cSfanMesa
                    ' Existence in Azure Mobile is checked before the fields are overwritten. That
                    ' result later decides between Alterar and Incluir.
                    lExiste = lSfanMesa.LocalizarCodigo(lSfaMesa.id)
                    With lSfanMesa
                        .id = lSfaMesa.id : .nome = lSfaMesa.nome : .endereco = lSfaMesa.endereco : .bairro = lSfaMesa.bairro
                        .cidade = lSfaMesa.cidade : .uf = lSfaMesa.uf : .cep = lSfaMesa.cep : .cnpj = lSfaMesa.cnpj
                        .inscricao_estadual = lSfaMesa.inscricao_estadual : .telefone = lSfaMesa.telefone : .id_regiao = lSfaMesa.id_regiao
                        .id_tipo_mesa = lSfaMesa.id_tipo_mesa : .data_ultima_locacao = lSfaMesa.data_ultima_locacao
                        .data_ultimo_acerto = lSfaMesa.data_ultimo_acerto : .desconto = lSfaMesa.desconto
                        .percentual_recebimento = lSfaMesa.percentual_recebimento : .observacao = lSfaMesa.observacao
                        .numero_relogio = lSfaMesa.numero_relogio : .identidade = lSfaMesa.identidade : .celular = lSfaMesa.celular
                        .cpf = lSfaMesa.cpf : .data_nascimento = lSfaMesa.data_nascimento : .valor_partida = lSfaMesa.valor_partida
                        .data_alteracao = lSfaMesa.data_alteracao : .id_sincronismo = lSfaMesa.id_sincronismo
                        ' Only successful writes are counted.
                        If If(lExiste, .Alterar(.id), .Incluir()) Then lQtdMesa += 1
                    End With
                End If
            Next

            lblMensagem.Text = "Aguarde... Importando os Movimentos das Mesas do BILHAR..."
            Application.DoEvents()
            ' Movements are limited to the chosen period, but the mesas above are copied
            ' regardless of date.
            Dim lCmd As New OleDb.OleDbCommand("SELECT Codigo, Data FROM Movimento_Mesa WHERE Data >= ? AND Data <= ? ORDER BY Codigo, Data", gBdFuncoesDiversas.gConnSfa)
            lCmd.Parameters.AddWithValue("?", lDataInicial)
            lCmd.Parameters.AddWithValue("?", lDataFinal)
            Call New OleDb.OleDbDataAdapter(lCmd).Fill(lDsMovimento)
            For Each lMovimento As DataRow In lDsMovimento.Tables(0).Rows
                If lSfaMovimentoMesa.LocalizarCodigo(lMovimento("Codigo"), lMovimento("Data")) Then
                    Dim lSfanMovimentoMesa As New cSfanMovimentoMesa
                    ' The key is codigo plus data, and codigo becomes id_mesa in the target.
                    lExiste = lSfanMovimentoMesa.LocalizarCodigo(lSfaMovimentoMesa.codigo, lSfaMovimentoMesa.data)
                    With lSfanMovimentoMesa
                        .id_mesa = lSfaMovimentoMesa.codigo : .data = lSfaMovimentoMesa.data
                        .numero_registro_anterior = lSfaMovimentoMesa.numero_registro_anterior : .numero_registro_atual = lSfaMovimentoMesa.numero_registro_atual
                        .quantidade_partida = lSfaMovimentoMesa.quantidade_partida : .desconto = lSfaMovimentoMesa.desconto
                        .valor_partida = lSfaMovimentoMesa.valor_partida : .valor_a_pagar = lSfaMovimentoMesa.valor_a_pagar
                        .valor_debito_anterior = lSfaMovimentoMesa.valor_debito_anterior : .data_pagamento = lSfaMovimentoMesa.data_pagamento
                        .valor_juros = lSfaMovimentoMesa.valor_juros : .valor_pago = lSfaMovimentoMesa.valor_pago
                        .valor_restante = lSfaMovimentoMesa.valor_restante : .id_regiao = lSfaMovimentoMesa.codigo_regiao
                        .identidade = lSfaMovimentoMesa.identidade : .endereco = lSfaMovimentoMesa.endereco : .bairro = lSfaMovimentoMesa.bairro
                        .cidade = lSfaMovimentoMesa.cidade : .uf = lSfaMovimentoMesa.uf : .cep = lSfaMovimentoMesa.cep
                        .telefone = lSfaMovimentoMesa.telefone : .celular = lSfaMovimentoMesa.celular
                        .id_agendamento = lSfaMovimentoMesa.id_agendamento : .id_sincronismo = lSfaMovimentoMesa.id_sincronismo
                        ' An existing movement is updated by the same id_mesa and data it was
                        ' found with.
                        If If(lExiste, .Alterar(.id_mesa, .data), .Incluir()) Then lQtdMovimento += 1
                    End With
                End If
            Next
            MessageBox.Show("Importadas " & lQtdMesa & " Mesas e " & lQtdMovimento & " Movimentos de Mesa.", "Fim de Processamento.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopImportaMesa Erro desconhecido.", Err.Description, "")
        End Try
        lblMensagem.Text = ""
    End Sub

    Private Sub RelatorioMovimentoUpload()
        Dim lDv As DataView
        ' Nothing runs if the file can't be created or the user chooses to keep the existing one.
        If CriaArquivoRelatorio("Movimento de Upload x Download do Sped", "MOVIMENTO DE UPLOAD X DOWNLOAD DO SPED") Then
            Try
                ' The period filter and the ordering are appended as text to the SELECT that
                ' ObtenhaSelectPadrao returns.
                lDv = MontaDSPeriodo(lMovimentoUpload.ObtenhaSelectPadrao() & " WHERE Empresa = @Empresa AND [Data de Competencia] >= @DataInicial AND [Data de Competencia] <= @DataFinal" &
                                     " ORDER BY [Data de Competencia], [Tipo de Sped], [Data do Upload]", "MovimentoUploadSped")
                For Each lUpload As DataRowView In lDv
                    ' Flags print as words. Arquivo Original prints as ORIGINAL when true and
                    ' RETIFICADOR otherwise, and the LMC, cupom and inventory flags print as S or
                    ' N.
                    GravaLinhaRelatorio("COMPETENCIA: ", Format(lUpload("Data de Competencia"), "MM/yyyy"),
                                    " SPED: ", lUpload("Tipo de Sped"),
                                    " ARQUIVO: ", If(lUpload("Arquivo Original"), "ORIGINAL", "RETIFICADOR"),
                                    " UPLOAD: ", Format(lUpload("Data do Upload"), "dd/MM/yyyy HH:mm:ss"),
                                    " SEQ: ", lUpload("Sequencial do Upload"),
                                    " USUARIO: ", lUpload("Codigo do Usuario"),
                                    " LMC: ", If(lUpload("Arquivo com LMC"), "S", "N"),
                                    " CUPOM: ", If(lUpload("Arquivo com Cupom Fiscal"), "S", "N"),
                                    " INVENTARIO: ", If(lUpload("Arquivo com Inventario"), "S", "N"),
                                    " - ", lUpload("Caminho do Container"), lUpload("Nome do Arquivo"), " ", lUpload("Observacao"))
                Next
                ' The total is the DataView count, which is 0 if the read failed.
                GravaLinhaRelatorio("TOTAL DE UPLOADS: ", lDv.Count)
                MessageBox.Show("O relatório de Upload x Download do Sped foi concluído!", "Relatório Concluído!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".RelatorioMovimentoUpload Erro desconhecido.", Err.Description, "")
            End Try
            ' The report is closed and opened in Notepad whether or not the loop failed.
            FechaArquivoRelatorio()
        End If
    End Sub

    ''' <summary>
    ''' Para cada dia e combustível medido no período: estoque do início do dia + recebido - saída
    ''' (venda + aferição) deve ser a medição do dia seguinte. Cada diferença vai ao relatório, com
    ''' as intervenções nos bicos desse combustível no dia.
    ''' </summary>
    Private Sub RelatorioCriticaLmcAzure()
        Dim lEstoque, lEntrada, lSaida, lMedicao As Decimal
        Dim lData As Date
        Dim lTipo As String
        If CriaArquivoRelatorio("Critica do LMC do Azure", "CRITICA DO LMC DO AZURE") Then
            Try
                lblMensagem.Text = "Aguarde... Criticando o LMC..."
                Application.DoEvents()
                ' Interventions for the whole period are read once and matched day by day below.
                Dim lDvIntervencao As DataView = MontaDSPeriodo("SELECT Data, [Codigo do Bico], Numero FROM IntervencaoBico WHERE Empresa = @Empresa AND Data >= @DataInicial AND Data <= @DataFinal ORDER BY Data, [Codigo do Bico], Numero", "IntervencaoBico")
                ' GROUP BY gives one row per day and fuel, however many measurements exist.
                For Each lDia As DataRowView In MontaDSPeriodo("SELECT Data, [Tipo de Combustivel] FROM MedicaoCombustivel WHERE Empresa = @Empresa AND Data >= @DataInicial AND Data <= @DataFinal GROUP BY Data, [Tipo de Combustivel] ORDER BY Data, [Tipo de Combustivel]", "MedicaoCombustivel")
                    lData = lDia("Data")
                    lTipo = lDia("Tipo de Combustivel")
                    lEstoque = lMedicaoCombustivel.EstoqueInicioDia(gFuncoesDiversas.gEmpresaAzure, lData, lTipo, 0)
                    lEntrada = lEntradaCombustivel.VolumeRecebido(gFuncoesDiversas.gEmpresaAzure, lData, lTipo, 0)
                    lSaida = lMovimentoBico.VolumeSaida(gFuncoesDiversas.gEmpresaAzure, lData, lTipo, 0, 0)
                    ' The next day's opening stock serves as this day's closing measurement. On
                    ' the last day of the period, it reads the day after the period.
                    lMedicao = lMedicaoCombustivel.EstoqueInicioDia(gFuncoesDiversas.gEmpresaAzure, lData.AddDays(1), lTipo, 0)
                    ' The comparison is exact, so any nonzero difference is reported. For example,
                    ' 1,000.00 + 5,000.00 - 4,800.00 gives a book stock of 1,200.00; a next-day
                    ' measurement of 1,190.00 prints DIFERENCA 10.00-, because the format puts the
                    ' minus sign after negative values.
                    If lEstoque + lEntrada - lSaida <> lMedicao Then
                        GravaLinhaRelatorio("DATA: ", Format(lData, "dd/MM/yyyy"), " COMBUSTIVEL: ", lTipo,
                                        " ESTOQUE INICIAL: ", Format(lEstoque, "###,###,##0.00"), " ENTRADA: ", Format(lEntrada, "###,###,##0.00"),
                                        " SAIDA: ", Format(lSaida, "###,###,##0.00"), " ESCRITURAL: ", Format(lEstoque + lEntrada - lSaida, "###,###,##0.00"),
                                        " MEDICAO DIA SEGUINTE: ", Format(lMedicao, "###,###,##0.00"),
                                        " DIFERENCA: ", Format(lMedicao - (lEstoque + lEntrada - lSaida), "###,###,##0.00;###,###,##0.00-"))
                        For Each lIntervencao As DataRowView In lDvIntervencao
                            ' An intervention is kept only when its date matches, its record
                            ' loads, and its bico's fuel equals the current fuel, compared after
                            ' trimming.
                            If lIntervencao("Data") = lData AndAlso lIntervencaoBico.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lData, lIntervencao("Codigo do Bico"), lIntervencao("Numero")) AndAlso lIntervencaoBico.TipoCombustivel.Trim = lTipo.Trim Then
                                GravaLinhaRelatorio("     INTERVENCAO NO BICO: ", lIntervencaoBico.CodigoBico, " MOTIVO: ", lIntervencaoBico.Motivo,
                                                " LEITURA ANTIGA: ", Format(lIntervencaoBico.ValorLeituraAntiga, "###,###,##0.00"),
                                                " LEITURA NOVA: ", Format(lIntervencaoBico.ValorLeituraNova, "###,###,##0.00"))
                            End If
                        Next
                    End If
                Next
                MessageBox.Show("A crítica do LMC foi concluída!", "Crítica do LMC Concluída!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".RelatorioCriticaLmcAzure Erro desconhecido.", Err.Description, "")
            End Try
            ' The label is cleared and the report closed even after a logged error.
            lblMensagem.Text = ""
            FechaArquivoRelatorio()
        End If
    End Sub

    ''' <summary>
    ''' Cria o relatório em c:\Arquivos_SpedCerrado como o da Crítica de Consistência: nome com CNPJ,
    ''' ano-mês da data inicial e razão social, cabeçalho com versão, data e empresa.
    ''' </summary>
    Private Function CriaArquivoRelatorio(ByVal pNome As String, ByVal pTitulo As String) As Boolean
        CriaArquivoRelatorio = False
        ' The folder is created on first use, so the file creation below doesn't fail for a
        ' missing directory.
        If Not System.IO.Directory.Exists("c:\Arquivos_SpedCerrado") Then
            System.IO.Directory.CreateDirectory("c:\Arquivos_SpedCerrado")
        End If
        ' The name combines pNome, the CNPJ, the start month as yyyy-MM and the razão social
        ' passed through NomeDeArquivo. Running the same report again for the same company and
        ' month therefore hits the existing file.
        lNomeArquivoRelatorio = "c:\Arquivos_SpedCerrado\" & pNome & "_" & lEmpresa.CNPJ & "_" & Format(lDataInicial, "yyyy-MM") & "_" & gFuncoesDiversas.NomeDeArquivo(lEmpresa.RazaoSocial) & ".TXT"
        If System.IO.File.Exists(lNomeArquivoRelatorio) Then
            ' Any answer other than Yes returns False, so the caller writes nothing and the old
            ' file is kept.
            If MessageBox.Show("O arquivo a ser criado já existe." & vbNewLine & "Deseja substituí-lo?", "Arquivo Existente!", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> Windows.Forms.DialogResult.Yes Then
                Exit Function
            End If
        End If
        Try
            ' CreateText overwrites an existing file. The writer stays open in lArquivoRelatorio
            ' for the caller's lines.
            lArquivoRelatorio = System.IO.File.CreateText(lNomeArquivoRelatorio)
            GravaLinhaRelatorio(pTitulo, " ", gFuncoesDiversas.gVersaoSped, "            DATA: ", Format(Now.Date, "dd/MM/yyyy"))
            GravaLinhaRelatorio("EMPRESA: ", cboEmpresa.Text)
            GravaLinhaRelatorio("PERIODO: ", Format(lDataInicial, "dd/MM/yyyy"), " A ", Format(lDataFinal, "dd/MM/yyyy"))
            ' True is set only after all three header lines are written.
            CriaArquivoRelatorio = True
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".CriaArquivoRelatorio Erro ao criar o arquivo do relatório.", Err.Description, "lNomeArquivoRelatorio=" & lNomeArquivoRelatorio)
        End Try
    End Function

    Private Sub GravaLinhaRelatorio(ByVal ParamArray pPartes() As Object)
        ' String.Concat turns each part into text, with Nothing becoming empty. Callers pass
        ' labels and values alternately.
        lArquivoRelatorio.WriteLine(String.Concat(pPartes))
    End Sub

    Private Sub FechaArquivoRelatorio()
        Try
            ' Closing first flushes the text, so Notepad shows the whole report. Shell doesn't
            ' wait for Notepad to exit.
            lArquivoRelatorio.Close()
            Shell("C:\Windows\System32\notepad.exe """ & lNomeArquivoRelatorio & """", AppWinStyle.NormalFocus)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".FechaArquivoRelatorio Erro ao fechar o relatório.", Err.Description, "lNomeArquivoRelatorio=" & lNomeArquivoRelatorio)
        End Try
    End Sub

End Class
