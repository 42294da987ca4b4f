Imports BrabeRio

Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form

#Region "Eventos"

    ''' <summary>
    ''' Runs an import only when ValidaCampos passes. The Azure connection is opened once and kept
    ''' open for the whole LoopImportaDoSgp call, because ComandoAzure builds its commands on
    ''' gConnAzure without opening it. The connection is closed only after the loop returns. As in
    ''' MostraConexao, DefineEmpresa is called only while the connection is open.
    ''' </summary>
    Private Sub btnImportaTabelaSelecionada_Click(sender As System.Object, e As System.EventArgs) Handles btnImportaTabelaSelecionada.Click
        If ValidaCampos() Then
            ' CDate parses the masked text with the current culture. Both dates bound every period
            ' query of the import, and both ends are included through the >= and <= tests.
            lDataInicial = CDate(txtDataInicial.Text)
            lDataFinal = CDate(txtDataFinal.Text)
            ' O inventário contábil é o do último dia do período.
            lDataInventario = lDataFinal
            If gConexaoAzure.AbreConexao Then
                DefineEmpresa(cboEmpresa.SelectedValue)
                LoopImportaDoSgp("Importacao")
                gConexaoAzure.FechaConexao()
            Else
                ' When Azure cannot be reached, the error is shown and logged. The End statement
                ' after the log then ends the whole application, not just this click.
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnImportaTabelaSelecionada_Click Erro ao conectar com o Azure.", "", "")
                End
            End If
        End If
    End Sub

    Private Sub btnDesmarcar_Click(sender As System.Object, e As System.EventArgs) Handles btnDesmarcar.Click
        MarcaDesmarcaGrid(False)
    End Sub

    Private Sub btnMarcar_Click(sender As System.Object, e As System.EventArgs) Handles btnMarcar.Click
        MarcaDesmarcaGrid(True)
    End Sub

    ''' <summary>
    ''' The date is shown without its mask while it is edited, and its first four characters are
    ''' selected so that typing replaces them. LostFocus puts the mask back, and CDate in the import
    ''' click reads that masked form.
    ''' </summary>
    Private Sub txtDataInicial_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtDataInicial.GotFocus
        txtDataInicial.Text = gFuncoesDiversas.DesmascaraData(txtDataInicial.Text)
        txtDataInicial.Select(0, 4)
    End Sub

    Private Sub txtDataInicial_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataInicial.KeyPress
        ' Enter is turned into 0 before ValidaInteiro sees it, and focus moves to the final date.
        ' Any key code that ends as 0 after ValidaInteiro is marked handled, so it never reaches
        ' the box. The same pattern in txtDataFinal and txtCodigo walks the entry order: code,
        ' initial date, final date, partial condition, import button.
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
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
        txtDataInicial.Text = gFuncoesDiversas.MascaraData(txtDataInicial.Text)
    End Sub

    ''' <summary>
    ''' Same unmask-and-select handling as the initial date, undone by txtDataFinal_LostFocus.
    ''' </summary>
    Private Sub txtDataFinal_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtDataFinal.GotFocus
        txtDataFinal.Text = gFuncoesDiversas.DesmascaraData(txtDataFinal.Text)
        txtDataFinal.Select(0, 4)
    End Sub

    Private Sub txtDataFinal_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataFinal.KeyPress
        ' Enter here moves on to txtParcial, the next field in the entry order; other keys go
        ' through the same integer check as the initial date.
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            KeyAscii = 0
            txtParcial.Focus()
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
            e.Handled = True
            btnImportaTabelaSelecionada.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Selecting all the text lets a new code replace the old one as soon as typing starts.
    ''' </summary>
    Private Sub txtCodigo_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtCodigo.GotFocus
        txtCodigo.SelectAll()
    End Sub

    Private Sub txtCodigo_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtCodigo.KeyPress
        ' Digits only. Enter jumps straight to txtDataInicial and skips cboEmpresa, because
        ' LostFocus on this box already selects the company from the typed code.
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            KeyAscii = 0
            txtDataInicial.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtCodigo_LostFocus(sender As System.Object, e As System.EventArgs) Handles txtCodigo.LostFocus
        ' Empty, zero, or text whose Val is not positive leaves the combo as it is. A positive
        ' code is looked up by value in the combo, and the connection label is refreshed.
        If Val(txtCodigo.Text) > 0 Then
            ' Empresa.Codigo é smallint: o valor procurado no combo tem de ser Short.
            cboEmpresa.SelectedValue = CShort(txtCodigo.Text)
            MostraConexao()
        End If
    End Sub

    Private Sub cboEmpresa_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles cboEmpresa.KeyDown
        ' Enter on the combo is consumed and moves to the initial date, the same target as Enter
        ' on txtCodigo.
        If e.KeyCode = Keys.Enter Then
            e.Handled = True
            txtDataInicial.Focus()
        End If
    End Sub

    Private Sub cboEmpresa_LostFocus(sender As Object, e As System.EventArgs) Handles cboEmpresa.LostFocus
        ' Copying the selected value back keeps txtCodigo and the combo in step. MostraConexao
        ' then refreshes the label for whatever company is now selected.
        txtCodigo.Text = cboEmpresa.SelectedValue
        MostraConexao()
    End Sub

    Private Sub cboEmpresa_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cboEmpresa.SelectedValueChanged
        ' Keeps txtCodigo following the combo on every selection change. Unlike LostFocus, it does
        ' not touch the connection label, which would need an Azure round trip.
        txtCodigo.Text = cboEmpresa.SelectedValue
    End Sub

    ''' <summary>
    ''' Como em VerificaConsistenciaDados: define a empresa do combo e mostra o IP e a porta do BD
    ''' dela; sem o Azure, a aplicação termina. Com o Azure já aberto há uma importação em andamento, e
    ''' foi uma mensagem dela que tirou o foco: a empresa fica a mesma.
    ''' </summary>
    Private Sub MostraConexao()
        ' The early exit matters because FechaConexao further down would otherwise close the
        ' connection that the running import still uses.
        If gBdFuncoesDiversas.gConnAzure IsNot Nothing AndAlso gBdFuncoesDiversas.gConnAzure.State = ConnectionState.Open Then Exit Sub
        lblConexao.Text = "Conexão: "
        If gConexaoAzure.AbreConexao() Then
            ' The label gets IP and port only when DefineEmpresa succeeds; otherwise it keeps just
            ' its prefix. The connection is closed in both cases.
            If DefineEmpresa(cboEmpresa.SelectedValue) Then
                lblConexao.Text &= lEmpresa.IPBD & "," & lEmpresa.PortaBD
            End If
            gConexaoAzure.FechaConexao()
        Else
            ' As in the import click, a failed Azure connection is shown, logged, and then the End
            ' after the log terminates the application.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".MostraConexao Erro ao conectar com o Azure.")
            End
        End If
    End Sub

#End Region

