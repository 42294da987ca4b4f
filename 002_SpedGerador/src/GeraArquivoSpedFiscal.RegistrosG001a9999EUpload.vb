Imports System.IO
Imports BrabeRio

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

#Region "Campos do Inventario"

    ''' <summary>
    ''' Enter on the inventory checkbox moves focus to the inventory date box and is marked handled,
    ''' so the key is not processed further by the checkbox.
    ''' </summary>
    Private Sub chkbGeraInventario_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles chkbGeraInventario.KeyPress
        If Asc(e.KeyChar) = Keys.Enter Then
            Me.txtDataInventario.Focus()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The box holds the masked date only while it lacks focus; on entry the text is unmasked, and
    ''' LostFocus masks it again.
    ''' </summary>
    Private Sub txtDataInventario_GotFocus(sender As Object, e As System.EventArgs) Handles txtDataInventario.GotFocus
        txtDataInventario.Text = gFuncoesDiversas.DesmascaraData(txtDataInventario.Text)
        ' Selects the first four characters so that typing overwrites them instead of appending to
        ' the existing digits.
        txtDataInventario.Select(0, 4)
    End Sub

    ''' <summary>
    ''' Filters keystrokes in the inventory date box: Enter moves focus to btnOk, and any key whose
    ''' code is zero after ValidaInteiro is suppressed.
    ''' </summary>
    Private Sub txtDataInventario_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataInventario.KeyPress

        Dim lKeyAscii As Short = Asc(e.KeyChar)

        ' Enter is turned into code 0 before the integer check, so it moves focus to btnOk and is
        ' then swallowed rather than typed into the box.
        If lKeyAscii = Keys.Enter Then
            lKeyAscii = 0
            Me.btnOk.Focus()
        End If

        ' ValidaInteiro receives the key code; a code of 0 after this call is what marks the key
        ' as rejected on the next line.
        gFuncoesDiversas.ValidaInteiro(lKeyAscii)

        ' Setting Handled keeps a rejected key, or the zeroed Enter, out of the text box.
        If lKeyAscii = 0 Then e.Handled = True

    End Sub

    ''' <summary>
    ''' The typed date becomes lDataInventario, which blocks 0 and H read.
    ''' </summary>
    Private Sub txtDataInventario_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataInventario.LostFocus
        ' When the masked text is not a valid date, lDataInventario keeps whatever value it had
        ' before, so a bad entry does not clear an earlier good date.
        txtDataInventario.Text = gFuncoesDiversas.MascaraData(txtDataInventario.Text)
        If IsDate(txtDataInventario.Text) Then lDataInventario = CDate(txtDataInventario.Text)
    End Sub

#End Region

#Region "Consulta com Parametros"

    ''' <summary>
    ''' Fills a DataSet from pSQL with @Empresa, @EmpresaAgregada (78 for company 77, else the
    ''' company itself), @DataInicial, @DataFinal and the name/value pairs in pParametros. On error
    ''' the empty DataSet comes back and the error is logged.
    ''' </summary>
    Private Function MontaDSParametros(pSQL As String, pNomeTabela As String, ParamArray pParametros() As Object) As DataSet
        ' The DataSet is created before the Try so that a failure anywhere inside still returns
        ' this same empty DataSet; callers that read Tables(0) from it then throw inside their own
        ' Try, and their Catch logs that failure as well.
        Dim lDs As New DataSet
        Try
            ' Every query runs on the shared gConnAzure connection; the adapter's Fill below opens
            ' and closes it when it is not already open.
            Dim lCmd As New SqlClient.SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
            lCmd.Parameters.AddWithValue("@Empresa", gFuncoesDiversas.gEmpresaAzure)
            ' When the company is not 77, @EmpresaAgregada equals @Empresa, so the "Empresa =
            ' @Empresa OR Empresa = @EmpresaAgregada" filter used by every caller matches only
            ' that one company.
            lCmd.Parameters.AddWithValue("@EmpresaAgregada", If(gFuncoesDiversas.gEmpresaAzure = 77, CShort(78), gFuncoesDiversas.gEmpresaAzure))
            ' The period dates come straight from the form's text boxes; text that is not a date
            ' makes CDate throw, and the Catch then returns the empty DataSet.
            lCmd.Parameters.AddWithValue("@DataInicial", CDate(txtDataInicial.Text))
            lCmd.Parameters.AddWithValue("@DataFinal", CDate(txtDataFinal.Text))
            ' The extra arguments are read in name/value pairs. For example, ("@DataMedicao",
            ' date) has Length 2, so only index 0 runs; a trailing odd name without a value is
            ' skipped, and an empty array runs no iteration.
            For lIndice As Integer = 0 To pParametros.Length - 2 Step 2
                lCmd.Parameters.AddWithValue(pParametros(lIndice), pParametros(lIndice + 1))
            Next
            Dim lDataAdapter As New SqlClient.SqlDataAdapter(lCmd)
            ' The table is filled under pNomeTabela, but callers read it as Tables(0), since it is
            ' the only table in the new DataSet.
            lDataAdapter.Fill(lDs, pNomeTabela)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".MontaDSParametros Erro inesperado.", Err.Description, pSQL)
        End Try
        Return lDs
    End Function

