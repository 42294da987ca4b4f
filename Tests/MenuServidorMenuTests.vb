Imports SpedServidor

''' <summary>
''' The jobs of MenuServidor's menu (Processamentos Especiais, Relatórios, Manutenção do BD) on company 161
''' (a station on SQL Server, sgp_data) and billiard tables 16101; data written straight to PostgreSQL (DadosNuvem).
''' </summary>
Public Class MenuServidorMenuTests
    Implements IDisposable

    ''' <summary>
    ''' The CNPJ written to company 161 is also part of the report file names that Relatorio builds,
    ''' so the two must stay equal.
    ''' </summary>
    Private Const CNPJ As String = "16161616000161"

    Public Sub New()
        Limpa()
        InsereEm("banco_principal", "empresa", "codigo", 161, "razao social", "POSTO MENU 161", "nome fantasia", "MENU 161", "cnpj", CNPJ,
                 "tipo de empresa posto", True, "codigo bd", 161, "tipo bd", "SQLSERVER", "ip bd", "127.0.0.1", "porta bd", "1433", "nome bd", "sgp_data",
                 "usuario bd", "sped", "senha bd", "sped")
    End Sub

    ''' <summary>
    ''' Clears the same ranges again, so every test starts and ends with no company from 161 to 169
    ''' and no product or table from 16100 to 16199.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Limpa()
    End Sub

    Private Shared Sub Limpa()
        ' The ranges are wider than the codes used, so company 162 of the PostgreSQL test is
        ' removed too. Child tables of banco_principal are emptied before the empresa rows.
        For Each lTabela In {"produto", "produtogrupo", "movimentocupomfiscalitem", "movimentouploadsped", "medicaocombustivel", "entradacombustivel", "movimentobico", "intervencaobico"}
            ExecutaEm("banco_principal", "DELETE FROM " & lTabela & " WHERE empresa BETWEEN 161 AND 169")
        Next
        ExecutaEm("banco_principal", "DELETE FROM empresa WHERE codigo BETWEEN 161 AND 169")
        ' The other databases are keyed by company range (sgp_data) or by code range (sfa,
        ' mobile).
        ExecutaEm("sgp_data", "DELETE FROM movimento_cupom_fiscal WHERE empresa BETWEEN 161 AND 169")
        ExecutaEm("sgp_data", "DELETE FROM movimento_cupom_fiscal_item WHERE empresa BETWEEN 161 AND 169")
        ExecutaEm("sgp_data", "DELETE FROM produto WHERE codigo BETWEEN 16100 AND 16199")
        ExecutaEm("sfa", "DELETE FROM mesa WHERE codigo BETWEEN 16100 AND 16199")
        ExecutaEm("sfa", "DELETE FROM movimento_mesa WHERE codigo BETWEEN 16100 AND 16199")
        ExecutaEm("mobile", "DELETE FROM bi_mesa WHERE id BETWEEN 16100 AND 16199")
        ExecutaEm("mobile", "DELETE FROM bi_movimento_mesa WHERE id_mesa BETWEEN 16100 AND 16199")
    End Sub

    ''' <summary>Clicks the menu item on company 161 and the period given; returns the texts of the dialogs shown.</summary>
    Private Shared Function ClicaMenu(pItem As Func(Of MenuServidor, ToolStripMenuItem), pDataInicial As String, pDataFinal As String) As List(Of String)
        ' The Dialogos helper lives for the whole click. Its Mensagens value is read before the
        ' Using blocks dispose it and the form.
        Using lDialogos As New Dialogos("OK"), lMenu As New MenuServidor
            lMenu.Show()
            ' The value is a Short. SelectedValue matches items with Equals, and a boxed Integer
            ' 161 is not equal to a boxed Short 161.
            lMenu.cboEmpresa.SelectedValue = 161S
            lMenu.txtDataInicial.Text = pDataInicial
            lMenu.txtDataFinal.Text = pDataFinal
            ' Each test picks its menu entry through a lambda over the shown form, so one helper
            ' serves every job.
            pItem(lMenu).PerformClick()
            Return lDialogos.Mensagens
        End Using
    End Function

    ''' <summary>The report's path (Mono reads it relative to the working folder); an old copy is deleted first.</summary>
    Private Shared Function Relatorio(pNome As String) As String
        ' CreateDirectory does nothing when the folder already exists.
        IO.Directory.CreateDirectory("c:/Arquivos_SpedCerrado")
        ' Example: Relatorio("Critica do LMC do Azure") gives "c:\Arquivos_SpedCerrado\Critica do
        ' LMC do Azure_16161616000161_2024-01_POSTO MENU 161.TXT". The fixed "2024-01" fits only
        ' periods in January 2024, which both report tests use.
        Relatorio = "c:\Arquivos_SpedCerrado\" & pNome & "_" & CNPJ & "_2024-01_POSTO MENU 161.TXT"
        ' The old copy is removed, so ReadAllLines later sees only this run's output. It throws if
        ' the job wrote nothing.
        If IO.File.Exists(Relatorio) Then IO.File.Delete(Relatorio)
    End Function

    ''' <summary>Product 1 of group 5 ("060"/"5405"), sold on cupom 1 in January and cupom 2 in February, both without group.</summary>
    Private Shared Sub CriaCupomAzure()
        InsereEm("banco_principal", "produtogrupo", "empresa", 161, "codigo", 5, "nome", "GRUPO 5", "cst de saida", "060", "cfop de saida", "5405")
        InsereEm("banco_principal", "produto", "empresa", 161, "codigo", 1, "nome", "PRODUTO 161", "codigo do grupo", 5)
        ' The cupom number doubles as the month: cupom 1 falls on 10 Jan 2024 and cupom 2 on 10
        ' Feb 2024. A January period therefore reaches only cupom 1. Neither item is given a
        ' group.
        For Each lCupom In {1, 2}
            InsereEm("banco_principal", "movimentocupomfiscalitem", "empresa", 161, "codigo da ecf", 1, "numero do cupom", lCupom, "data", New Date(2024, lCupom, 10),
                     "ordem", 1, "codigo do produto", 1, "valor total", 10D)
        Next
    End Sub

    Private Shared Function ItemAzure(pCupom As Integer, pColuna As String) As Object
        ' The column name goes inside double quotes because the names have spaces. The cupom
        ' number is bound as @p0.
        Return ExecutaEm("banco_principal", "SELECT """ & pColuna & """ FROM movimentocupomfiscalitem WHERE empresa = 161 AND ""numero do cupom"" = @p0", pCupom)
    End Function

    <Fact>
    Public Sub AlteraGrupoDosItensDoPeriodoPeloProduto()
        CriaCupomAzure()
        Dim lMensagens = ClicaMenu(Function(m) m.AlteraGrupoDeItemDoCupomFiscalToolStripMenuItem, "01/01/2024", "31/01/2024")
        Assert.Contains(lMensagens, Function(m) m.Contains("Grupo alterado em 1 ítens"))
        ' The expected values are Shorts because Assert.Equal compares the boxed value read back,
        ' and an Integer 5 would not be equal to it.
        Assert.Equal(5S, ItemAzure(1, "codigo do grupo"))
        ' Cupom 2 lies outside the January period, so its group stays 0.
        Assert.Equal(0S, ItemAzure(2, "codigo do grupo"))
    End Sub

    <Fact>
    Public Sub RecalculaCstECfopDosItensPeloGrupoDoProduto()
        CriaCupomAzure()
        ClicaMenu(Function(m) m.RecalculaCSTIcmsToolStripMenuItem, "01/01/2024", "31/01/2024")
        ' The group's CST text "060" is stored as the number 60.
        Assert.Equal(60S, ItemAzure(1, "cst icms"))
        Assert.Equal("5405", ItemAzure(1, "cfop"))
        Assert.Equal(5S, ItemAzure(1, "codigo do grupo"))
        ' The February item keeps an empty CFOP because it lies outside the period.
        Assert.Equal("", ItemAzure(2, "cfop"))
    End Sub

    <Fact>
    Public Sub CriaDescontoOuAcrescimoNoUltimoItemDoCupomDoSgp()
        ' Cupom 10: received 18,00 for 20,00 of items; 11: 11,00 for 10,00; 12: 10,00 for 10,00.
        For Each lItem In {({10, 1, 18D}), ({10, 2, 18D}), ({11, 1, 11D}), ({12, 1, 10D})}
            ' Each array literal is typed Decimal, so the code and order are converted with CInt
            ' and CShort. A header row is inserted per item, so cupom 10 has two header rows,
            ' ordens 1 and 2.
            InsereEm("sgp_data", "movimento_cupom_fiscal", "empresa", 161, "codigo da ecf", 1, "data", #1/10/2024#, "data do cupom", #1/10/2024#, "hora", New TimeSpan(10, 0, 0),
                     "numero do cupom", CInt(lItem(0)), "ordem", CShort(lItem(1)), "valor total", 10D, "valor recebido", CDec(lItem(2)))
            InsereEm("sgp_data", "movimento_cupom_fiscal_item", "empresa", 161, "codigo da ecf", 1, "data", #1/10/2024#,
                     "numero do cupom", CInt(lItem(0)), "ordem", CShort(lItem(1)), "valor total", 10D)
        Next
        ' Cupom 10 sums 20,00 of items against 18,00 received, a 2,00 discount. Cupom 11 sums
        ' 10,00 against 11,00, a 1,00 surcharge. Cupom 12 balances, so the message counts 2
        ' cupons.
        Dim lMensagens = ClicaMenu(Function(m) m.CriaDescontoAcrescioNoCupomFiscalclienteToolStripMenuItem, "01/01/2024", "31/01/2024")
        Assert.Contains(lMensagens, Function(m) m.Contains("Desconto/Acréscimo criado em 2 Cupons"))
        ' Both sums are joined with '/' so one scalar checks discount and surcharge of a single
        ' item.
        Dim lSoma = "SELECT SUM(""valor do desconto"") || '/' || SUM(""valor do acrescimo"") FROM movimento_cupom_fiscal_item WHERE empresa = 161 AND ""numero do cupom"" = @p0 AND ordem = @p1"
        Assert.Equal("0.0000/0.0000", ExecutaEm("sgp_data", lSoma, 10, 1S))
        ' The discount lands only on the last item (ordem 2), while ordem 1 stays at zero.
        Assert.Equal("2.0000/0.0000", ExecutaEm("sgp_data", lSoma, 10, 2S))
        Assert.Equal("0.0000/1.0000", ExecutaEm("sgp_data", lSoma, 11, 1S))
        Assert.Equal("0.0000/0.0000", ExecutaEm("sgp_data", lSoma, 12, 1S))
        ' The header row of cupom 10, ordem 2 also carries the 2,00 discount.
        Assert.Equal(2D, CDec(ExecutaEm("sgp_data", "SELECT ""valor do desconto"" FROM movimento_cupom_fiscal WHERE empresa = 161 AND ""numero do cupom"" = 10 AND ordem = 2")))
    End Sub

    <Fact>
    Public Sub BilharCopiaMesasEMovimentosDoPeriodoDoSfaParaOMobile()
        ' The bi_mesa row already exists under an old name, so the copy must overwrite it rather
        ' than add another row.
        InsereEm("sfa", "mesa", "codigo", 16101, "nome", "MESA SFA", "desconto", 12.5D, "percentual", 30.25D, "data ultima locacao", #1/2/2024#,
                 "data ultimo acerto", #1/3/2024#, "data de nascimento", #1/4/1980#, "data da alteracao", #1/5/2024#)
        InsereEm("mobile", "bi_mesa", "id", 16101, "nome", "MESA ANTIGA")
        ' The paid movements fall on 10 Jan and 10 Mar. With a January period, only the first is
        ' expected in mobile.
        For Each lData In {#1/10/2024#, #3/10/2024#}
            InsereEm("sfa", "movimento_mesa", "codigo", 16101S, "data", lData, "valor a pagar", 55.5D, "data do pagamento", lData, "codigo da regiao", 3S)
        Next
        ' A movement not paid yet (no payment date) keeps its own values.
        InsereEm("sfa", "movimento_mesa", "codigo", 16101S, "data", #1/20/2024#, "valor a pagar", 40D, "codigo da regiao", 4S)
        ClicaMenu(Function(m) m.BILHARImportaMesaToolStripMenuItem, "01/01/2024", "31/01/2024")
        Assert.Equal("MESA SFA 12.5000 30.2500", ExecutaEm("mobile", "SELECT nome || ' ' || desconto || ' ' || percentual_recebimento FROM bi_mesa WHERE id = 16101"))
        ' string_agg orders by date. The expected text shows 10 Jan (55.5, region 3) and the
        ' unpaid 20 Jan (40, region 4), with no March row.
        Assert.Equal("2024-01-10 55.5000 3;2024-01-20 40.0000 4", ExecutaEm("mobile", "SELECT string_agg(data || ' ' || valor_a_pagar || ' ' || id_regiao, ';' ORDER BY data) FROM bi_movimento_mesa WHERE id_mesa = 16101"))
    End Sub

    <Fact>
    Public Sub RelatorioDeUploadListaOsUploadsDasCompetenciasDoPeriodo()
        For Each lMes In {1, 3}
            ' Competences are 28 Jan and 28 Mar, each uploaded on the 10th of the next month at
            ' 14:30. January thus gives "UPLOAD: 10/02/2024 14:30:00".
            InsereEm("banco_principal", "movimentouploadsped", "empresa", 161, "data de competencia", New Date(2024, lMes, 28), "arquivo original", True, "tipo de sped", 2S,
                     "data do upload", New Date(2024, lMes + 1, 10, 14, 30, 0), "nome do arquivo", "SPED161_" & lMes & ".TXT", "arquivo com lmc", True, "sequencial do upload", 1)
        Next
        ' Relatorio is called before the click so any old file is gone when the job writes.
        Dim lArquivo = Relatorio("Movimento de Upload x Download do Sped")
        ClicaMenu(Function(m) m.MovimentoDeUploadXDownloadDoSpedToolStripMenuItem, "01/01/2024", "31/01/2024")
        Dim lLinhas = IO.File.ReadAllLines(lArquivo)
        Assert.Contains(lLinhas, Function(l) l.StartsWith("COMPETENCIA: 01/2024 SPED: 2 ARQUIVO: ORIGINAL UPLOAD: 10/02/2024 14:30:00 SEQ: 1") AndAlso l.Contains("LMC: S CUPOM: N") AndAlso l.Contains("SPED161_1.TXT"))
        Assert.DoesNotContain(lLinhas, Function(l) l.Contains("SPED161_3.TXT"))
        ' Only the January competence is counted, so the closing total is 1.
        Assert.Equal("TOTAL DE UPLOADS: 1", lLinhas.Last)
    End Sub

    <Fact>
    Public Sub CriticaDoLmcApontaODiaEOCombustivelQueNaoFecham()
        ' GC: 1000 + 500 - 300 = 1200, but 1150 measured on the 11th (nozzle 1 had two interventions); OD closes.
        For Each lMedicao In {({1, "GC", 1000D, 1150D}), ({2, "OD", 500D, 500D})}
            ' The rows give each tank its stock on the 10th and its measurement on the 11th. GC
            ' goes from 1000 to 1150, and OD stays at 500.
            InsereEm("banco_principal", "medicaocombustivel", "empresa", 161, "data", #1/10/2024#, "codigo do tanque", CShort(lMedicao(0)), "tipo de combustivel", lMedicao(1), "quantidade", lMedicao(2))
            InsereEm("banco_principal", "medicaocombustivel", "empresa", 161, "data", #1/11/2024#, "codigo do tanque", CShort(lMedicao(0)), "tipo de combustivel", lMedicao(1), "quantidade", lMedicao(3))
        Next
        InsereEm("banco_principal", "entradacombustivel", "empresa", 161, "data", #1/10/2024#, "codigo do tanque", 1S, "tipo de combustivel", "GC", "quantidade", 500D)
        ' The expected SAIDA of 300,00 is the sale plus the aferição, 290 + 10.
        InsereEm("banco_principal", "movimentobico", "empresa", 161, "data", #1/10/2024#, "codigo do bico", 1S, "tipo de combustivel", "GC", "codigo do tanque", 1S, "venda", 290D, "afericao", 10D)
        InsereEm("banco_principal", "intervencaobico", "empresa", 161, "data", #1/10/2024#, "codigo do bico", 1S, "numero", 1S, "tipo de combustivel", "GC", "motivo", "TROCA DO ENCERRANTE")
        ' Two interventions on nozzle 1 give two indented lines under the GC line.
        InsereEm("banco_principal", "intervencaobico", "empresa", 161, "data", #1/10/2024#, "codigo do bico", 1S, "numero", 2S, "tipo de combustivel", "GC", "motivo", "AFERICAO INMETRO")
        Dim lArquivo = Relatorio("Critica do LMC do Azure")
        ClicaMenu(Function(m) m.CriticaDoLMCDoAzureToolStripMenuItem, "10/01/2024", "10/01/2024")
        ' The first three lines are skipped. The remaining three are the GC line and its two
        ' interventions, since OD closes and is not listed.
        Dim lLinhas = IO.File.ReadAllLines(lArquivo).Skip(3).ToArray
        Assert.Equal(3, lLinhas.Length)
        ' The difference of 1200 - 1150 = 50 is printed with a trailing minus, in Brazilian number
        ' format.
        Assert.Equal("DATA: 10/01/2024 COMBUSTIVEL: GC ESTOQUE INICIAL: 1.000,00 ENTRADA: 500,00 SAIDA: 300,00 ESCRITURAL: 1.200,00 MEDICAO DIA SEGUINTE: 1.150,00 DIFERENCA: 50,00-", lLinhas(0))
        Assert.StartsWith("     INTERVENCAO NO BICO: 1 MOTIVO: TROCA DO ENCERRANTE", lLinhas(1))
        Assert.StartsWith("     INTERVENCAO NO BICO: 1 MOTIVO: AFERICAO INMETRO", lLinhas(2))
    End Sub

    <Fact>
    Public Sub ManutencaoDoBdListaAsLinhasDeUmaTabelaDoSgp()
        InsereEm("sgp_data", "produto", "codigo", 16101, "nome", "PRODUTO EID 161")
        ' Assigned inside the callback while the form is open and read after both Using blocks
        ' end.
        Dim lLinhas As DataView = Nothing
        ' No dialog answerer here: it would click the form's own "Ok" button.
        Using lMenu As New MenuServidor
            lMenu.Show()
            lMenu.cboEmpresa.SelectedValue = 161S
            ' The handler is registered before the menu click at 215 opens ExportaImportaDados.
            ' The Using removes the registration once the click returns.
            Using QuandoAbrir(Of ExportaImportaDados)(Sub(f)
                                                          ' The Finally closes the form even when a lookup or
                                                          ' the query throws.
                                                          Try
                                                              ' Leaving the table box lists its fields.
                                                              f.ActiveControl = f.cboTabela
                                                              ' FindStringExact returns -1 when the text is
                                                              ' absent, which leaves the box with no selection.
                                                              f.cboTabela.SelectedIndex = f.cboTabela.FindStringExact("produto")
                                                              ' Moving focus away from cboTabela makes it list the
                                                              ' fields, so cboCampo is filled before "codigo" is
                                                              ' looked up.
                                                              f.ActiveControl = f.cboCampo
                                                              f.cboCampo.SelectedIndex = f.cboCampo.FindStringExact("codigo")
                                                              f.cboOperador.SelectedIndex = f.cboOperador.FindStringExact("Igual")
                                                              f.txtCondicao.Text = "16101"
                                                              f.btnOk.PerformClick()
                                                              ' The grid's DataSource is taken as a DataView of
                                                              ' the query's rows.
                                                              lLinhas = f.dtgDados.DataSource
                                                          Finally
                                                              f.Close()
                                                          End Try
                                                      End Sub)
                lMenu.ManuteçãoDoBDToolStripMenuItem.PerformClick()
            End Using
        End Using
        Assert.Equal(1, lLinhas.Count)
        Assert.Equal("PRODUTO EID 161", lLinhas(0)("nome"))
    End Sub

    <Fact>
    Public Sub ManutencaoDoBdDeUmPostoNoPostgreSqlAvisaEAbreSemTabelas()
        ' Company 162 lies inside Limpa's 161–169 range, so it is removed with the rest.
        InsereEm("banco_principal", "empresa", "codigo", 162, "razao social", "POSTO MENU 162", "nome fantasia", "MENU 162", "cnpj", "16161616000162",
                 "tipo de empresa posto", True, "codigo bd", 162, "tipo bd", "POSTGRESQL", "ip bd", "127.0.0.1", "porta bd", "5432", "nome bd", "sgp",
                 "usuario bd", "sped", "senha bd", "sped")
        ' Starts at -1 so a form that never opens fails the final assert differently from an empty
        ' list.
        Dim lTabelas As Integer = -1
        ' Only the first OK is clicked: the warning, shown while the form loads.
        Using lDialogos As New Dialogos("-", {"OK"}), lMenu As New MenuServidor
            lMenu.Show()
            lMenu.cboEmpresa.SelectedValue = 162S
            Using QuandoAbrir(Of ExportaImportaDados)(Sub(f)
                                                          ' The count is read as soon as the form opens.
                                                          lTabelas = f.cboTabela.Items.Count
                                                          f.Close()
                                                      End Sub)
                lMenu.ManuteçãoDoBDToolStripMenuItem.PerformClick()
            End Using
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("O SGBD=POSTGRESQL"))
        End Using
        ' Checked after the menu is disposed; lTabelas holds the count copied inside the handler.
        Assert.Equal(0, lTabelas)
    End Sub
End Class