#Region "Importação"

    ''' <summary>
    ''' SQL Server supplier read for OLE DB. The single ? is the SGP company code, so callers pass
    ''' gEmpresaBD first and any appended ? after it, in the same order.
    ''' </summary>
    Private Const FORNECEDOR_SQLSERVER As String = "SELECT Codigo, [Razao Social], CGC, CPF, [Inscricao Estadual], Endereco, Bairro, Cidade, UF, CEP, Telefone, Fax, Email, [Data da Alteracao] FROM Fornecedor WHERE Empresa = ?"
    ''' <summary>
    ''' PostgreSQL form with the same column names as the SQL Server read, so IncluiFornecedor can
    ''' read either. WHERE 1 = 1 lets callers append " AND ..." clauses, and there is no company
    ''' filter. The same cgc column feeds both CGC and CPF; IncluiFornecedor keeps it as CNPJ or CPF
    ''' by its length.
    ''' </summary>
    Private Const FORNECEDOR_POSTGRESQL As String = "SELECT codigo AS Codigo, razao_social AS ""Razao Social"", cgc AS CGC, cgc AS CPF, inscricao_estadual AS ""Inscricao Estadual"", endereco AS Endereco, bairro AS Bairro, cidade AS Cidade, uf AS UF, cep AS CEP, telefone AS Telefone, fax AS Fax, email AS Email, data_alteracao AS ""Data da Alteracao"" FROM fornecedor WHERE 1 = 1"
    ' Condição do período nas tabelas do Azure cujo período é o campo Data.
    Private Const PERIODO_AZURE As String = "Empresa = @p0 AND Data >= @p1 AND Data <= @p2"

    ''' <summary>
    ''' Como SgpImportaClienteAtualizacao: só os fornecedores alterados desde a última alteração já
    ''' gravada no Azure (sem nenhum no Azure, o erro é mostrado e nada é importado).
    ''' </summary>
    Private Function SgpImportaFornecedorAtualizacao() As Boolean
        Dim lDataAlteracao As Date

        SgpImportaFornecedorAtualizacao = False
        Try
            ' Reads the newest alteration date stored in Azure for the Azure company code. An
            ' empty result makes the (0) index throw into the Catch, so nothing is imported. The
            ' >= below reads rows with exactly that date again; IncluiFornecedor gets
            ' pSeExisteAltera True, so those rows are altered instead of inserted twice.
            lDataAlteracao = ConsultaAzure("SELECT TOP 1 [Data da Alteracao] FROM Fornecedor WHERE Empresa = @p0 ORDER BY [Data da Alteracao] DESC", gFuncoesDiversas.gEmpresaAzure)(0)("Data da Alteracao")

            ' SQL Server passes the company and the date for its two ? marks. PostgreSQL has only
            ' @p0, the date, because its base query does not filter by company.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lDvFornecedor = ConsultaSgp(FORNECEDOR_SQLSERVER & " AND [Data da Alteracao] >= ? ORDER BY Codigo", gFuncoesDiversas.gEmpresaBD, lDataAlteracao)
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lDvFornecedor = ConsultaSgp(FORNECEDOR_POSTGRESQL & " AND data_alteracao >= @p0 ORDER BY codigo", lDataAlteracao)
            End If

            ' No exclusion is offered here, unlike the complete import; the suppliers already in
            ' Azure are updated in place.
            LoopInclui(lDvFornecedor, "Fornecedor", "Codigo", Function(i) IncluiFornecedor(i, True))
            SgpImportaFornecedorAtualizacao = True
        Catch ex As Exception
            MostraErro("SgpImportaFornecedorAtualizacao")
        End Try
    End Function

    Private Function SgpImportaFornecedorCompleto() As Boolean
        SgpImportaFornecedorCompleto = False
        Try
            ' On confirmation, the whole supplier list of the Azure company is deleted.
            ' IncluiFornecedor is then called with pSeExisteAltera False, so every row goes
            ' straight to Incluir, and any row Incluir rejects is reported by LoopInclui.
            PerguntaExclusaoAzure("Fornecedor", "Empresa = @p0", gFuncoesDiversas.gEmpresaAzure)

            If lEmpresa.TipoBD = "SQLSERVER" Then
                ' Ao contrário do Cliente, o Fornecedor do SGP é separado por empresa.
                lDvFornecedor = ConsultaSgp(FORNECEDOR_SQLSERVER & " ORDER BY Codigo", gFuncoesDiversas.gEmpresaBD)
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lDvFornecedor = ConsultaSgp(FORNECEDOR_POSTGRESQL & " ORDER BY codigo")
            End If

            LoopInclui(lDvFornecedor, "Fornecedor", "Codigo", Function(i) IncluiFornecedor(i, False))
            SgpImportaFornecedorCompleto = True
        Catch ex As Exception
            MostraErro("SgpImportaFornecedorCompleto")
        End Try
    End Function

    ''' <summary>
    ''' Grupos de produto do SGP no ProdutoGrupo do Azure. O SGP só tem código e nome: um grupo que já
    ''' existe no Azure fica com os CST/CFOP/PIS/COFINS dele e só muda de nome.
    ''' </summary>
    Private Function SgpImportaProdutoGrupo() As Boolean
        SgpImportaProdutoGrupo = False
        Try
            ' The SQL Server read has no ? and takes no values. Both branches alias to Codigo and
            ' Nome, the two names IncluiProdutoGrupo reads.
            PerguntaExclusaoAzure("ProdutoGrupo", "Empresa = @p0", gFuncoesDiversas.gEmpresaAzure)

            If lEmpresa.TipoBD = "SQLSERVER" Then
                lDvAuxiliar = ConsultaSgp("SELECT Codigo, Nome FROM Grupo ORDER BY Codigo")
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lDvAuxiliar = ConsultaSgp("SELECT codigo AS ""Codigo"", descricao AS ""Nome"" FROM grupo ORDER BY codigo")
            End If

            LoopInclui(lDvAuxiliar, "Grupo", "Codigo", AddressOf IncluiProdutoGrupo)
            SgpImportaProdutoGrupo = True
        Catch ex As Exception
            MostraErro("SgpImportaProdutoGrupo")
        End Try
    End Function

    ''' <summary>
    ''' O Movimento_Cupom_Fiscal do SGP tem uma linha por ítem, com os dados do cupom repetidos: a
    ''' primeira linha de cada cupom dá o cabeçalho. txtParcial (N.COO Parcial) restringe os cupons.
    ''' </summary>
    Private Function SgpImportaCupomFiscalCabecalho() As Boolean
        SgpImportaCupomFiscalCabecalho = False
        Try
            ' The same txtParcial condition is appended to both the Azure deletion and the SGP
            ' read. It must therefore use column names that exist in MovimentoCupomFiscalCabecalho
            ' and in Movimento_Cupom_Fiscal. The three values fill @p0 to @p2 of PERIODO_AZURE.
            PerguntaExclusaoAzure("MovimentoCupomFiscalCabecalho", PERIODO_AZURE & CondicaoParcial(), gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal)

            ' The sort by Data, ECF, cupom and Ordem keeps all rows of one cupom adjacent;
            ' IncluiMovimentoCupomFiscalCabecalho depends on that to write each cupom once. The
            ' three ? take the SGP company and the two period dates, in that order.
            lDvCupomFiscal = ConsultaSgp("SELECT [Codigo da Ecf], [Numero do Cupom], Data, [Data do Cupom], Hora, Periodo, [Tipo do Movimento], [Codigo do Cliente], " & _
                                         "[Codigo do Conveniado], [Forma de Pagamento], [Valor Recebido], [Numero do Cheque], [Cupom Cancelado], Operador, [Valor do Desconto], Nome, [CPF CNPJ]" & _
                                         " FROM Movimento_Cupom_Fiscal WHERE Empresa = ? AND Data >= ? AND Data <= ?" & CondicaoParcial() & _
                                         " ORDER BY Data, [Codigo da Ecf], [Numero do Cupom], Ordem", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            ' A failure message names the cupom by its Numero do Cupom, taken from the row that
            ' failed.
            LoopInclui(lDvCupomFiscal, "CupomFiscalCabecalho", "Numero do Cupom", AddressOf IncluiMovimentoCupomFiscalCabecalho)
            SgpImportaCupomFiscalCabecalho = True
        Catch ex As Exception
            MostraErro("SgpImportaCupomFiscalCabecalho")
        End Try
    End Function

    ''' <summary>
    ''' Ítens dos cupons; a alíquota do ICMS vem da tabela Aliquota do SGP.
    ''' </summary>
    Private Function SgpImportaCupomFiscalItem() As Boolean
        SgpImportaCupomFiscalItem = False
        Try
            ' Items are deleted with the same period and partial condition as the headers, so
            ' running both steps rebuilds the same set of cupons.
            PerguntaExclusaoAzure("MovimentoCupomFiscalItem", PERIODO_AZURE & CondicaoParcial(), gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal)

            ' MAX in the subquery yields one rate per item even if Aliquota repeats a code. With
            ' no matching code the result is NULL, and IncluiMovimentoCupomFiscalItem stores 0
            ' through Coluna.
            lDvCupomFiscal = ConsultaSgp("SELECT [Codigo da Ecf], [Numero do Cupom], Data, Ordem, [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Item Cancelado], " & _
                                         "[Valor do Desconto], [Valor do Acrescimo], [Desconto Embutido], Periodo, [Tipo de Combustivel], [Codigo da Aliquota], [Codigo do Grupo], " & _
                                         "(SELECT MAX(Aliquota.[Aliquota do Imposto]) FROM Aliquota WHERE Aliquota.Codigo = Movimento_Cupom_Fiscal_Item.[Codigo da Aliquota]) AS [Aliquota ICMS]" & _
                                         " FROM Movimento_Cupom_Fiscal_Item WHERE Empresa = ? AND Data >= ? AND Data <= ?" & CondicaoParcial() & _
                                         " ORDER BY Data, [Codigo da Ecf], [Numero do Cupom], Ordem", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            LoopInclui(lDvCupomFiscal, "CupomFiscalItem", "Numero do Cupom", AddressOf IncluiMovimentoCupomFiscalItem)
            SgpImportaCupomFiscalItem = True
        Catch ex As Exception
            MostraErro("SgpImportaCupomFiscalItem")
        End Try
    End Function

    ''' <summary>
    ''' Cada nota de Entrada_Combustivel_LMC (uma linha por tanque) vira um cabeçalho de entrada de
    ''' combustível.
    ''' </summary>
    Private Function SgpImportaEntradaCombustivelCabecalho() As Boolean
        SgpImportaEntradaCombustivelCabecalho = False
        Try
            ' Only Azure headers marked Entrada and Combustivel in the period are offered for
            ' deletion, with @p3 and @p4 both True. Product entries and outgoing notes in the same
            ' dates stay.
            PerguntaExclusaoAzure("MovimentoNotaFiscalCabecalho", "Empresa = @p0 AND [Data da Emissao] >= @p1 AND [Data da Emissao] <= @p2 AND Entrada = @p3 AND Combustivel = @p4", _
                                  gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True, True)

            ' Grouping by date, series, note and supplier collapses the per-tank rows into one
            ' header whose Valor Total is their sum. For example, a note with tank rows of 1000.00
            ' and 500.00 becomes one header of 1500.00. The note date serves as both emission and
            ' entry date, and the model is fixed at 55. Entrada 1 and Combustivel 1 match the
            ' deletion filter.
            lDvEntradaCab = ConsultaSgp("SELECT Data AS [Data da Emissao], Data AS [Data da Entrada], '55' AS Modelo, Serie, [Numero da Nota] AS [Numero do Documento], [Codigo do Fornecedor], " & _
                                        "SUM([Valor Total]) AS [Valor Total], 1 AS Entrada, 0 AS Saida, 0 AS Cancelada, 1 AS Combustivel" & _
                                        " FROM Entrada_Combustivel_LMC WHERE Empresa = ? AND Data >= ? AND Data <= ?" & _
                                        " GROUP BY Data, Serie, [Numero da Nota], [Codigo do Fornecedor] ORDER BY Data, [Numero da Nota]", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            LoopInclui(lDvEntradaCab, "EntradaCombustivelCabecalho", "Numero do Documento", AddressOf IncluiMovimentoNotaFiscalCabecalho)
            SgpImportaEntradaCombustivelCabecalho = True
        Catch ex As Exception
            MostraErro("SgpImportaEntradaCombustivelCabecalho")
        End Try
    End Function

    Private Function SgpImportaEntradaCombustivelItem() As Boolean
        SgpImportaEntradaCombustivelItem = False
        Try
            ' Fuel items are told apart from product items by [Numero do Tanque] > 0.
            ' SgpImportaEntradaProdutoItem deletes only tank 0, so each step clears just its own
            ' rows. The four values fill @p0 to @p3.
            PerguntaExclusaoAzure("MovimentoNotaFiscalItem", "Empresa = @p0 AND [Data da Emissao] >= @p1 AND [Data da Emissao] <= @p2 AND Entrada = @p3 AND [Numero do Tanque] > 0", _
                                  gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True)

            ' 1652: compra de combustível para comercialização.
            lDvEntradaCab = ConsultaSgp("SELECT Data AS [Data da Emissao], Data AS [Data da Entrada], '55' AS Modelo, Serie, [Numero da Nota] AS [Numero do Documento], [Codigo do Fornecedor], " & _
                                        "[Codigo do Produto], '1652' AS CFOP, Quantidade, [Valor Unitario] AS [Preco de Custo], [Valor Total] AS [Total do Custo], 0 AS [Valor do Desconto], '060' AS CST, " & _
                                        "0 AS [Base de Calculo ICMS], 0 AS ICMS, 0 AS [Aliquota ICMS], 1 AS Entrada, 0 AS Saida, 0 AS Cancelada, [Codigo do Tanque] AS [Numero do Tanque]" & _
                                        " FROM Entrada_Combustivel_LMC WHERE Empresa = ? AND Data >= ? AND Data <= ?" & _
                                        " ORDER BY Data, [Numero da Nota], [Codigo do Tanque]", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            ' The fuel rows carry no item order, so IncluiItensPorDocumento numbers them per note.
            ' The read is ordered by date, note and tank, so each note's rows are contiguous and
            ' get 1, 2, ... in tank order. The fixed CST 060 becomes 60 through Val, and the ICMS
            ' values are zero.
            IncluiItensPorDocumento("EntradaCombustivelItem")
            SgpImportaEntradaCombustivelItem = True
        Catch ex As Exception
            MostraErro("SgpImportaEntradaCombustivelItem")
        End Try
    End Function

    ''' <summary>
    ''' Notas de entrada de produtos e despesas; as de água, energia e comunicação (06, 21, 22, 29)
    ''' são de SgpImportaNotaFiscalAguaEnergia.
    ''' </summary>
    Private Function SgpImportaEntradaProdutoCabecalho() As Boolean
        SgpImportaEntradaProdutoCabecalho = False
        Try
            ' The Azure side filters on [Data da Entrada ou Saida] and the SGP side on [Data da
            ' Entrada], so the period is by entry date even when emission is earlier. Combustivel
            ' False keeps the fuel headers of SgpImportaEntradaCombustivelCabecalho out of this
            ' deletion.
            PerguntaExclusaoAzure("MovimentoNotaFiscalCabecalho", "Empresa = @p0 AND [Data da Entrada ou Saida] >= @p1 AND [Data da Entrada ou Saida] <= @p2 AND Entrada = @p3 AND Combustivel = @p4" & _
                                  " AND [Codigo do Modelo] NOT IN ('06', '21', '22', '29')", gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True, False)

            ' Tipo da Entrada = 1 restricts the read to that entry type. The model exclusion
            ' matches the one in the deletion above.
            lDvEntradaCab = ConsultaSgp(ENTRADA_PRODUTO_CABECALHO & " AND [Tipo da Entrada] = 1 AND Modelo NOT IN ('06', '21', '22', '29') ORDER BY [Data da Entrada], [Numero do Documento]", _
                                        gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            LoopInclui(lDvEntradaCab, "EntradaProdutoCabecalho", "Numero do Documento", AddressOf IncluiMovimentoNotaFiscalCabecalho)
            SgpImportaEntradaProdutoCabecalho = True
        Catch ex As Exception
            MostraErro("SgpImportaEntradaProdutoCabecalho")
        End Try
    End Function

    ''' <summary>
    ''' Shared select for product entry headers. It ends in a WHERE with three ? (SGP company, first
    ''' and last entry date), so callers append " AND ..." and pass those values in that order. The
    ''' CASE gives the utility letter IncluiMovimentoNotaFiscalCabecalho stores: model 06 gives E,
    ''' 29 gives A, 21 and 22 give T, and any other model gets an empty string.
    ''' </summary>
    Private Const ENTRADA_PRODUTO_CABECALHO As String = "SELECT [Data da Emissao], [Data da Entrada], Modelo, Serie, [Numero do Documento], [Codigo do Fornecedor], [Chave da NFe], " & _
        "[Valor Total], [Valor Produtos], [Valor Desconto], [Valor Frete], [Valor Seguro], [Valor Outras Despesas], [Valor BC ICMS], [Valor ICMS], [Valor BC ICMS ST], [Valor ICMS ST], " & _
        "[Valor IPI], Cancelada, 1 AS Entrada, 0 AS Saida, CASE WHEN Modelo = '06' THEN 'E' WHEN Modelo = '29' THEN 'A' WHEN Modelo IN ('21', '22') THEN 'T' ELSE '' END AS [Agua Energia Gas Telefone], " & _
        "[Codigo de Consumo], [Tipo de Ligacao da Energia], [Codigo Grupo Tensao da Energia]" & _
        " FROM EntradaProdutoCabecalho WHERE Empresa = ? AND [Data da Entrada] >= ? AND [Data da Entrada] <= ?"

    Private Function SgpImportaEntradaProdutoItem() As Boolean
        SgpImportaEntradaProdutoItem = False
        Try
            ' Product items are the Azure rows with tank 0; the fuel items from
            ' SgpImportaEntradaCombustivelItem are left alone.
            PerguntaExclusaoAzure("MovimentoNotaFiscalItem", "Empresa = @p0 AND [Data da Entrada] >= @p1 AND [Data da Entrada] <= @p2 AND Entrada = @p3 AND [Numero do Tanque] = 0" & _
                                  " AND [Codigo do Modelo] NOT IN ('06', '21', '22', '29')", gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True)

            ' Each item is joined to its header on company, model, series, number and supplier.
            ' The join supplies the header's emission date and applies Tipo da Entrada = 1, which
            ' exists only on the header.
            lDvEntradaCab = ConsultaSgp("SELECT C.[Data da Emissao], I.[Data da Entrada], I.Modelo, I.Serie, I.[Numero do Documento], I.[Codigo do Fornecedor], I.Ordem, I.[Codigo do Produto], " & _
                                        "I.CFOP, I.Quantidade, I.[Valor Unitario] AS [Preco de Custo], I.[Valor Total] AS [Total do Custo], I.[Valor Desconto] AS [Valor do Desconto], I.[CST ICMS] AS CST, " & _
                                        "I.[Valor BC ICMS] AS [Base de Calculo ICMS], I.[Aliquota ICMS], I.[Valor ICMS] AS ICMS, 1 AS Entrada, 0 AS Saida, I.Cancelado AS Cancelada" & _
                                        " FROM EntradaProdutoItem I, EntradaProdutoCabecalho C" & _
                                        " WHERE I.Empresa = ? AND I.[Data da Entrada] >= ? AND I.[Data da Entrada] <= ? AND C.[Tipo da Entrada] = 1 AND I.Modelo NOT IN ('06', '21', '22', '29')" & _
                                        "   AND I.Empresa = C.Empresa AND I.Modelo = C.Modelo AND I.Serie = C.Serie AND I.[Numero do Documento] = C.[Numero do Documento]" & _
                                        "   AND I.[Codigo do Fornecedor] = C.[Codigo do Fornecedor]" & _
                                        " ORDER BY I.[Data da Entrada], I.[Numero do Documento], I.Ordem", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            ' These rows bring their own Ordem column, so on SQL Server the pOrdem of 0 is
            ' ignored.
            LoopInclui(lDvEntradaCab, "EntradaProdutoItem", "Numero do Documento", Function(i) IncluiMovimentoNotaFiscalItem(i, False, 0))
            SgpImportaEntradaProdutoItem = True
        Catch ex As Exception
            MostraErro("SgpImportaEntradaProdutoItem")
        End Try
    End Function

    ''' <summary>
    ''' Notas de energia (06), comunicação (21), telecomunicação (22) e água (29): o cabeçalho e o
    ''' complemento em MovimentoNotaFiscalAguaEnergia.
    ''' </summary>
    Private Function SgpImportaNotaFiscalAguaEnergia() As Boolean
        SgpImportaNotaFiscalAguaEnergia = False
        Try
            ' Unlike the product header deletion, no Combustivel value is given here: four values
            ' fill @p0 to @p3. The model list is the complement of the one used there.
            PerguntaExclusaoAzure("MovimentoNotaFiscalCabecalho", "Empresa = @p0 AND [Data da Entrada ou Saida] >= @p1 AND [Data da Entrada ou Saida] <= @p2 AND Entrada = @p3" & _
                                  " AND [Codigo do Modelo] IN ('06', '21', '22', '29')", gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True)

            ' There is no Tipo da Entrada filter here, so every entry of these four models in the
            ' period is read.
            lDvEntradaCab = ConsultaSgp(ENTRADA_PRODUTO_CABECALHO & " AND Modelo IN ('06', '21', '22', '29') ORDER BY [Data da Entrada], [Numero do Documento]", _
                                        gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            ' AndAlso writes the complement only when the header insert succeeded, and always
            ' after it. IncluiMovimentoNotaFiscalAguaEnergia copies its keys from
            ' lMovimentoNotaFiscalCabecalho as just filled. Only the header table is offered for
            ' deletion, so complements already in Azure are altered rather than inserted.
            LoopInclui(lDvEntradaCab, "EntradaProdutoAguaEnergia", "Numero do Documento", Function(i) IncluiMovimentoNotaFiscalCabecalho(i) AndAlso IncluiMovimentoNotaFiscalAguaEnergia(i))
            SgpImportaNotaFiscalAguaEnergia = True
        Catch ex As Exception
            MostraErro("SgpImportaNotaFiscalAguaEnergia")
        End Try
    End Function

    Private Function SgpImportaInventarioContabil() As Boolean
        SgpImportaInventarioContabil = False
        Try
            ' The inventory covers a single day, lDataInventario, both in the deletion and in the
            ' read. IncluiProdutoInventario also stamps that date on each row.
            PerguntaExclusaoAzure("ProdutoInventario", "Empresa = @p0 AND Data = @p1", gFuncoesDiversas.gEmpresaAzure, lDataInventario)

            lDvAuxiliar = ConsultaSgp("SELECT [Codigo do Produto], Unidade, Quantidade, [Preco de Custo], [Preco de Venda] FROM Inventario_Contabil" & _
                                      " WHERE Empresa = ? AND Data = ? ORDER BY [Codigo do Produto]", gFuncoesDiversas.gEmpresaBD, lDataInventario)

            LoopInclui(lDvAuxiliar, "InventarioContabil", "Codigo do Produto", AddressOf IncluiProdutoInventario)
            SgpImportaInventarioContabil = True
        Catch ex As Exception
            MostraErro("SgpImportaInventarioContabil")
        End Try
    End Function

    ''' <summary>
    ''' Total recebido por dia e tanque (o LMC tem uma linha por nota).
    ''' </summary>
    Private Function SgpImportaLmcEntradaCombustivel() As Boolean
        SgpImportaLmcEntradaCombustivel = False
        Try
            ' This deletion uses PERIODO_AZURE without the partial condition, unlike the cupom
            ' imports.
            PerguntaExclusaoAzure("EntradaCombustivel", PERIODO_AZURE, gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal)

            ' Summing per date and tank merges several deliveries: notes of 5000 and 3000 into
            ' tank 2 on one day give one row of 8000. MAX picks a single fuel type for the group.
            lDvAuxiliar = ConsultaSgp("SELECT Data, [Codigo do Tanque], MAX([Tipo de Combustivel]) AS [Tipo de Combustivel], SUM(Quantidade) AS Quantidade FROM Entrada_Combustivel_LMC" & _
                                      " WHERE Empresa = ? AND Data >= ? AND Data <= ? GROUP BY Data, [Codigo do Tanque] ORDER BY Data, [Codigo do Tanque]", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            ' The same IncluiCombustivelTanque fills lEntradaCombustivel here and
            ' lMedicaoCombustivel in the measurement import, because both tables share these
            ' columns.
            LoopInclui(lDvAuxiliar, "LmcEntradaCombustivel", "Codigo do Tanque", Function(i) IncluiCombustivelTanque(lEntradaCombustivel, i))
            SgpImportaLmcEntradaCombustivel = True
        Catch ex As Exception
            MostraErro("SgpImportaLmcEntradaCombustivel")
        End Try
    End Function

    Private Function SgpImportaLmcMedicaoCombustivel() As Boolean
        SgpImportaLmcMedicaoCombustivel = False
        Try
            PerguntaExclusaoAzure("MedicaoCombustivel", PERIODO_AZURE, gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal)

            ' Measurements are read as stored, one row per SGP line, with no grouping.
            lDvAuxiliar = ConsultaSgp("SELECT Data, [Codigo do Tanque], [Tipo de Combustivel], Quantidade FROM Medicao_Combustivel_LMC" & _
                                      " WHERE Empresa = ? AND Data >= ? AND Data <= ? ORDER BY Data, [Codigo do Tanque]", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            LoopInclui(lDvAuxiliar, "LmcMedicaoCombustivel", "Codigo do Tanque", Function(i) IncluiCombustivelTanque(lMedicaoCombustivel, i))
            SgpImportaLmcMedicaoCombustivel = True
        Catch ex As Exception
            MostraErro("SgpImportaLmcMedicaoCombustivel")
        End Try
    End Function

    Private Function SgpImportaLmcMovimentoBico() As Boolean
        SgpImportaLmcMovimentoBico = False
        Try
            PerguntaExclusaoAzure("MovimentoBico", PERIODO_AZURE, gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal)

            lDvAuxiliar = ConsultaSgp("SELECT Data, [Codigo do Bico], [Tipo de Combustivel], [Codigo do Produto], [Codigo do Tanque], Abertura, Encerrante, Afericao, [Quantidade da Saida]" & _
                                      " FROM Movimento_Bomba_LMC WHERE Empresa = ? AND Data >= ? AND Data <= ? ORDER BY Data, [Codigo do Bico]", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            ' A failed row is reported by its Codigo do Bico.
            LoopInclui(lDvAuxiliar, "LmcMovimentoBico", "Codigo do Bico", AddressOf IncluiMovimentoBico)
            SgpImportaLmcMovimentoBico = True
        Catch ex As Exception
            MostraErro("SgpImportaLmcMovimentoBico")
        End Try
    End Function

    Private Function SgpImportaNFeSaidaCabecalho() As Boolean
        ' Models 55 and 57, not cancelled. The models go as quoted SQL literals because they are
        ' pasted inside IN ( ... ) in both the deletion and the read.
        Return ImportaNFSaidaCabecalho("NFeSaidaCabecalho", "'55', '57'", False)
    End Function

    Private Function SgpImportaNFeSaidaCabecalhoCancelada() As Boolean
        ' Same models, cancelled only. These are written as headers with Cancelada True, which
        ' gives situation code 2 in IncluiMovimentoNotaFiscalCabecalho.
        Return ImportaNFSaidaCabecalho("NFeSaidaCabecalhoCancelada", "'55', '57'", True)
    End Function

    Private Function SgpImportaNFSaida02Cabecalho() As Boolean
        ' Model 02 headers, not cancelled.
        Return ImportaNFSaidaCabecalho("NFSaida02Cabecalho", "'02'", False)
    End Function

    Private Function SgpImportaNFeSaidaItemCancelada() As Boolean
        ' Cancelled items of models 55 and 57.
        Return ImportaNFSaidaItem("NFeSaidaItemCancelada", "'55', '57'", True)
    End Function

    Private Function SgpImportaNFSaida02Item() As Boolean
        ' Model 02 items, not cancelled.
        Return ImportaNFSaidaItem("NFSaida02Item", "'02'", False)
    End Function

    ''' <summary>
    ''' Cabeçalhos das notas de saída dos modelos pModelos (as de CFOP 1/2, devoluções recebidas, não
    ''' são saídas). A chave da NF-e é o número da recepção em MovimentoNFe. O PostgreSQL só tem as
    ''' NF-e (55) não canceladas, como em SgpImportaNFeSaidaItem.
    ''' </summary>
    Private Function ImportaNFSaidaCabecalho(ByVal pNome As String, ByVal pModelos As String, ByVal pCancelada As Boolean) As Boolean
        ImportaNFSaidaCabecalho = False
        Try
            ' The deletion takes six values: company, the two dates, Saida True, the cancelled
            ' flag and Inutilizada False. Range headers written by SgpImportaNFeSaidaInutilizada
            ' are therefore never deleted here. pModelos is pasted into the text, not bound as a
            ' value.
            PerguntaExclusaoAzure("MovimentoNotaFiscalCabecalho", "Empresa = @p0 AND [Data da Emissao] >= @p1 AND [Data da Emissao] <= @p2 AND Saida = @p3 AND Cancelada = @p4" & _
                                  " AND Inutilizada = @p5 AND [Codigo do Modelo] IN (" & pModelos & ")", gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True, pCancelada, False)

            ' The PostgreSQL read is used only for the non-cancelled NF-e call. Its model is the
            ' number 55, which Format(Val(...), "00") still turns into "55". numero_nf > 0 leaves
            ' out rows without a number.
            If lEmpresa.TipoBD = "POSTGRESQL" AndAlso pNome = "NFeSaidaCabecalho" Then
                lDvEntradaCab = ConsultaSgp("SELECT data_de_emissao AS ""Data da Emissao"", data_de_emissao AS ""Data da Entrada"", 55 AS ""Modelo"", serie_nf AS ""Serie"", numero_nf AS ""Numero do Documento"", " & _
                                            "codigo_do_cliente AS ""Codigo do Fornecedor"", valor_total AS ""Valor Total"", 0 AS ""Cancelada"", 0 AS ""Entrada"", 1 AS ""Saida""" & _
                                            " FROM movimento_cabecalho_nota_fiscal_saida WHERE empresa = @p0 AND data_de_emissao >= @p1 AND data_de_emissao <= @p2 AND numero_nf > 0" & _
                                            " ORDER BY data_de_emissao, numero_nf", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)
            Else
                ' The LEFT JOIN keeps notes with no MovimentoNFe row; their Chave da NFe is NULL,
                ' and Coluna turns that into an empty key. The CFOP test drops any note whose CFOP
                ' begins with 1 or 2. The four ? take the SGP company, the two dates and
                ' pCancelada.
                lDvEntradaCab = ConsultaSgp("SELECT C.Data AS [Data da Emissao], C.Data AS [Data da Entrada], C.[Codigo do Documento] AS Modelo, C.Serie, C.Numero AS [Numero do Documento], " & _
                                            "C.[Codigo de Cliente] AS [Codigo do Fornecedor], C.[Valor Total], C.Cancelada, 0 AS Entrada, 1 AS Saida, N.[Numero da Recepcao] AS [Chave da NFe]" & _
                                            " FROM MovimentoNotaFiscalSaidaCabecalho C LEFT JOIN MovimentoNFe N" & _
                                            "   ON N.Empresa = C.Empresa AND N.Data = C.Data AND N.Serie = C.Serie AND N.Numero = C.Numero" & _
                                            " WHERE C.Empresa = ? AND C.Data >= ? AND C.Data <= ? AND C.Cancelada = ? AND C.[Codigo do Documento] IN (" & pModelos & ")" & _
                                            "   AND C.CFOP NOT LIKE '1%' AND C.CFOP NOT LIKE '2%' ORDER BY C.Data, C.Numero", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal, pCancelada)
            End If

            LoopInclui(lDvEntradaCab, pNome, "Numero do Documento", AddressOf IncluiMovimentoNotaFiscalCabecalho)
            ImportaNFSaidaCabecalho = True
        Catch ex As Exception
            ' The name in the message and log is rebuilt from pNome. For example,
            ' NFeSaidaCabecalho is reported as SgpImportaNFeSaidaCabecalho, the name of its
            ' wrapper.
            MostraErro("SgpImporta" & pNome)
        End Try
    End Function

    ''' <summary>
    ''' Como SgpImportaNFeSaidaItem (SQL Server) para os modelos pModelos e os ítens cancelados ou não.
    ''' </summary>
    Private Function ImportaNFSaidaItem(ByVal pNome As String, ByVal pModelos As String, ByVal pCancelado As Boolean) As Boolean
        ImportaNFSaidaItem = False
        Try
            ' Items have no Inutilizada filter; the deletion is by company, dates, Saida True and
            ' the cancelled flag only.
            PerguntaExclusaoAzure("MovimentoNotaFiscalItem", "Empresa = @p0 AND [Data da Emissao] >= @p1 AND [Data da Emissao] <= @p2 AND Saida = @p3 AND Cancelada = @p4" & _
                                  " AND [Codigo do Modelo] IN (" & pModelos & ")", gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True, pCancelado)

            ' The join to the header supplies the customer code, aliased as Codigo do Fornecedor
            ' because IncluiMovimentoNotaFiscalItem reads the participant under that name. CST 060
            ' and the zero tax values are constants. The item's own Cancelado chooses between
            ' cancelled and kept items.
            lDvEntradaCab = ConsultaSgp("SELECT I.Data AS [Data da Entrada], I.Data AS [Data da Emissao], I.[Codigo de Produto] AS [Codigo do Produto], I.Numero AS [Numero do Documento], " & _
                                        "I.[Preco de Custo], I.Quantidade, I.Total AS [Total do Custo], I.CFOP, I.[Codigo do Documento] AS Modelo, I.Serie, I.Ordem, 0 AS Entrada, 1 AS Saida, " & _
                                        "I.Cancelado AS Cancelada, '060' AS CST, C.[Codigo de Cliente] AS [Codigo do Fornecedor], 0 AS [Valor do Desconto], 0 AS [Base de Calculo ICMS], 0 AS ICMS, 0 AS [Aliquota ICMS]" & _
                                        " FROM MovimentoNotaFiscalSaidaItem I, MovimentoNotaFiscalSaidaCabecalho C" & _
                                        " WHERE I.Empresa = ? AND I.Data >= ? AND I.Data <= ? AND I.Cancelado = ? AND I.[Codigo do Documento] IN (" & pModelos & ")" & _
                                        "   AND I.Empresa = C.Empresa AND I.Data = C.Data AND I.Serie = C.Serie AND I.Numero = C.Numero" & _
                                        " ORDER BY I.Data, I.Numero, I.Ordem", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal, pCancelado)

            LoopInclui(lDvEntradaCab, pNome, "Numero do Documento", Function(i) IncluiMovimentoNotaFiscalItem(i, False, 0))
            ImportaNFSaidaItem = True
        Catch ex As Exception
            MostraErro("SgpImporta" & pNome)
        End Try
    End Function

    ''' <summary>
    ''' Cada faixa inutilizada vira um cabeçalho Inutilizada com o número inicial da faixa.
    ''' </summary>
    Private Function SgpImportaNFeSaidaInutilizada() As Boolean
        SgpImportaNFeSaidaInutilizada = False
        Try
            ' Deletion here is by Saida and Inutilizada only, with no model list, so it matches
            ' every range header this import writes.
            PerguntaExclusaoAzure("MovimentoNotaFiscalCabecalho", "Empresa = @p0 AND [Data da Emissao] >= @p1 AND [Data da Emissao] <= @p2 AND Saida = @p3 AND Inutilizada = @p4", _
                                  gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal, True, True)

            ' Each range is stored as one header numbered by its first number, with model 55,
            ' participant 0 and zero value. Inutilizada 1 with Cancelada 0 gives situation 5 in
            ' IncluiMovimentoNotaFiscalCabecalho.
            lDvEntradaCab = ConsultaSgp("SELECT Data AS [Data da Emissao], Data AS [Data da Entrada], '55' AS Modelo, Serie, [Numero Inicial] AS [Numero do Documento], 0 AS [Codigo do Fornecedor], " & _
                                        "0 AS [Valor Total], 0 AS Cancelada, 0 AS Entrada, 1 AS Saida, 1 AS Inutilizada FROM MovimentoNFeSaidaInutilizada" & _
                                        " WHERE Empresa = ? AND Data >= ? AND Data <= ? ORDER BY Data, Serie, [Numero Inicial]", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            LoopInclui(lDvEntradaCab, "NFeSaidaInutilizada", "Numero do Documento", AddressOf IncluiMovimentoNotaFiscalCabecalho)
            SgpImportaNFeSaidaInutilizada = True
        Catch ex As Exception
            MostraErro("SgpImportaNFeSaidaInutilizada")
        End Try
    End Function

    ''' <summary>
    ''' Cupons fiscais ligados a NF-e de saída (MovimentoNFeCupom do SGP).
    ''' </summary>
    Private Function SgpImportaNFeCupom() As Boolean
        SgpImportaNFeCupom = False
        Try
            ' Azure keeps the NF-e date as [Data da Emissao], while the SGP column is Data; both
            ' are bounded by the same period.
            PerguntaExclusaoAzure("MovimentoNFeCupom", "Empresa = @p0 AND [Data da Emissao] >= @p1 AND [Data da Emissao] <= @p2", gFuncoesDiversas.gEmpresaAzure, lDataInicial, lDataFinal)

            lDvMovimentoNFeCupom = ConsultaSgp("SELECT Data, Serie, Numero, [Codigo da Ecf], [Numero do Cupom], [Data do Cupom], [Cupom Nominal], [Valor Total] FROM MovimentoNFeCupom" & _
                                               " WHERE Empresa = ? AND Data >= ? AND Data <= ? ORDER BY Data, Numero", gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal)

            LoopInclui(lDvMovimentoNFeCupom, "NFeCupom", "Numero", AddressOf IncluiMovimentoNfeCupom)
            SgpImportaNFeCupom = True
        Catch ex As Exception
            MostraErro("SgpImportaNFeCupom")
        End Try
    End Function

    ''' <summary>
    ''' Cópia da rotina de ImportaNuvemParaCliente (SQL Server): baixas e movimentos de cartão de débito e
    ''' de crédito de cada administradora do Azure; IncluiMovimentoCartao (mServidorFuncoesDiversas) grava.
    ''' </summary>
    Private Function SgpImportaMovimentoCartao() As Boolean
        Try

            Dim lDv As DataView
            Dim lAdm As Short
            Dim lMovimento As Integer
            Dim lExcluido As Integer = 0

#Region "Exclusão dos Movimentos de Cartão"

            ' False is set only after the declarations, inside the Try. An exception that reaches
            ' the Catch leaves the default False, and Return True is reached only when every step
            ' ends without throwing. Row failures inside the loops are shown but do not change the
            ' result.
            SgpImportaMovimentoCartao = False

            ' This routine builds its SQL as text, with PreparaData and PreparaBooleano formatting
            ' each value for the target database, instead of going through PerguntaExclusaoAzure.
            ' MovimentoCartao is filtered by the Azure company code, and txtParcial is appended
            ' verbatim.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
            lSbSQL.Append("  FROM MovimentoCartao")
            lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
            lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
            If txtParcial.Text <> "" Then
                lSbSQL.Append(" AND ")
                lSbSQL.Append(txtParcial.Text)
                lSbSQL.Append(" ")
            End If

            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCartao").Tables(0).DefaultView

            ' The default button is No, as in PerguntaExclusaoAzure. The DELETE repeats the
            ' conditions of the count, so it targets the same rows that were counted.
            If lDv(0).Item("Quantidade") > 0 Then
                If MessageBox.Show(String.Format("Existe {0}{1}{2}{3}", lDv(0).Item("Quantidade"), " registro(s) na tabela MovimentoCartao!", vbCrLf, "Deseja Excluí-los antes de importar?"), _
                    "Exclusão de MovimentoCartao!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

                    lSbSQL.Clear()
                    lSbSQL.Append("DELETE")
                    lSbSQL.Append("  FROM MovimentoCartao")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
                    If txtParcial.Text <> "" Then
                        lSbSQL.Append(" AND ")
                        lSbSQL.Append(txtParcial.Text)
                        lSbSQL.Append(" ")
                    End If

                    ' The returned count decides which message appears. A count of 0 deleted is
                    ' reported as an error even though rows were counted; the import still
                    ' continues.
                    lExcluido = gConexaoAzure.ExecutaComandoSQLSemRetorno(lSbSQL.ToString, 1000)

                    If lExcluido > 0 Then
                        MessageBox.Show(String.Format("Foi excluído {0}{1}", lExcluido, " registro(s) da tabela MovimentoCartao!"), _
                            "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(String.Format("Não foi possível excluir os {0}{1}", lDv(0).Item("Quantidade"), " registro(s) da tabela MovimentoCartao!"), _
                            "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End If

#End Region

#Region "Inclusão Baixas de Cartão Débito e Dinheiro Eletrônico"
            ' Only administrators of the Azure company with Cartao Proprio False are processed,
            ' ordered by Codigo. Each row supplies a debit card code and a credit card code, which
            ' are then used against the SGP tables.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, [Codigo Cartao Debito], [Codigo Cartao Credito]")
            lSbSQL.Append("  FROM AdministradoraCartao")
            lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.AppendFormat("   AND [Cartao Proprio] = {0}", gFuncoesDiversas.PreparaBooleano(False, gBdFuncoesDiversas.bdEnumAzure))
            If txtParcial.Text <> "" Then
                lSbSQL.Append(" AND ")
                ' In the administrator filter, the text [Codigo da ADM] is replaced by Codigo. For
                ' example, a condition [Codigo da ADM] = 3 becomes Codigo = 3 on
                ' AdministradoraCartao.
                If txtParcial.Text.Contains("[Codigo da ADM]") Then
                    lSbSQL.Append(txtParcial.Text.Replace("[Codigo da ADM]", "Codigo"))
                Else
                    lSbSQL.Append(txtParcial.Text)
                End If
                lSbSQL.Append(" ")
            End If
            lSbSQL.Append(" ORDER BY Codigo")
            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "AdministradoraCartao").Tables(0).DefaultView

            If lDv.Count > 0 Then
                ' Four SGP reads follow for each administrator: settlements with the debit code,
                ' settlements with the credit code, movements with the debit code, and movements
                ' with the credit code. Each read replaces lDvMovimentoCartao.
                ' IncluiMovimentoCartao gets the row index, the administrator's Azure Codigo, and
                ' False for debit reads or True for credit reads.
                For lAdm = 0 To lDv.Count - 1

                    lblMensagem.Text = String.Concat("Aguarde... Lendo Baixa_Cartao_Debito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    lSbSQL.Append("[Valor Administrativo], [Numero do Movimento do Caixa], [Numero do Movimento do Caixa Baixa], ")
                    ' Only this debit settlement read keeps the real [Data da Baixa]; the other
                    ' three select NULL in its place.
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, [Data da Baixa] ")
                    lSbSQL.Append("  FROM Baixa_Cartao_Credito")
                    ' The SGP side filters by gEmpresaBD, with dates formatted for the SGP
                    ' database, while the Azure queries used gEmpresaAzure.
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    ' The SGP reads go through lConexaoSgp.MontaDS with text SQL rather than
                    ' ConsultaSgp. lSbSQL still holds the last statement, which the Catch writes
                    ' to the log.
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Baixa Debito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        ' A failed row is shown with its date, period and entry number, and the
                        ' loop goes on with the next row.
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), False) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Baixa_Cartao_Credito - Débito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

                    lblMensagem.Text = String.Concat("Aguarde... Lendo Baixa_Cartao_Credito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    lSbSQL.Append("[Valor Administrativo], [Numero do Movimento do Caixa], [Numero do Movimento do Caixa Baixa], ")
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, Null AS [Data da Baixa] ")
                    lSbSQL.Append("  FROM Baixa_Cartao_Credito")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Baixa Credito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), True) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Baixa_Cartao_Credito - Crédito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

#End Region

#Region "Inclusão Movimento Cartão de Débito e Dinheiro Eletrônico"

                    lblMensagem.Text = String.Concat("Aguarde... Lendo Movimento_Cartao_Credito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    ' Open movements have no settlement data, so administrative value and
                    ' settlement cash number are selected as 0 and the settlement date as NULL.
                    ' This keeps the same column set as the settlement reads, which
                    ' IncluiMovimentoCartao expects.
                    lSbSQL.Append("0 AS [Valor Administrativo], [Numero do Movimento do Caixa], 0 AS [Numero do Movimento do Caixa Baixa], ")
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, Null AS [Data da Baixa] ")
                    lSbSQL.Append("  FROM Movimento_Cartao_Credito")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Movimento Debito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), False) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Movimento_Cartao_Credito - Débito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

                    lblMensagem.Text = String.Concat("Aguarde... Lendo Movimento_Cartao_Credito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    lSbSQL.Append("0 AS [Valor Administrativo], [Numero do Movimento do Caixa], 0 AS [Numero do Movimento do Caixa Baixa], ")
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, Null AS [Data da Baixa] ")
                    lSbSQL.Append("  FROM Movimento_Cartao_Credito")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Movimento Credito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), True) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Movimento_Cartao_Credito - Crédito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

#End Region

                Next

                ' The last movement view is disposed only when at least one administrator was
                ' processed.
                lDvMovimentoCartao.Dispose()
            End If
            lDv.Dispose()
            Return True

        Catch ex As Exception
            ' The message and log use Err.Description, which holds the caught exception's text.
            ' The log also records the SQL last placed in lSbSQL.
            MessageBox.Show(String.Concat(Me.GetType.Name, ".SgpImportaMovimentoCartao Erro desconhecido." & vbCrLf & Err.Description), "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(String.Concat(Me.GetType.Name, ".SgpImportaMovimentoCartao Erro desconhecido."), Err.Description, String.Concat("lSbSQL=", lSbSQL.ToString))
        End Try
    End Function

#End Region

#Region "Inclusão no Azure"

    Private Function IncluiFornecedor(ByVal pI As Integer, ByVal pSeExisteAltera As Boolean) As Boolean
        IncluiFornecedor = False
        Try
            ' Fills the shared lFornecedor from row pI of lDvFornecedor. The view may come from
            ' either supplier query, since both expose the same column names.
            With lDvFornecedor.Item(pI)
                lFornecedor.Empresa = gFuncoesDiversas.gEmpresaAzure
                lFornecedor.Codigo = .Item("Codigo")
                ' Mid with start 1 cuts the name to 40 characters, the address to 40 and the
                ' district to 30; shorter values pass unchanged.
                lFornecedor.Nome = Mid(.Item("Razao Social"), 1, 40)
                lFornecedor.CNPJ = .Item("CGC")
                ' CGC and CPF are split by length. With the PostgreSQL read both hold cgc, so a
                ' 14-character value stays as CNPJ and its CPF is cleared, while an 11-character
                ' value clears CNPJ and stays as CPF.
                If lFornecedor.CNPJ.Length < 14 Then lFornecedor.CNPJ = ""
                lFornecedor.CPF = .Item("CPF")
                If lFornecedor.CPF.Length > 11 Then lFornecedor.CPF = ""
                ' A null state registration becomes empty; otherwise RetiraCacacter is applied to
                ' its text.
                lFornecedor.InscricaoEstadual = If(IsDBNull(.Item("Inscricao Estadual")), "", gFuncoesDiversas.RetiraCacacter(.Item("Inscricao Estadual").ToString))
                lFornecedor.InscricaoSuframa = ""
                lFornecedor.Endereco = Mid(.Item("Endereco").ToString, 1, 40)
                lFornecedor.Numero = ""
                lFornecedor.Complemento = ""
                lFornecedor.Bairro = Mid(.Item("Bairro").ToString, 1, 30)
                lFornecedor.Cidade = .Item("Cidade").ToString.ToUpper
                lFornecedor.Estado = .Item("UF").ToString.ToUpper
                ' A null CEP gets a fixed default, and the country code is a constant because no
                ' country column is read.
                lFornecedor.CEP = If(IsDBNull(.Item("CEP")), "74000000", .Item("CEP").ToString)
                lFornecedor.CodigoPais = "01058"
                lFornecedor.Telefone = TelefoneSemMascara(.Item("Telefone"))
                lFornecedor.Fax = TelefoneSemMascara(.Item("Fax"))
                lFornecedor.Email = .Item("Email").ToString
                ' A null alteration date gets a fixed default date, so every row still has a value
                ' for the incremental import's >= comparison.
                lFornecedor.DataAlteracao = If(IsDBNull(.Item("Data da Alteracao")), CDate("01/01/2015"), .Item("Data da Alteracao"))
            End With

            ' Existence is checked only when pSeExisteAltera is True, as in the incremental
            ' import; the complete import always goes to Incluir.
            If pSeExisteAltera AndAlso lFornecedor.ExisteCodigo(lFornecedor.Empresa, lFornecedor.Codigo) Then
                IncluiFornecedor = lFornecedor.Alterar(lFornecedor.Empresa, lFornecedor.Codigo)
            Else
                IncluiFornecedor = lFornecedor.Incluir
            End If
        Catch ex As Exception
            MostraErro("IncluiFornecedor", "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Como IncluiCliente: 12 caracteres são desmascarados, e de 11 fica só a parte depois do primeiro.
    ''' </summary>
    Private Function TelefoneSemMascara(ByVal pTelefone As Object) As String
        ' Null gives an empty string. A 12-character value goes through DesmascaraTelefone. A
        ' value of 11 characters, read directly or after unmasking, loses its first character, so
        ' 01234567890 becomes 1234567890. Any other length passes unchanged.
        If IsDBNull(pTelefone) Then Return ""
        Dim lTelefone As String = pTelefone.ToString
        If lTelefone.Length = 12 Then lTelefone = gFuncoesDiversas.DesmascaraTelefone(lTelefone)
        Return If(lTelefone.Length = 11, Mid(lTelefone, 2, 10), lTelefone)
    End Function

    Private Function IncluiProduto(ByVal pI As Integer, ByVal pSeExisteAltera As Boolean) As Boolean
        IncluiProduto = False
        Try
            ' Same pattern as IncluiFornecedor over lDvProduto and lProduto: the row is altered
            ' only when pSeExisteAltera is True and the code already exists in Azure.
            With lDvProduto.Item(pI)
                lProduto.Empresa = gFuncoesDiversas.gEmpresaAzure
                lProduto.Codigo = .Item("Codigo")
                lProduto.Nome = .Item("Nome").ToString
                lProduto.CodigoBarra = .Item("Codigo de Barra").ToString
                lProduto.Unidade = .Item("Unidade").ToString
                lProduto.TipoProduto = .Item("Tipo de Produto")
                lProduto.CodigoNCM = .Item("Codigo NCM").ToString
                ' Genre and percentage are not read from the source and are stored as 0.
                lProduto.CodigoGenero = 0
                lProduto.CodigoServico = .Item("Codigo do Servico")
                lProduto.CodigoAliquota = .Item("Codigo da Aliquota")
                lProduto.PercentualAliquota = 0
                lProduto.TipoCombustivel = .Item("Tipo de Combustivel").ToString
                lProduto.DataAlteracao = If(IsDBNull(.Item("Data da Alteracao")), CDate("01/01/2015"), .Item("Data da Alteracao"))
                lProduto.CodigoGrupo = .Item("Codigo do Grupo")
                ' A leitura do PostgreSQL não traz [Codigo ANP].
                lProduto.CodigoANP = Coluna(lDvProduto, pI, "Codigo ANP", "").ToString
            End With

            If pSeExisteAltera AndAlso lProduto.ExisteCodigo(lProduto.Empresa, lProduto.Codigo) Then
                IncluiProduto = lProduto.Alterar(lProduto.Empresa, lProduto.Codigo)
            Else
                IncluiProduto = lProduto.Incluir
            End If
        Catch ex As Exception
            MostraErro("IncluiProduto", "pI=" & pI.ToString)
        End Try
    End Function

    Private Function IncluiProdutoGrupo(ByVal pI As Integer) As Boolean
        IncluiProdutoGrupo = False
        Try
            ' When the group exists, only Nome changes. Alterar keys on lProdutoGrupo.Empresa and
            ' Codigo, which this branch does not set, so they are whatever LocalizarCodigo left in
            ' the shared object.
            If lProdutoGrupo.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lDvAuxiliar(pI)("Codigo")) Then
                lProdutoGrupo.Nome = lDvAuxiliar(pI)("Nome").ToString
                IncluiProdutoGrupo = lProdutoGrupo.Alterar(lProdutoGrupo.Empresa, lProdutoGrupo.Codigo)
            Else
                ' A new group starts with empty CST and CFOP codes and zero PIS/COFINS rates.
                ' IncluiMovimentoCupomFiscalItem copies these values to the items of the group.
                lProdutoGrupo.Empresa = gFuncoesDiversas.gEmpresaAzure
                lProdutoGrupo.Codigo = lDvAuxiliar(pI)("Codigo")
                lProdutoGrupo.Nome = lDvAuxiliar(pI)("Nome").ToString
                lProdutoGrupo.CstEntrada = ""
                lProdutoGrupo.CfopEntrada = ""
                lProdutoGrupo.CstSaida = ""
                lProdutoGrupo.CfopSaida = ""
                lProdutoGrupo.CstCofinsEntrada = ""
                lProdutoGrupo.CstPisEntrada = ""
                lProdutoGrupo.CstCofinsSaida = ""
                lProdutoGrupo.CstPisSaida = ""
                lProdutoGrupo.AliquotaCofins = 0
                lProdutoGrupo.AliquotaPis = 0
                IncluiProdutoGrupo = lProdutoGrupo.Incluir
            End If
        Catch ex As Exception
            MostraErro("IncluiProdutoGrupo", "pI=" & pI.ToString)
        End Try
    End Function

    Private Function IncluiMovimentoReducaoZ(ByVal pI As Integer) As Boolean
        IncluiMovimentoReducaoZ = False
        Try
            ' Copies each Reducao Z column straight into lMovimentoReducaoZ. Only the two
            ' observations go through ToString; a NULL in any other column cannot be converted, so
            ' the row ends in the Catch and is reported by MostraErro.
            With lDvReducaoZ.Item(pI)
                lMovimentoReducaoZ.Empresa = gFuncoesDiversas.gEmpresaAzure
                lMovimentoReducaoZ.Data = .Item("Data")
                lMovimentoReducaoZ.Numero = .Item("Numero")
                lMovimentoReducaoZ.ECFNumero = .Item("ECF Numero")
                lMovimentoReducaoZ.ContagemOperacaoInicial = .Item("Contagem de Operacao Inicial")
                lMovimentoReducaoZ.ContagemOperacaoFinal = .Item("Contagem de Operacao Final")
                lMovimentoReducaoZ.TotalizadorGeralFinal = .Item("Totalizador Geral Final")
                lMovimentoReducaoZ.TotalizadorGeralInicial = .Item("Totalizador Geral Inicial")
                lMovimentoReducaoZ.CancelamentoItem = .Item("Cancelamento de Item")
                lMovimentoReducaoZ.ValorContabil = .Item("Valor Contabil")
                lMovimentoReducaoZ.Isentas = .Item("Isentas")
                lMovimentoReducaoZ.SubstituicaoTributaria = .Item("Substituicao Tributaria")
                lMovimentoReducaoZ.ICMS17 = .Item("ICMS 17")
                lMovimentoReducaoZ.ContadorReducoesZ = .Item("Contador de Reducoes Z")
                lMovimentoReducaoZ.Observacao1 = .Item("Observacao 1").ToString
                lMovimentoReducaoZ.Observacao2 = .Item("Observacao 2").ToString
                lMovimentoReducaoZ.ICMS12 = .Item("ICMS 12")
                lMovimentoReducaoZ.ContagemReinicioOperacao = .Item("Contagem de Reinicio de Operacao")
                lMovimentoReducaoZ.Desconto = .Item("Desconto")
                lMovimentoReducaoZ.Acrescimo = .Item("Acrescimo")
                lMovimentoReducaoZ.NaoIncidencia = .Item("Nao Incidencia")
                lMovimentoReducaoZ.ICMS3 = .Item("ICMS 3")
                lMovimentoReducaoZ.ICMS7 = .Item("ICMS 7")
                lMovimentoReducaoZ.ICMS25 = .Item("ICMS 25")
                lMovimentoReducaoZ.ICMS13 = .Item("ICMS 13")
                lMovimentoReducaoZ.ICMS19 = .Item("ICMS 19")
            End With
            IncluiMovimentoReducaoZ = lMovimentoReducaoZ.Incluir
        Catch ex As Exception
            MostraErro("IncluiMovimentoReducaoZ", "pI=" & pI.ToString)
        End Try
    End Function

    Private Function IncluiMovimentoCupomFiscalCabecalho(ByVal pI As Integer) As Boolean
        ' The result starts as True so that a row skipped as a repeated cupom counts as done, and
        ' LoopInclui shows no error for it.
        IncluiMovimentoCupomFiscalCabecalho = True
        Try
            With lDvCupomFiscal.Item(pI)
                ' As outras linhas (ítens) do mesmo cupom repetem o cabeçalho.
                If pI > 0 AndAlso .Item("Data") = lDvCupomFiscal(pI - 1)("Data") AndAlso .Item("Codigo da Ecf") = lDvCupomFiscal(pI - 1)("Codigo da Ecf") _
                    AndAlso .Item("Numero do Cupom") = lDvCupomFiscal(pI - 1)("Numero do Cupom") Then Return True
                ' With the read ordered by date, ECF and cupom, only the first row of each cupom
                ' reaches this point. For example, rows (ECF 1, cupom 500), (1, 500) and (1, 501)
                ' on one date write headers for rows 0 and 2 only.
                lMovimentoCupomFiscalCabecalho.Empresa = gFuncoesDiversas.gEmpresaAzure
                lMovimentoCupomFiscalCabecalho.CodigoECF = .Item("Codigo da Ecf")
                lMovimentoCupomFiscalCabecalho.NumeroCupom = .Item("Numero do Cupom")
                lMovimentoCupomFiscalCabecalho.Data = .Item("Data")
                ' A null cupom date falls back to the movement date of the row.
                lMovimentoCupomFiscalCabecalho.DataCupom = If(IsDBNull(.Item("Data do Cupom")), .Item("Data"), .Item("Data do Cupom"))
                ' A hora pode vir como TimeSpan (time) ou Date (datetime).
                lMovimentoCupomFiscalCabecalho.Hora = If(IsDBNull(.Item("Hora")), Nothing, CDate(.Item("Hora").ToString))
                lMovimentoCupomFiscalCabecalho.Periodo = .Item("Periodo").ToString
                lMovimentoCupomFiscalCabecalho.TipoMovimento = .Item("Tipo do Movimento").ToString
                lMovimentoCupomFiscalCabecalho.CodigoCliente = .Item("Codigo do Cliente")
                lMovimentoCupomFiscalCabecalho.CodigoConveniado = .Item("Codigo do Conveniado")
                lMovimentoCupomFiscalCabecalho.FormaPagamento = .Item("Forma de Pagamento")
                lMovimentoCupomFiscalCabecalho.ValorRecebido = .Item("Valor Recebido")
                lMovimentoCupomFiscalCabecalho.NumeroCheque = .Item("Numero do Cheque").ToString
                lMovimentoCupomFiscalCabecalho.CupomCancelado = CBool(.Item("Cupom Cancelado"))
                lMovimentoCupomFiscalCabecalho.CodigoUsuario = .Item("Operador")
                lMovimentoCupomFiscalCabecalho.ValorDesconto = .Item("Valor do Desconto")
                lMovimentoCupomFiscalCabecalho.Nome = .Item("Nome").ToString
                lMovimentoCupomFiscalCabecalho.CpfCnpj = .Item("CPF CNPJ").ToString
            End With
            IncluiMovimentoCupomFiscalCabecalho = lMovimentoCupomFiscalCabecalho.Incluir
        Catch ex As Exception
            ' The Catch sets False itself because the function started as True.
            IncluiMovimentoCupomFiscalCabecalho = False
            MostraErro("IncluiMovimentoCupomFiscalCabecalho", "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' A unidade vem do Produto do Azure; CST, CFOP e PIS/COFINS (de saída) do ProdutoGrupo do produto.
    ''' </summary>
    Private Function IncluiMovimentoCupomFiscalItem(ByVal pI As Integer) As Boolean
        IncluiMovimentoCupomFiscalItem = False
        Try
            With lDvCupomFiscal.Item(pI)
                lMovimentoCupomFiscalItem.Empresa = gFuncoesDiversas.gEmpresaAzure
                lMovimentoCupomFiscalItem.CodigoECF = .Item("Codigo da Ecf")
                lMovimentoCupomFiscalItem.NumeroCupom = .Item("Numero do Cupom")
                lMovimentoCupomFiscalItem.Data = .Item("Data")
                lMovimentoCupomFiscalItem.Ordem = .Item("Ordem")
                lMovimentoCupomFiscalItem.CodigoProduto = .Item("Codigo do Produto")
                lMovimentoCupomFiscalItem.ValorUnitario = .Item("Valor Unitario")
                lMovimentoCupomFiscalItem.Quantidade = .Item("Quantidade")
                lMovimentoCupomFiscalItem.ValorTotal = .Item("Valor Total")
                lMovimentoCupomFiscalItem.ItemCancelado = CBool(.Item("Item Cancelado"))
                lMovimentoCupomFiscalItem.ValorDesconto = .Item("Valor do Desconto")
                lMovimentoCupomFiscalItem.ValorAcrescimo = .Item("Valor do Acrescimo")
                lMovimentoCupomFiscalItem.DescontoEmbutido = CBool(.Item("Desconto Embutido"))
                lMovimentoCupomFiscalItem.Periodo = .Item("Periodo")
                lMovimentoCupomFiscalItem.TipoCombustivel = .Item("Tipo de Combustivel").ToString
                lMovimentoCupomFiscalItem.CodigoAliquota = .Item("Codigo da Aliquota")
                lMovimentoCupomFiscalItem.CodigoGrupo = .Item("Codigo do Grupo")
                lMovimentoCupomFiscalItem.AliquotaICMS = Coluna(lDvCupomFiscal, pI, "Aliquota ICMS", 0)
            End With
            ' lProduto and lProdutoGrupo are shared objects, and each lookup here overwrites what
            ' they held. A product not found in Azure leaves the unit empty.
            lMovimentoCupomFiscalItem.UnidadeMedida = If(lProduto.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lMovimentoCupomFiscalItem.CodigoProduto), lProduto.Unidade, "")
            If lProdutoGrupo.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lMovimentoCupomFiscalItem.CodigoGrupo) Then
                ' Val turns the group's CST text into a number: "060" gives 60, and an empty CST
                ' gives 0.
                lMovimentoCupomFiscalItem.CstICMS = Val(lProdutoGrupo.CstSaida)
                lMovimentoCupomFiscalItem.CFOP = lProdutoGrupo.CfopSaida
                lMovimentoCupomFiscalItem.CstPIS = lProdutoGrupo.CstPisSaida
                lMovimentoCupomFiscalItem.CstCOFINS = lProdutoGrupo.CstCofinsSaida
                lMovimentoCupomFiscalItem.AliquotaPIS = lProdutoGrupo.AliquotaPis
                lMovimentoCupomFiscalItem.AliquotaCOFINS = lProdutoGrupo.AliquotaCofins
            Else
                ' An item whose group is not in Azure gets zero CST and rates and an empty CFOP,
                ' so its PIS and COFINS values come out as 0.
                lMovimentoCupomFiscalItem.CstICMS = 0
                lMovimentoCupomFiscalItem.CFOP = ""
                lMovimentoCupomFiscalItem.CstPIS = ""
                lMovimentoCupomFiscalItem.CstCOFINS = ""
                lMovimentoCupomFiscalItem.AliquotaPIS = 0
                lMovimentoCupomFiscalItem.AliquotaCOFINS = 0
            End If
            With lMovimentoCupomFiscalItem
                ' PIS and COFINS are charged on total minus discount plus increase, rounded to
                ' cents. For example, total 200, discount 20, increase 5 and a PIS rate of 1.65
                ' give 185 × 1.65 / 100 = 3.0525, stored as 3.05.
                .ValorPIS = Math.Round((.ValorTotal - .ValorDesconto + .ValorAcrescimo) * .AliquotaPIS / 100, 2)
                .ValorCOFINS = Math.Round((.ValorTotal - .ValorDesconto + .ValorAcrescimo) * .AliquotaCOFINS / 100, 2)
            End With
            IncluiMovimentoCupomFiscalItem = lMovimentoCupomFiscalItem.Incluir
        Catch ex As Exception
            MostraErro("IncluiMovimentoCupomFiscalItem", "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Lê de lDvEntradaCab os nomes (aliases) que SgpImportaNFeSaidaItem seleciona. O PostgreSQL não
    ''' traz a ordem do ítem: vale pOrdem, a numeração que o laço faz por documento.
    ''' </summary>
    Private Function IncluiMovimentoNotaFiscalItem(ByVal pI As Integer, ByVal pSeExisteAltera As Boolean, ByVal pOrdem As Integer) As Boolean
        Dim lExiste As Boolean = False

        IncluiMovimentoNotaFiscalItem = False
        Try
            ' The row is read by column name. Every caller's query must therefore expose Data da
            ' Emissao, Modelo, Serie, Numero do Documento, Codigo do Fornecedor, CFOP, Codigo do
            ' Produto, Preco de Custo, Quantidade, Total do Custo, Valor do Desconto, CST, Base de
            ' Calculo ICMS, Aliquota ICMS, ICMS, Entrada, Saida, Cancelada and Data da Entrada.
            With lMovimentoNotaFiscalItem
                .Empresa = gFuncoesDiversas.gEmpresaAzure
                .DataEmissao = lDvEntradaCab(pI)("Data da Emissao")
                ' Format(Val(...), "00") pads the model to two digits, so 2 or "2" becomes "02"
                ' and 55 stays "55". The header uses the same form, so the keys of items and
                ' headers match.
                .CodigoModelo = Format(Val(lDvEntradaCab(pI)("Modelo")), "00")
                .Serie = lDvEntradaCab(pI)("Serie").ToString
                .Numero = lDvEntradaCab(pI)("Numero do Documento").ToString
                .CodigoParticipante = lDvEntradaCab(pI)("Codigo do Fornecedor")
                ' Ordem comes from pOrdem on PostgreSQL, or when the read has no Ordem column, as
                ' with the fuel items. Otherwise it comes from the row and pOrdem is ignored.
                .Ordem = If(lEmpresa.TipoBD = "POSTGRESQL" OrElse Not lDvEntradaCab.Table.Columns.Contains("Ordem"), pOrdem, lDvEntradaCab(pI)("Ordem"))
                ' The lookup runs only when pSeExisteAltera is True. Every call here passes False,
                ' so lExiste stays False and Incluir is used.
                If pSeExisteAltera Then lExiste = .LocalizarCodigo(.Empresa, .DataEmissao, .CodigoModelo, .Serie, .Numero, .CodigoParticipante, .Ordem)
                .Entrada = CBool(lDvEntradaCab(pI)("Entrada"))
                .Saida = CBool(lDvEntradaCab(pI)("Saida"))
                .MovimentacaoFisica = True
                .CFOP = lDvEntradaCab(pI)("CFOP").ToString
                .CodigoNaturezaOperacao = ""
                .CodigoContaAnaliticaContabil = ""
                .CodigoProduto = lDvEntradaCab(pI)("Codigo do Produto")
                .ValorUnitario = lDvEntradaCab(pI)("Preco de Custo")
                .Quantidade = lDvEntradaCab(pI)("Quantidade")
                .ValorTotal = lDvEntradaCab(pI)("Total do Custo")
                .ValorDesconto = lDvEntradaCab(pI)("Valor do Desconto")
                ' Val on the CST text yields the number, so "060" becomes 60.
                .CSTICMS = Val(lDvEntradaCab(pI)("CST").ToString)
                .ValorBCICMS = lDvEntradaCab(pI)("Base de Calculo ICMS")
                .AliquotaICMS = lDvEntradaCab(pI)("Aliquota ICMS")
                .ValorICMS = lDvEntradaCab(pI)("ICMS")
                ' ST, IPI, PIS and COFINS are not read from any source here and are written as
                ' zero or empty.
                .ValorBCICMSST = 0
                .AliquotaICMSST = 0
                .ValorICMSST = 0
                .ApuracaoIPIMensal = False
                .CodigoEnquadramentoIPI = ""
                .CSTIPI = ""
                .ValorBCIPI = 0
                .AliquotaIPI = 0
                .ValorIPI = 0
                .CSTPIS = 0
                .ValorBCPIS = 0
                .AliquotaPIS = 0
                .QuantidadeBCPIS = 0
                .ValorAliquotaPIS = 0
                .ValorPIS = 0
                .CSTCOFINS = 0
                .ValorBCCOFINS = 0
                .AliquotaCOFINS = 0
                .QuantidadeBCCOFINS = 0
                .ValorAliquotaCOFINS = 0
                .ValorCOFINS = 0
                ' Tank is 0 when the read has no such column. That 0 is what separates product
                ' items from fuel items in the Azure deletions.
                .NumeroTanque = Coluna(lDvEntradaCab, pI, "Numero do Tanque", 0)
                .Cancelada = CBool(lDvEntradaCab(pI)("Cancelada"))
                .ValorNaoTributadoReducaoBCICMS = 0
                .DataEntrada = lDvEntradaCab(pI)("Data da Entrada")

                If lExiste Then
                    IncluiMovimentoNotaFiscalItem = .Alterar(.Empresa, .DataEmissao, .CodigoModelo, .Serie, .Numero, .CodigoParticipante, .Ordem)
                Else
                    IncluiMovimentoNotaFiscalItem = .Incluir
                End If
            End With
        Catch ex As Exception
            MostraErro("IncluiMovimentoNotaFiscalItem", "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Ítens sem ordem no SGP: numerados de 1 em diante em cada documento, como o PostgreSQL em
    ''' SgpImportaNFeSaidaItem.
    ''' </summary>
    Private Sub IncluiItensPorDocumento(ByVal pNome As String)
        Dim lDocumento As String = ""
        Dim lOrdem As Integer = 0

        ' The lambda captures lDocumento and lOrdem, so the count carries over from row to row and
        ' restarts at 1 whenever the document number differs from the previous row's. For example,
        ' numbers 10, 10, 11 get orders 1, 2, 1. This only numbers correctly when the read keeps
        ' each document's rows together.
        LoopInclui(lDvEntradaCab, pNome, "Numero do Documento", Function(i)
                                                                    If lDvEntradaCab(i)("Numero do Documento").ToString <> lDocumento Then
                                                                        lDocumento = lDvEntradaCab(i)("Numero do Documento").ToString
                                                                        lOrdem = 0
                                                                    End If
                                                                    lOrdem += 1
                                                                    Return IncluiMovimentoNotaFiscalItem(i, False, lOrdem)
                                                                End Function)
    End Sub

    ''' <summary>
    ''' Lê de lDvEntradaCab os mesmos nomes que IncluiMovimentoNotaFiscalItem; as colunas que só algumas
    ''' origens têm (valores, chave, combustível, inutilizada) ficam zeradas quando faltam.
    ''' </summary>
    Private Function IncluiMovimentoNotaFiscalCabecalho(ByVal pI As Integer) As Boolean
        IncluiMovimentoNotaFiscalCabecalho = False
        Try
            With lMovimentoNotaFiscalCabecalho
                .Empresa = gFuncoesDiversas.gEmpresaAzure
                .Entrada = CBool(lDvEntradaCab(pI)("Entrada"))
                .Saida = CBool(lDvEntradaCab(pI)("Saida"))
                ' EmissaoPropria is True exactly for outgoing notes.
                .EmissaoPropria = .Saida
                .CodigoParticipante = lDvEntradaCab(pI)("Codigo do Fornecedor")
                .CodigoModelo = Format(Val(lDvEntradaCab(pI)("Modelo")), "00")
                .Cancelada = CBool(lDvEntradaCab(pI)("Cancelada"))
                ' Inutilizada exists only in the inutilised-range read; for every other read,
                ' Coluna gives False. A row flagged both cancelled and inutilised gets situation
                ' 2, because Cancelada is tested first.
                .Inutilizada = CBool(Coluna(lDvEntradaCab, pI, "Inutilizada", False))
                ' Situação do documento no SPED: 02 cancelado, 05 inutilizado, 00 regular.
                .CodigoSituacao = If(.Cancelada, 2, If(.Inutilizada, 5, 0))
                .Serie = lDvEntradaCab(pI)("Serie").ToString
                .Numero = lDvEntradaCab(pI)("Numero do Documento").ToString
                ' Only the SQL Server outgoing read and the product entry reads carry the key; a
                ' missing column or a NULL gives an empty key.
                .ChaveNFe = Coluna(lDvEntradaCab, pI, "Chave da NFe", "").ToString
                .DataEmissao = lDvEntradaCab(pI)("Data da Emissao")
                .DataEntradaOuSaida = lDvEntradaCab(pI)("Data da Entrada")
                .ValorTotal = lDvEntradaCab(pI)("Valor Total")
                .FormaPagamento = ""
                .ValorDesconto = Coluna(lDvEntradaCab, pI, "Valor Desconto", 0)
                .ValorAbatimentoNaoTributado = 0
                ' When the read has no product value, as with fuel and outgoing notes, the total
                ' is used instead.
                .ValorProdutos = Coluna(lDvEntradaCab, pI, "Valor Produtos", .ValorTotal)
                .TipoFrete = ""
                .ValorFrete = Coluna(lDvEntradaCab, pI, "Valor Frete", 0)
                .ValorSeguro = Coluna(lDvEntradaCab, pI, "Valor Seguro", 0)
                .ValorOutrasDespesas = Coluna(lDvEntradaCab, pI, "Valor Outras Despesas", 0)
                .ValorBcIcms = Coluna(lDvEntradaCab, pI, "Valor BC ICMS", 0)
                .ValorIcms = Coluna(lDvEntradaCab, pI, "Valor ICMS", 0)
                .ValorBcIcmsSt = Coluna(lDvEntradaCab, pI, "Valor BC ICMS ST", 0)
                .ValorIcmsSt = Coluna(lDvEntradaCab, pI, "Valor ICMS ST", 0)
                .ValorIPI = Coluna(lDvEntradaCab, pI, "Valor IPI", 0)
                .ValorPIS = 0
                .ValorCofins = 0
                .ValorPisSt = 0
                .ValorCofinsSt = 0
                ' Combustivel is present only in the fuel entry read. All other headers are stored
                ' as non-fuel, which the Combustivel filter of the product entry deletion relies
                ' on.
                .Combustivel = CBool(Coluna(lDvEntradaCab, pI, "Combustivel", False))
                ' The utility letter comes from the CASE in ENTRADA_PRODUTO_CABECALHO and is empty
                ' for other reads. IncluiMovimentoNotaFiscalAguaEnergia copies it as TipoProduto.
                .AguaEnergiaGasTelefone = Coluna(lDvEntradaCab, pI, "Agua Energia Gas Telefone", "").ToString
                .IncidePisCofins = False
                ' Headers are always inserted, never altered. A repeat run without deleting
                ' therefore depends on how Incluir treats an existing key.
                IncluiMovimentoNotaFiscalCabecalho = .Incluir
            End With
        Catch ex As Exception
            MostraErro("IncluiMovimentoNotaFiscalCabecalho", "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' O complemento de água/energia/comunicação do cabeçalho que IncluiMovimentoNotaFiscalCabecalho
    ''' acabou de gravar (altera o que já existe).
    ''' </summary>
    Private Function IncluiMovimentoNotaFiscalAguaEnergia(ByVal pI As Integer) As Boolean
        IncluiMovimentoNotaFiscalAguaEnergia = False
        Try
            With lMovimentoNotaFiscalAguaEnergia
                ' The lookup uses the key just set on lMovimentoNotaFiscalCabecalho and runs
                ' before the fields are filled. Anything it may load into the shared object is
                ' replaced by the values below.
                Dim lExiste As Boolean = .LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lMovimentoNotaFiscalCabecalho.DataEmissao, lMovimentoNotaFiscalCabecalho.CodigoModelo, _
                                                           lMovimentoNotaFiscalCabecalho.Serie, lMovimentoNotaFiscalCabecalho.Numero, lMovimentoNotaFiscalCabecalho.CodigoParticipante)
                .Empresa = gFuncoesDiversas.gEmpresaAzure
                .DataEmissao = lMovimentoNotaFiscalCabecalho.DataEmissao
                .CodigoModelo = lMovimentoNotaFiscalCabecalho.CodigoModelo
                .Serie = lMovimentoNotaFiscalCabecalho.Serie
                .Numero = lMovimentoNotaFiscalCabecalho.Numero
                .CodigoParticipante = lMovimentoNotaFiscalCabecalho.CodigoParticipante
                .TipoProduto = lMovimentoNotaFiscalCabecalho.AguaEnergiaGasTelefone
                ' These three columns come only from ENTRADA_PRODUTO_CABECALHO, so this method
                ' works only on views read through that select.
                .CodigoConsumo = lDvEntradaCab(pI)("Codigo de Consumo").ToString
                .TipoLigacaoEnergia = lDvEntradaCab(pI)("Tipo de Ligacao da Energia").ToString
                .CodigoGrupoTensaoEnergia = lDvEntradaCab(pI)("Codigo Grupo Tensao da Energia").ToString
                If lExiste Then
                    IncluiMovimentoNotaFiscalAguaEnergia = .Alterar(.Empresa, .DataEmissao, .CodigoModelo, .Serie, .Numero, .CodigoParticipante)
                Else
                    IncluiMovimentoNotaFiscalAguaEnergia = .Incluir
                End If
            End With
        Catch ex As Exception
            MostraErro("IncluiMovimentoNotaFiscalAguaEnergia", "pI=" & pI.ToString)
        End Try
    End Function

    Private Function IncluiProdutoInventario(ByVal pI As Integer) As Boolean
        IncluiProdutoInventario = False
        Try
            lProdutoInventario.Empresa = gFuncoesDiversas.gEmpresaAzure
            ' The date is the run's inventory date, not a column of the row. It matches the Data
            ' filter used by SgpImportaInventarioContabil.
            lProdutoInventario.Data = lDataInventario
            lProdutoInventario.Codigo = lDvAuxiliar(pI)("Codigo do Produto")
            lProdutoInventario.Quantidade = lDvAuxiliar(pI)("Quantidade")
            lProdutoInventario.PrecoCusto = lDvAuxiliar(pI)("Preco de Custo")
            lProdutoInventario.PrecoVenda = lDvAuxiliar(pI)("Preco de Venda")
            lProdutoInventario.Unidade = lDvAuxiliar(pI)("Unidade").ToString
            IncluiProdutoInventario = lProdutoInventario.Incluir
        Catch ex As Exception
            MostraErro("IncluiProdutoInventario", "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' EntradaCombustivel e MedicaoCombustivel têm as mesmas colunas (por dia e tanque).
    ''' </summary>
    Private Function IncluiCombustivelTanque(ByVal pCombustivel As Object, ByVal pI As Integer) As Boolean
        IncluiCombustivelTanque = False
        Try
            ' pCombustivel is typed Object, so these member accesses are resolved at run time. Any
            ' object with Empresa, Data, CodigoTanque, TipoCombustivel, Quantidade and Incluir
            ' works, and a missing member throws into the Catch.
            pCombustivel.Empresa = gFuncoesDiversas.gEmpresaAzure
            ' The explicit conversions give the types the properties expect: Date for the day,
            ' Short for the tank and Decimal for the quantity.
            pCombustivel.Data = CDate(lDvAuxiliar(pI)("Data"))
            pCombustivel.CodigoTanque = CShort(lDvAuxiliar(pI)("Codigo do Tanque"))
            pCombustivel.TipoCombustivel = lDvAuxiliar(pI)("Tipo de Combustivel").ToString
            pCombustivel.Quantidade = CDec(lDvAuxiliar(pI)("Quantidade"))
            IncluiCombustivelTanque = pCombustivel.Incluir
        Catch ex As Exception
            MostraErro("IncluiCombustivelTanque", "pI=" & pI.ToString)
        End Try
    End Function

    ''' <summary>
    ''' A saída do bico no LMC inclui a aferição: a venda é o resto (VerificaConsistenciaDados compara
    ''' Venda + Afericao com [Quantidade da Saida]).
    ''' </summary>
    Private Function IncluiMovimentoBico(ByVal pI As Integer) As Boolean
        IncluiMovimentoBico = False
        Try
            lMovimentoBico.Empresa = gFuncoesDiversas.gEmpresaAzure
            lMovimentoBico.Data = lDvAuxiliar(pI)("Data")
            lMovimentoBico.CodigoBico = lDvAuxiliar(pI)("Codigo do Bico")
            ' The intervention number is not read from the source and is stored as 0.
            lMovimentoBico.NumeroIntervencao = 0
            lMovimentoBico.TipoCombustivel = lDvAuxiliar(pI)("Tipo de Combustivel").ToString.Trim
            lMovimentoBico.CodigoProduto = lDvAuxiliar(pI)("Codigo do Produto")
            lMovimentoBico.CodigoTanque = lDvAuxiliar(pI)("Codigo do Tanque")
            lMovimentoBico.LeituraInicial = lDvAuxiliar(pI)("Abertura")
            lMovimentoBico.LeituraFinal = lDvAuxiliar(pI)("Encerrante")
            lMovimentoBico.Afericao = lDvAuxiliar(pI)("Afericao")
            ' Sale is output minus calibration. An output of 1000 with 20 calibrated gives a sale
            ' of 980, so Venda + Afericao equals the source output again.
            lMovimentoBico.Venda = lDvAuxiliar(pI)("Quantidade da Saida") - lDvAuxiliar(pI)("Afericao")
            IncluiMovimentoBico = lMovimentoBico.Incluir
        Catch ex As Exception
            MostraErro("IncluiMovimentoBico", "pI=" & pI.ToString)
        End Try
    End Function

    Private Function IncluiMovimentoNfeCupom(ByVal pI As Integer) As Boolean
        IncluiMovimentoNfeCupom = False
        Try
            With lDvMovimentoNFeCupom.Item(pI)
                lMovimentoNfeCupom.Empresa = gFuncoesDiversas.gEmpresaAzure
                lMovimentoNfeCupom.DataEmissao = .Item("Data")
                ' The model is fixed at 55, and the link is stored as an outgoing document,
                ' whatever the source row holds.
                lMovimentoNfeCupom.CodigoModelo = "55"
                lMovimentoNfeCupom.Serie = .Item("Serie").ToString
                lMovimentoNfeCupom.Numero = .Item("Numero").ToString
                lMovimentoNfeCupom.Entrada = False
                lMovimentoNfeCupom.Saida = True
                lMovimentoNfeCupom.CodigoECF = .Item("Codigo da Ecf")
                lMovimentoNfeCupom.NumeroCupom = .Item("Numero do Cupom")
                lMovimentoNfeCupom.DataCupom = .Item("Data do Cupom")
                lMovimentoNfeCupom.CupomNominal = CBool(.Item("Cupom Nominal"))
                lMovimentoNfeCupom.ValorTotal = .Item("Valor Total")
            End With
            IncluiMovimentoNfeCupom = lMovimentoNfeCupom.Incluir
        Catch ex As Exception
            MostraErro("IncluiMovimentoNfeCupom", "pI=" & pI.ToString)
        End Try
    End Function

#End Region

#Region "Funções"

    ''' <summary>
    ''' O laço dos SgpImporta*: mostra o andamento em lblMensagem e avisa das linhas que pInclui não
    ''' gravou, seguindo com as outras.
    ''' </summary>
    Private Sub LoopInclui(ByVal pDv As DataView, ByVal pNome As String, ByVal pCampo As String, ByVal pInclui As Func(Of Integer, Boolean))
        Dim lI As Integer

        ' Rows are processed by index from 0 to Count - 1. pInclui receives the same index and
        ' reads its own view, so pDv must be the view that pInclui reads. An empty view shows
        ' nothing and is just disposed.
        For lI = 0 To pDv.Count - 1
            lblMensagem.Text = "Aguarde... Importando " & pNome & " ( " & (lI + 1).ToString & " de " & pDv.Count.ToString & " )"
            ' DoEvents lets the label repaint and the form respond between rows, since the whole
            ' loop runs on the UI thread.
            Application.DoEvents()

            If Not pInclui(lI) Then
                ' The failing row is named by its pCampo column, for example Numero do
                ' Documento=123, and the loop continues with the next row.
                MessageBox.Show("Não foi possível incluir " & pNome & " " & pCampo & "=" & pDv(lI)(pCampo).ToString, "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Next
        ' The view is disposed at the end, so the field that held it must be read again before any
        ' further use; each SgpImporta* reads it anew.
        pDv.Dispose()
    End Sub

    ''' <summary>
    ''' Como nos SgpImporta* existentes: conta os registros de pTabela no Azure que atendem a pCondicao
    ''' (valores em @p0, @p1...) e, se o usuário confirmar (o padrão é Não), exclui-os antes de importar.
    ''' </summary>
    Private Sub PerguntaExclusaoAzure(ByVal pTabela As String, ByVal pCondicao As String, ByVal ParamArray pValores() As Object)
        ' The values bind to @p0, @p1, ... by position. For example, PERIODO_AZURE with company,
        ' start and end gives @p0 = company, @p1 = start and @p2 = end. ExecuteScalar's result is
        ' converted to Integer.
        Dim lQuantidade As Integer = ComandoAzure("SELECT COUNT(1) FROM " & pTabela & " WHERE " & pCondicao, pValores).ExecuteScalar
        Dim lTotalExclusao As Integer

        If lQuantidade > 0 Then
            If MessageBox.Show("Existe " & lQuantidade & " registro(s) na tabela " & pTabela & "!" & vbNewLine & "Deseja Excluí-los antes de importar?", "Exclusão de " & pTabela & "!", _
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                ' The DELETE uses exactly the same condition and values as the count.
                lTotalExclusao = ComandoAzure("DELETE FROM " & pTabela & " WHERE " & pCondicao, pValores).ExecuteNonQuery
                If lTotalExclusao > 0 Then
                    MessageBox.Show("Foi excluído " & lTotalExclusao & " registro(s) da tabela " & pTabela & "!", "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    ' Zero deleted after a positive count is reported as an error, but nothing is
                    ' thrown. The import goes on and inserts next to the rows that were kept.
                    MessageBox.Show("Não foi possível excluir os " & lQuantidade & " registro(s) da tabela " & pTabela & "!", "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If
    End Sub

    Private Function ComandoAzure(ByVal pSQL As String, ByVal pValores() As Object) As SqlClient.SqlCommand
        Dim lI As Integer

        ' The SQL is also kept in lSbSQL, so MostraErro can log the last statement sent.
        lSbSQL.Clear()
        lSbSQL.Append(pSQL)
        ' The command is built on the shared Azure connection and never opens it, so callers must
        ' run between AbreConexao and FechaConexao. Each parameter is named @p plus the value's
        ' index, matching the placeholders in the SQL.
        ComandoAzure = New SqlClient.SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
        For lI = 0 To pValores.Length - 1
            ComandoAzure.Parameters.AddWithValue("@p" & lI, pValores(lI))
        Next
    End Function

    Private Function ConsultaAzure(ByVal pSQL As String, ByVal ParamArray pValores() As Object) As DataView
        Dim lDs As New DataSet

        ' The adapter fills a new DataSet, and the default view of its first table is returned;
        ' callers index its rows and columns by name.
        Call New SqlClient.SqlDataAdapter(ComandoAzure(pSQL, pValores)).Fill(lDs)
        Return lDs.Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' Lê o BD do cliente com os valores em parâmetros: "?" no SQL Server (OLE DB, conexão aberta por
    ''' lConexaoSgp) e @p0, @p1... no PostgreSQL (lConexaoPostgre).
    ''' </summary>
    Private Function ConsultaSgp(ByVal pSQL As String, ByVal ParamArray pValores() As Object) As DataView
        Dim lDs As New DataSet
        Dim lI As Integer

        ' As in ComandoAzure, the statement is kept in lSbSQL for the error log.
        lSbSQL.Clear()
        lSbSQL.Append(pSQL)
        If lEmpresa.TipoBD = "POSTGRESQL" Then
            Dim lCmdPostgre As New Npgsql.NpgsqlCommand(pSQL, gBdFuncoesDiversas.gConnPostgre)
            For lI = 0 To pValores.Length - 1
                ' Npgsql names are given without the @ (p0, p1, ...), and they match the @p0, @p1
                ' placeholders in the PostgreSQL texts.
                lCmdPostgre.Parameters.AddWithValue("p" & lI, pValores(lI))
            Next
            Call New Npgsql.NpgsqlDataAdapter(lCmdPostgre).Fill(lDs)
        Else
            Dim lCmdSgp As New OleDb.OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgp)
            For lI = 0 To pValores.Length - 1
                ' OLE DB parameters are positional: each ? takes the next value in the order
                ' given, whatever name is passed. The values must follow the order of the ? marks
                ' in pSQL.
                lCmdSgp.Parameters.AddWithValue("?", pValores(lI))
            Next
            Call New OleDb.OleDbDataAdapter(lCmdSgp).Fill(lDs)
        End If
        Return lDs.Tables(0).DefaultView
    End Function

    ''' <summary>
    ''' txtParcial (N.COO Parcial): condição em SQL digitada pelo usuário, acrescentada às leituras dos cupons.
    ''' </summary>
    Private Function CondicaoParcial() As String
        ' Empty text adds nothing. Otherwise the text is wrapped as " AND <condition> ", so it can
        ' follow any WHERE clause, as in PERIODO_AZURE & CondicaoParcial().
        Return If(txtParcial.Text <> "", " AND " & txtParcial.Text & " ", "")
    End Function

    ''' <summary>
    ''' O valor de pColuna na linha pI, ou pPadrao quando a leitura não tem a coluna ou ela é nula.
    ''' </summary>
    Private Function Coluna(ByVal pDv As DataView, ByVal pI As Integer, ByVal pColuna As String, ByVal pPadrao As Object) As Object
        ' The column is checked first, then NULL. For example, Coluna(v, 0, "Valor Frete", 0)
        ' returns 0 for a read without that column and for a NULL value, and the stored value
        ' otherwise.
        If Not pDv.Table.Columns.Contains(pColuna) OrElse IsDBNull(pDv(pI)(pColuna)) Then Return pPadrao
        Return pDv(pI)(pColuna)
    End Function

    Private Sub MostraErro(ByVal pRotina As String, Optional ByVal pDetalhe As String = Nothing)
        ' Err.Description holds the message of the exception caught by the calling Catch. The log
        ' detail is pDetalhe when given, such as the row index pI=..., and otherwise the last SQL
        ' kept in lSbSQL.
        MessageBox.Show(Me.GetType.Name & "." & pRotina & " Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        gFuncoesDiversas.CriaLog(Me.GetType.Name & "." & pRotina & " Erro desconhecido.", Err.Description, If(pDetalhe, "lSbSQL=" & lSbSQL.ToString))
    End Sub

#End Region

End Class