#End Region

#Region "Bloco G"

    ''' <summary>
    ''' G001 opens block G and is counted both in the block total that G990 reports and in
    ''' lTotalG001, which the 9900 line for G001 reports.
    ''' </summary>
    Private Sub GeraRegistroG001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro G001"
            Application.DoEvents()
            lLinha.Clear()
            lLinha.Append("|G001|")
            ' Block G (CIAP) has no data in this file.
            lLinha.Append("1|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            ' Each writer increments its block total and its own record count only after WriteLine
            ' succeeds, so a failed line is counted in neither.
            lTotalBlocoG += 1
            lTotalG001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroG001 Erro ao gerar registro G001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' G990 closes block G with the block's line count including itself. With only G001 written
    ''' before it, the count is 1 before the increment here and 2 afterwards, so the line reads
    ''' |G990|2|.
    ''' </summary>
    Private Sub GeraRegistroG990()
        Try
            lLinha.Clear()
            lLinha.Append("|G990|")
            ' The increment comes before the append so that the closing line counts itself.
            lTotalBlocoG += 1
            lLinha.Append(lTotalBlocoG)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalG990 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroG990 Erro ao gerar registro G990.", Err.Description, "")
        End Try
    End Sub

#End Region

#Region "Bloco H"

    ''' <summary>
    ''' H001 opens block H. Like the other opening records, it also updates the status label and
    ''' pumps messages, so the form repaints during the long generation.
    ''' </summary>
    Private Sub GeraRegistroH001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro H001"
            Application.DoEvents()
            lLinha.Clear()
            lLinha.Append("|H001|")
            ' H005 is always written, so the block always has data.
            lLinha.Append("0|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBlocoH += 1
            lTotalH001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroH001 Erro ao gerar registro H001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Inventory total at lDataInventario (lValorTotalEstoque, zero without inventory), reason 01
    ''' (end of period).
    ''' </summary>
    Private Sub GeraRegistroH005()
        Try
            lLinha.Clear()
            lLinha.Append("|H005|")
            ' The inventory date is written as day, month and four-digit year with no separators.
            lLinha.Append(Format(lDataInventario, "ddMMyyyy"))
            lLinha.Append("|")
            ' The "#########0.00" format always gives at least one integer digit and exactly two
            ' decimals, with no group separators, so a zero total prints as 0.00.
            lLinha.Append(Format(lValorTotalEstoque, "#########0.00"))
            lLinha.Append("|01|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBlocoH += 1
            lTotalH005 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroH005 Erro ao gerar registro H005.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' One line per inventory item, with the same rows and rounding as the H005 total, so the
    ''' lines add up to it.
    ''' </summary>
    Private Sub GeraRegistroH010()
        ' Writes H010 lines for the inventory rows of the company and its aggregated company at
        ' lDataInventario that have a positive quantity, in product-code order.
        Dim lDv As DataView
        Dim lIndice As Integer

        lblMensagem.Text = "Aguarde... Gerando Registro H010"
        Application.DoEvents()
        Try
            ' The total is rounded per row in SQL. For example, quantity 10.5 at cost 3.123456
            ' gives 32.795288, which is stored as 32.80, so the H010 lines carry the
            ' already-rounded value.
            lDv = MontaDSParametros("SELECT Empresa, Codigo, Quantidade, [Preco de Custo], ROUND(Quantidade * [Preco de Custo],2) AS Total" &
                                    " FROM ProdutoInventario WHERE ( Empresa = @Empresa OR Empresa = @EmpresaAgregada )" &
                                    " AND Data = @DataInventario AND Quantidade > 0 ORDER BY Codigo", "ProdutoInventario", "@DataInventario", lDataInventario).Tables(0).DefaultView
            For lIndice = 0 To lDv.Count - 1
                lLinha.Clear()
                lLinha.Append("|H010|")
                lLinha.Append(lDv(lIndice)("Codigo"))
                lLinha.Append("|")
                ' The product is looked up with the row's own Empresa, so items stored under the
                ' aggregated company find their product record. When the lookup fails, the unit
                ' field is left empty but the line is still written.
                If lProduto.LocalizarCodigo(CShort(lDv(lIndice)("Empresa")), CShort(lDv(lIndice)("Codigo"))) Then
                    lLinha.Append(lProduto.Unidade.Trim)
                End If
                lLinha.Append("|")
                ' Quantity is written with three decimals and unit cost with six, so the two
                ' columns keep more precision than the two-decimal total.
                lLinha.Append(Format(lDv(lIndice)("Quantidade"), "#########0.000"))
                lLinha.Append("|")
                lLinha.Append(Format(lDv(lIndice)("Preco de Custo"), "#########0.000000"))
                lLinha.Append("|")
                lLinha.Append(Format(lDv(lIndice)("Total"), "#########0.00"))
                ' IND_PROP 0 (own stock in own hands); COD_PART, TXT_COMPL, COD_CTA, VL_ITEM_IR empty.
                lLinha.Append("|0|||||")
                lArquivoGravacao.WriteLine(lLinha.ToString)
                lTotalBlocoH += 1
                lTotalH010 += 1
            Next
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroH010 Erro ao gerar registro H010.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' H990 reports block H's line count including itself: H001, H005, one line per H010 item, and
    ''' this line. For example, 12 items give 15.
    ''' </summary>
    Private Sub GeraRegistroH990()
        Try
            lLinha.Clear()
            lLinha.Append("|H990|")
            lTotalBlocoH += 1
            lLinha.Append(lTotalBlocoH)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalH990 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroH990 Erro ao gerar registro H990.", Err.Description, "")
        End Try
    End Sub

#End Region

#Region "Bloco K"

    ''' <summary>
    ''' K001 writes indicator 1, the same value G001 writes for a block with no data. Block K
    ''' consists only of this line and K990.
    ''' </summary>
    Private Sub GeraRegistroK001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro K001"
            Application.DoEvents()
            lLinha.Clear()
            lLinha.Append("|K001|")
            lLinha.Append("1|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBlocoK += 1
            lTotalK001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroK001 Erro ao gerar registro K001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' With only K001 before it, the count becomes 2 here, so the line reads |K990|2|.
    ''' </summary>
    Private Sub GeraRegistroK990()
        Try
            lLinha.Clear()
            lLinha.Append("|K990|")
            lTotalBlocoK += 1
            lLinha.Append(lTotalBlocoK)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalK990 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroK990 Erro ao gerar registro K990.", Err.Description, "")
        End Try
    End Sub

#End Region

#Region "Bloco 1"

    ''' <summary>
    ''' Opens block 1 and notes whether the period had card sales (lVendeuEmCartao, read by 1010).
    ''' </summary>
    Private Sub GeraRegistro1001()
        lblMensagem.Text = "Aguarde... Gerando Registro 1001"
        Application.DoEvents()
        Try
            ' COUNT always returns one row, so Rows(0) exists whenever the query succeeds. If it
            ' fails, the Tables(0) access throws, 1001 is not written, and lVendeuEmCartao keeps
            ' its earlier value.
            lVendeuEmCartao = MontaDSParametros("SELECT COUNT(1) AS Quantidade FROM MovimentoCartao WHERE ( Empresa = @Empresa OR Empresa = @EmpresaAgregada )" &
                                                " AND [Data de Emissao] >= @DataInicial AND [Data de Emissao] <= @DataFinal AND Valor > 0", "MovimentoCartao").Tables(0).Rows(0)("Quantidade") > 0
            lLinha.Clear()
            lLinha.Append("|1001|")
            ' Indicator 0 marks block 1 as having data, which holds because 1010 is written after
            ' it.
            lLinha.Append("0|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBloco1 += 1
            lTotal1001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1001 Erro ao gerar registro 1001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Obligations indicator: fuel (LMC) and card sales (1600) from this file, every other "N".
    ''' </summary>
    Private Sub GeraRegistro1010()
        ' Must run after GeraRegistro1001, because IND_CART comes from the lVendeuEmCartao flag
        ' that 1001 sets. The fields are appended in fixed order, so a new indicator must be
        ' inserted at its position in the line.
        Try
            lLinha.Clear()
            lLinha.Append("|1010|")
            ' IND_EXP, IND_CCRF
            lLinha.Append("N|N|")
            ' IND_COMB
            lLinha.Append(If(chkbGeraLMC.Checked, "S", "N") & "|")
            ' IND_USINA, IND_VA, IND_EE
            lLinha.Append("N|N|N|")
            ' IND_CART
            lLinha.Append(If(lVendeuEmCartao, "S", "N") & "|")
            ' IND_FORM, IND_AER
            lLinha.Append("N|N|")
            ' The line ends with IND_AER followed by the closing pipe, giving nine indicators in
            ' all.
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBloco1 += 1
            lTotal1010 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1010 Erro ao gerar registro 1010.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the fuel data that 1300 to 1320 filter by day (measurements through the day after the
    ''' final date, since closing stock is the next day's opening), then writes 1300 per day and the
    ''' pumps (1350).
    ''' </summary>
    Private Sub GeraLoopLmc1xxx()
        ' Sales, pump and receipt queries use the reporting period as is, while measurements use a
        ' filter that reaches one day further.
        Dim lFiltro As String = " WHERE ( Empresa = @Empresa OR Empresa = @EmpresaAgregada ) AND Data >= @DataInicial AND Data <= @DataFinal"
        Dim lFiltroMedicao As String = " WHERE ( Empresa = @Empresa OR Empresa = @EmpresaAgregada ) AND Data >= @DataInicial AND Data <= @DataMedicao"
        ' For example, with a final date on the 31st, lDataMedicao falls on the 1st of the next
        ' month, so the closing measurement of the last day is loaded.
        Dim lDataMedicao As Date = CDate(txtDataFinal.Text).AddDays(1)

        Try
            lblMensagem.Text = "Aguarde... Carregando Dados do LMC"
            Application.DoEvents()

            ' Each of the following queries fills a form-level DataSet field that the per-day 1300
            ' calls below read, so all of them must be loaded before the loop starts.
            lDsTipoCombustivel = MontaDSParametros("SELECT [Tipo de Combustivel], [Codigo do Produto] FROM MovimentoBico" & lFiltro &
                                                   " GROUP BY [Tipo de Combustivel], [Codigo do Produto] ORDER BY [Codigo do Produto]", "MovimentoBico")
            lDsVolumeSaidaDataCombustivel = MontaDSParametros("SELECT Data, [Tipo de Combustivel], SUM(Venda) AS Total FROM MovimentoBico" & lFiltro &
                                                              " GROUP BY Data, [Tipo de Combustivel]", "MovimentoBico")
            lDsMovimentoBicoTanque = MontaDSParametros("SELECT Data, [Tipo de Combustivel], [Codigo do Tanque], SUM(Venda) AS Venda FROM MovimentoBico" & lFiltro &
                                                       " GROUP BY Data, [Tipo de Combustivel], [Codigo do Tanque] ORDER BY Data, [Codigo do Tanque]", "MovimentoBico")
            ' Raw pump rows are kept ungrouped and ordered by date, pump and intervention number,
            ' so readings can be read in sequence for each pump within each day.
            lDsMovimentoBico = MontaDSParametros("SELECT Data, [Tipo de Combustivel], [Codigo do Tanque], [Codigo do Bico], [Numero da Intervencao], [Leitura Final], [Leitura Inicial], Afericao, Venda" &
                                                 " FROM MovimentoBico" & lFiltro & " ORDER BY Data, [Codigo do Bico], [Numero da Intervencao]", "MovimentoBico")
            ' The two measurement sets pass @DataMedicao as an extra name/value pair; all the
            ' other sets rely only on the standard parameters.
            lDsMedicaoCombustivelTipo = MontaDSParametros("SELECT Data, [Tipo de Combustivel], SUM(Quantidade) AS Total FROM MedicaoCombustivel" & lFiltroMedicao &
                                                          " GROUP BY Data, [Tipo de Combustivel]", "MedicaoCombustivel", "@DataMedicao", lDataMedicao)
            lDsMedicaoCombustivelTipoTanque = MontaDSParametros("SELECT Data, [Tipo de Combustivel], [Codigo do Tanque], SUM(Quantidade) AS Total FROM MedicaoCombustivel" & lFiltroMedicao &
                                                                " GROUP BY Data, [Tipo de Combustivel], [Codigo do Tanque]", "MedicaoCombustivel", "@DataMedicao", lDataMedicao)
            lDsVolumeRecebidoDataCombustivel = MontaDSParametros("SELECT Data, [Tipo de Combustivel], SUM(Quantidade) AS Total FROM EntradaCombustivel" & lFiltro &
                                                                 " GROUP BY Data, [Tipo de Combustivel]", "EntradaCombustivel")
            lDsVolumeRecebidoDataCombustivelTanque = MontaDSParametros("SELECT Data, [Tipo de Combustivel], [Codigo do Tanque], SUM(Quantidade) AS Total FROM EntradaCombustivel" & lFiltro &
                                                                       " GROUP BY Data, [Tipo de Combustivel], [Codigo do Tanque]", "EntradaCombustivel")

            ' One GeraRegistro1300 call is made per calendar day, both ends included; a 31-day
            ' month gives 31 calls. When the initial date is after the final date, no 1300 is
            ' written.
            Dim ldDataLmc As Date = CDate(txtDataInicial.Text)
            Do Until ldDataLmc > CDate(txtDataFinal.Text)
                GeraRegistro1300(ldDataLmc)
                ldDataLmc = ldDataLmc.AddDays(1)
            Loop

            ' 1350 is written once, after all the daily 1300 groups.
            GeraRegistro1350()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraLoopLmc1xxx Erro ao gerar registros do LMC.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Total of one card administrator's credit or debit sales in the period (0 when none).
    ''' </summary>
    Private Function BuscaTotalCartao(pCodigoAdm As Object, pCredito As Boolean) As Decimal
        ' Debit and credit are queried separately through the Credito parameter. The administrator
        ' code is passed as the raw object from the administrator table.
        Dim lDt As DataTable = MontaDSParametros("SELECT SUM(Valor) AS Total FROM MovimentoCartao WHERE ( Empresa = @Empresa OR Empresa = @EmpresaAgregada )" &
                                                 " AND [Codigo da ADM] = @CodigoAdm AND [Data de Emissao] >= @DataInicial AND [Data de Emissao] <= @DataFinal" &
                                                 " AND Credito = @Credito", "MovimentoCartao", "@CodigoAdm", pCodigoAdm, "@Credito", pCredito).Tables(0)
        ' SUM over no rows still returns one row holding NULL, which this check turns into 0. If
        ' the query itself fails, the Tables(0) access throws to the caller's Try.
        If lDt.Rows.Count > 0 AndAlso Not IsDBNull(lDt.Rows(0)("Total")) Then Return CDec(lDt.Rows(0)("Total"))
        Return 0
    End Function

    ''' <summary>
    ''' One 1600 line per card administrator with sales in the period: credit total, then debit.
    ''' </summary>
    Private Sub GeraRegistro1600()
        Dim lDsAdministradoraCartao As DataView
        Dim lTotalCredito, lTotalDebito As Decimal
        Dim I As Short

        lblMensagem.Text = "Aguarde... Gerando Registro 1600"
        Application.DoEvents()
        Try
            ' Lists every administrator of the company and its aggregated company. The totals per
            ' administrator are then fetched one query at a time.
            lDsAdministradoraCartao = MontaDSParametros("SELECT Codigo FROM AdministradoraCartao WHERE ( Empresa = @Empresa OR Empresa = @EmpresaAgregada ) ORDER BY Codigo", "AdministradoraCartao").Tables(0).DefaultView

            ' The index is a Short, and an empty list gives a loop from 0 to -1, which runs no
            ' iteration.
            For I = 0 To CShort(lDsAdministradoraCartao.Count - 1)
                ' The debit total is fetched before the credit total, but the line is written with
                ' credit first, then debit.
                lTotalDebito = BuscaTotalCartao(lDsAdministradoraCartao(I)("Codigo"), False)
                lTotalCredito = BuscaTotalCartao(lDsAdministradoraCartao(I)("Codigo"), True)

                ' An administrator with both totals at zero gets no line. For example, credit 0
                ' with debit 150 still gives |1600|code|0.00|150.00|.
                If lTotalDebito > 0 Or lTotalCredito > 0 Then
                    lLinha.Clear()
                    lLinha.Append("|1600|")
                    lLinha.Append(lDsAdministradoraCartao(I)("Codigo"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lTotalCredito, "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lTotalDebito, "#########0.00"))
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBloco1 += 1
                    lTotal1600 += 1
                End If
            Next
            lDsAdministradoraCartao.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1600 Erro ao gerar registro 1600.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Closes block 1 with its line count including itself, made up of 1001, 1010, any 1300 to 1370
    ''' lines, the 1600 lines and this line.
    ''' </summary>
    Private Sub GeraRegistro1990()
        lblMensagem.Text = "Aguarde... Gerando Registro 1990"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|1990|")
            lTotalBloco1 += 1
            lLinha.Append(lTotalBloco1)
            lTotal1990 += 1
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1990 Erro ao gerar registro 1990.", Err.Description, "")
        End Try
    End Sub

#End Region

#Region "Bloco 9"

    ''' <summary>
    ''' Indicator 0 holds for block 9, because the 9900 calls always write at least the 9990 and
    ''' 9999 lines, whose counts are passed as 1.
    ''' </summary>
    Private Sub GeraRegistro9001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 9001"
            Application.DoEvents()
            lLinha.Clear()
            lLinha.Append("|9001|")
            lLinha.Append("0|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBloco9 += 1
            lTotal9001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro9001 Erro ao gerar registro 9001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' One 9900 line per record type written, in file order, then the three of block 9's end.
    ''' </summary>
    Private Sub GeraRegistro9900Loop()
        ' The calls follow the order in which records appear in the file. A record type written
        ' anywhere else needs its own call here, or it will be missing from the 9900 counts.
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 9900"
            Application.DoEvents()

            ' Each count is the per-record counter incremented by that record's writer. Types with
            ' a count of zero are skipped inside GeraRegistro9900, so unused records get no 9900
            ' line.
            Call GeraRegistro9900("0000", lTotal0000)
            Call GeraRegistro9900("0001", lTotal0001)
            Call GeraRegistro9900("0005", lTotal0005)
            Call GeraRegistro9900("0100", lTotal0100)
            Call GeraRegistro9900("0150", lTotal0150)
            Call GeraRegistro9900("0190", lTotal0190)
            Call GeraRegistro9900("0200", lTotal0200)
            Call GeraRegistro9900("0206", lTotal0206)
            Call GeraRegistro9900("0450", lTotal0450)
            Call GeraRegistro9900("0460", lTotal0460)
            Call GeraRegistro9900("0990", lTotal0990)

            Call GeraRegistro9900("C001", lTotalC001)
            Call GeraRegistro9900("C100", lTotalC100)
            Call GeraRegistro9900("C105", lTotalC105)
            Call GeraRegistro9900("C110", lTotalC110)
            Call GeraRegistro9900("C170", lTotalC170)
            Call GeraRegistro9900("C171", lTotalC171)
            Call GeraRegistro9900("C190", lTotalC190)
            Call GeraRegistro9900("C195", lTotalC195)
            Call GeraRegistro9900("C197", lTotalC197)
            Call GeraRegistro9900("C300", lTotalC300)
            Call GeraRegistro9900("C310", lTotalC310)
            Call GeraRegistro9900("C320", lTotalC320)
            Call GeraRegistro9900("C321", lTotalC321)
            Call GeraRegistro9900("C350", lTotalC350)
            Call GeraRegistro9900("C370", lTotalC370)
            Call GeraRegistro9900("C390", lTotalC390)
            Call GeraRegistro9900("C400", lTotalC400)
            Call GeraRegistro9900("C405", lTotalC405)
            Call GeraRegistro9900("C410", lTotalC410)
            Call GeraRegistro9900("C420", lTotalC420)
            Call GeraRegistro9900("C425", lTotalC425)
            Call GeraRegistro9900("C460", lTotalC460)
            Call GeraRegistro9900("C470", lTotalC470)
            Call GeraRegistro9900("C490", lTotalC490)
            Call GeraRegistro9900("C500", lTotalC500)
            Call GeraRegistro9900("C590", lTotalC590)
            Call GeraRegistro9900("C990", lTotalC990)

            Call GeraRegistro9900("D001", lTotalD001)
            Call GeraRegistro9900("D100", lTotalD100)
            Call GeraRegistro9900("D190", lTotalD190)
            Call GeraRegistro9900("D500", lTotalD500)
            Call GeraRegistro9900("D590", lTotalD590)
            Call GeraRegistro9900("D990", lTotalD990)

            Call GeraRegistro9900("E001", lTotalE001)
            Call GeraRegistro9900("E100", lTotalE100)
            Call GeraRegistro9900("E110", lTotalE110)
            Call GeraRegistro9900("E116", lTotalE116)
            Call GeraRegistro9900("E200", lTotalE200)
            Call GeraRegistro9900("E210", lTotalE210)
            Call GeraRegistro9900("E990", lTotalE990)

            Call GeraRegistro9900("G001", lTotalG001)
            Call GeraRegistro9900("G990", lTotalG990)

            Call GeraRegistro9900("H001", lTotalH001)
            Call GeraRegistro9900("H005", lTotalH005)
            Call GeraRegistro9900("H010", lTotalH010)
            Call GeraRegistro9900("H990", lTotalH990)

            Call GeraRegistro9900("K001", lTotalK001)
            Call GeraRegistro9900("K990", lTotalK990)

            Call GeraRegistro9900("1001", lTotal1001)
            Call GeraRegistro9900("1010", lTotal1010)
            Call GeraRegistro9900("1300", lTotal1300)
            Call GeraRegistro9900("1310", lTotal1310)
            Call GeraRegistro9900("1320", lTotal1320)
            Call GeraRegistro9900("1350", lTotal1350)
            Call GeraRegistro9900("1360", lTotal1360)
            Call GeraRegistro9900("1370", lTotal1370)
            Call GeraRegistro9900("1600", lTotal1600)
            Call GeraRegistro9900("1990", lTotal1990)

            Call GeraRegistro9900("9001", lTotal9001)
            ' This line, 9990's and 9999's are still to come.
            Call GeraRegistro9900("9900", lTotal9900 + 3)
            ' 9990 and 9999 are written once each after this loop, so their counts are fixed at 1.
            Call GeraRegistro9900("9990", 1)
            Call GeraRegistro9900("9999", 1)

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro9900Loop Erro ao gerar registro 9900Loop.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one |9900|code|count| line only for a positive count. Each written line raises both
    ''' the block 9 total and lTotal9900, which the 9900 self-count depends on.
    ''' </summary>
    Private Sub GeraRegistro9900(ByVal pCodigoRegistro As String, ByVal pQuantidadeRegistro As Integer)
        Try
            If pQuantidadeRegistro > 0 Then
                lLinha.Clear()
                lLinha.Append("|9900|")
                lLinha.Append(pCodigoRegistro)
                lLinha.Append("|")
                lLinha.Append(pQuantidadeRegistro)
                lLinha.Append("|")
                lArquivoGravacao.WriteLine(lLinha.ToString)
                lTotalBloco9 += 1
                lTotal9900 += 1
            End If
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro9900 Erro ao gerar registro 9900.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Block 9's count includes this line and the 9999 line after it.
    ''' </summary>
    Private Sub GeraRegistro9990()
        lblMensagem.Text = "Aguarde... Gerando Registro 9990"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|9990|")
            lTotalBloco9 += 1
            ' lTotalBloco9 now includes 9001, every 9900 line and this line; the +1 adds the 9999
            ' line. For example, 9001, 60 lines of 9900 and this line give 62, so the line reads
            ' 63.
            lLinha.Append(lTotalBloco9 + 1)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro9990 Erro ao gerar registro 9990.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' 9999 reports the file's total line count. It must run last, after every block total has been
    ''' updated.
    ''' </summary>
    Private Sub GeraRegistro9999()
        lblMensagem.Text = "Aguarde... Gerando Registro 9999"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|9999|")
            ' Sums the closing totals of all nine blocks. Block 9's total here does not yet
            ' include the 9999 line, which the +1 below adds.
            Dim lTotal As Integer = lTotalBloco0 + lTotalBlocoC + lTotalBlocoD + lTotalBlocoE + lTotalBlocoG + lTotalBlocoH + lTotalBlocoK + lTotalBloco1 + lTotalBloco9
            lLinha.Append(lTotal + 1)
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro9999 Erro ao gerar registro 9999.", Err.Description, "")
        End Try
    End Sub

#End Region

#Region "Upload e Email"

    'Metodo de UPLOAD
    Private Function UploadArquivo() As Boolean
        ' The function returns False unless the file is confirmed, the upload record is saved and
        ' the upload succeeds.
        UploadArquivo = False
        Try
            AtualizeProgresso("Verificando a existência do arquivo", "...")
            ' lNomeArquivo must already name the generated file, for example as set by
            ' VerificaExistenciaArquivoDaEmpresa.
            If File.Exists(lNomeArquivo) Then

                lblMensagem.Text = String.Empty

                ' No is the default button, so pressing Enter on the question does not start an
                ' upload.
                If MessageBox.Show("Deseja enviar arquivo " & lNomeArquivo & "?",
                                   "Confirmação de Envio",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    AtualizeProgresso("Salvando dados do upload", "...", True)

                    lMovimentoUpload = PreencheDadosMovimentoUpload()

                    ' The upload record is written before the file is sent.
                    If lMovimentoUpload.Incluir Then
                        AtualizeProgresso("Enviando arquivo para windows azure", "...", True)
                        ' The file is sent to the "sped" container only after its record has been
                        ' included.
                        If IntegracaoAzure.ExecuteUpload(lNomeArquivo, "sped") Then
                            AtualizeProgresso("Arquivo enviado com sucesso", "!!")
                            MessageBox.Show("Arquivo enviado com sucesso!", "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            UploadArquivo = True
                        Else
                            AtualizeProgresso("Não foi possível enviar o arquivo", ".")
                            MessageBox.Show("Não foi possível enviar o arquivo.", "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        MessageBox.Show("Não foi possível executar o upload, o sistema não conseguiu salvar as informações necessárias",
                                   "Envio de arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                    End If
                End If

            Else
                MessageBox.Show("Arquivo não encontrado.", "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Information)
                AtualizeProgresso("Arquivo não encontrado", ".")
            End If
        Catch ex As Exception
            MessageBox.Show("Erro no envio do arquivo: " & ex.Message, "Envio de Arquivo para nuvem", MessageBoxButtons.OK, MessageBoxIcon.Error)
            AtualizeProgresso("Erro no envio do arquivo: " & ex.Message, "")
        Finally
            ' Restores the normal cursor on every path, including the wait cursor set by
            ' AtualizeProgresso with CursorDeEspera True.
            Cursor.Current = Cursors.Default
        End Try
    End Function

    ''' <summary>
    ''' The upload record of this form: EFD ICMS/IPI (TipoSped 1) with its LMC, cupom and
    ''' inventory options.
    ''' </summary>
    Private Function PreencheDadosMovimentoUpload() As cMovimentoUpload
        ' Builds a new upload record from the current form state and lNomeArquivo; nothing is
        ' saved here, since saving is left to Incluir in UploadArquivo.
        Dim mInfoArquivo As FileInfo = New FileInfo(lNomeArquivo)
        Dim mRetorno As New cMovimentoUpload()
        With mRetorno
            .Empresa = cboEmpresa.SelectedValue
            ' The competence date is the raw text of the final-date box, so it reflects whatever
            ' the box shows at upload time.
            .DataCompetencia = txtDataFinal.Text
            .ArquivoOriginal = rbtArquivoOriginal.Checked
            .TipoSped = 1
            .DataUpload = Date.Now
            ' Only the file name without its folder is stored, so the record points to the name
            ' inside the container path.
            .NomeArquivo = mInfoArquivo.Name
            .CaminhoContainer = "http://arquivos.example/sped/"
            .ArquivoComLmc = chkbGeraLMC.Checked
            .ArquivoComCupomFiscal = chkbGeraCupom.Checked
            .ArquivoComInventario = chkbGeraInventario.Checked
            .CodigoUsuario = gFuncoesDiversas.gCodigoUsuarioWeb
            .Observacao = String.Empty
        End With
        Return mRetorno
    End Function

    ''' <summary>
    ''' True when the folder holds an EFD ICMS/IPI file of this CNPJ; lNomeArquivo then names it.
    ''' </summary>
    Private Function VerificaExistenciaArquivoDaEmpresa(ByVal CnpjEmpresa As String) As Boolean
        ' Returns False unless a match is found. On no match, lNomeArquivo keeps its previous
        ' value.
        VerificaExistenciaArquivoDaEmpresa = False
        Try
            Dim mDir As New DirectoryInfo(NOME_DIRETORIO)
            ' The pattern requires the "Sped_" prefix, the CNPJ anywhere after it, and a .TXT
            ' extension. Only the first file that GetFiles returns is taken.
            For Each fi As FileInfo In mDir.GetFiles("Sped_*" & CnpjEmpresa & "*.TXT")
                lNomeArquivo = fi.FullName
                VerificaExistenciaArquivoDaEmpresa = True
                Exit For
            Next
        Catch ex As Exception
            ' A folder not created yet means no file.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".VerificaExistenciaArquivoDaEmpresa Pasta não encontrada.", Err.Description, NOME_DIRETORIO)
        End Try
    End Function

    'Metodo de ENVIO DE EMAIL
    Private Function EnviarEmail() As Boolean
        ' Sends the notification e-mails for the final date's month and returns False only when an
        ' exception is raised; a result of zero messages sent still returns True.
        Dim MensagensEnviadas As Int32 = 0
        Try
            AtualizeProgresso("Enviando emails", "...")
            ' DefineEmpresa runs before lEmpresa is passed on the next line.
            DefineEmpresa()
            ' The competence is formatted as two-digit month and four-digit year, so a final date
            ' in March gives "03/" followed by the year.
            MensagensEnviadas = IntegracaoAzure.EnviarEmail(CDate(txtDataFinal.Text).ToString("MM/yyyy"), 1, lEmpresa)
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
        ' The punctuation is appended directly, so the message itself should not end with its own
        ' dots.
        lblMensagem.Text = mensagem & Pontuacao
        ' Messages are pumped before and after the cursor change, so both the new label text and
        ' the cursor are shown while the caller keeps blocking the UI thread.
        Application.DoEvents()
        If CursorDeEspera Then
            Cursor.Current = Cursors.WaitCursor
        Else
            Cursor.Current = Cursors.Default
        End If
        Application.DoEvents()
    End Sub

#End Region

End Class
