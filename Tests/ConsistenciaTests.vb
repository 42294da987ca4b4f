Imports System.IO
Imports SpedServidor

''' <summary>
''' VerificaConsistenciaDados ("Verifica Consistência dos Dados"), test company 151 (a station on SQL Server: sgp_data,
''' cloud copy sgp_nuvem), one cupom of 05/03/2019 on ECF 1. Mono reads "c:\Arquivos_SpedCerrado\X" as the relative path
''' c:/Arquivos_SpedCerrado/X, and the CAT52 folder "\Arquivos_SpedCerrado\" as /Arquivos_SpedCerrado.
''' </summary>
Public Class ConsistenciaTests
    Implements IDisposable

    ''' <summary>
    ''' Appears in the company row, in the report name and in the E01 record of the CAT52 file.
    ''' </summary>
    Private Const CNPJ As String = "15151515000151"
    ''' <summary>
    ''' 5 March 2019; the other days used below are derived from it with AddDays.
    ''' </summary>
    Private ReadOnly lDia As New Date(2019, 3, 5)
    ''' <summary>
    ''' The name joins the CNPJ, the period's year and month and the razao social inserted in New,
    ''' so a change to either breaks File.ReadAllLines in Verifica.
    ''' </summary>
    Private ReadOnly lRelatorio As String = "c:/Arquivos_SpedCerrado/Critica de Consistencia_" & CNPJ & "_2019-03_POSTO CONSISTENCIA 151.TXT"
    ' Name from the serial (BE + model J + 40471) and the day, month and year codes of 05/03/2019.
    Private ReadOnly lCat52 As String = "/Arquivos_SpedCerrado/BEJ40471.53J"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts with Limpa and then the same
    ''' company 151 and ECF 1, and Dispose cleans up after it.
    ''' </summary>
    Public Sub New()
        Limpa()
        ' The report folder must exist before the form writes the report into it.
        Directory.CreateDirectory("c:/Arquivos_SpedCerrado")
        ' Besides names and CNPJ, the row gives the connection settings for sgp_data and the cloud
        ' copy that the form uses to reach the station's data.
        InsereEm("banco_principal", "empresa", "codigo", 151, "razao social", "POSTO CONSISTENCIA 151", "nome fantasia", "CONSISTENCIA 151", "cnpj", CNPJ,
                 "tipo de empresa posto", True, "codigo bd", 151, "tipo bd", "SQLSERVER", "ip bd", "127.0.0.1", "porta bd", "1433", "nome bd", "sgp_data",
                 "usuario bd", "sped", "senha bd", "sped", "ip bd nuvem", "127.0.0.1", "senha bd nuvem", "sped")
        InsereEm("banco_principal", "equipamentoecf", "empresa", 151, "numero do caixa", 1, "modelo do equipamento", "MP-2100 TH FI", "numero de serie", "BE091010100011240471")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Limpa()
    End Sub

    ''' <summary>
    ''' Deletes company 151 from every table the tests touch in the three databases, plus both
    ''' files, so it works both before a test (after a crashed run) and after one.
    ''' </summary>
    Private Sub Limpa()
        For Each lTabela In {"empresa", "equipamentoecf", "produto", "produtogrupo", "movimentoreducaoz", "movimentocupomfiscalcabecalho", "movimentocupomfiscalitem",
                             "administradoracartao", "movimentocartao"}
            ' The empresa table is keyed by codigo; every other table here by empresa.
            ExecutaEm("banco_principal", "DELETE FROM " & lTabela & " WHERE " & If(lTabela = "empresa", "codigo", "empresa") & " = 151")
        Next
        For Each lTabela In {"movimento_cupom_fiscal", "movimento_cupom_fiscal_item", "movimento_bomba_lmc", "medicao_combustivel_lmc", "movimento_cartao_credito"}
            ExecutaEm("sgp_data", "DELETE FROM " & lTabela & " WHERE empresa = 151")
        Next
        ' cartao_credito has no empresa column in these tests; the card was inserted with codigo
        ' 151.
        ExecutaEm("sgp_data", "DELETE FROM cartao_credito WHERE codigo = 151")
        ExecutaEm("sgp_nuvem", "DELETE FROM movimentocat52 WHERE empresa = 151")
        File.Delete(lRelatorio)
        File.Delete(lCat52)
        ' By its full path: under MONO_IOMAP a "c:\..." path would also resolve into an existing "C:" folder.
        If Directory.Exists("C:") Then Directory.Delete(Path.GetFullPath("C:"), True)
    End Sub

    ''' <summary>Opens the form from MenuServidor's menu for company 151 and the period, runs pAcao on it and closes it.</summary>
    Private Sub PeloMenu(pDataInicial As String, pDataFinal As String, pAcao As Action(Of VerificaConsistenciaDados))
        ' Stays Nothing if the form never opens, which makes the final assertion fail.
        Dim lAberto As String() = Nothing
        Using lMenu As New MenuServidor
            lMenu.Show()
            ' Company and period are set on the menu as a user would pick them; the assertion
            ' below checks that the opened form copied all three.
            lMenu.cboEmpresa.SelectedValue = 151S
            lMenu.txtDataInicial.Text = pDataInicial
            lMenu.txtDataFinal.Text = pDataFinal
            ' The callback records the form's company and dates, runs pAcao and closes the form;
            ' disposing the Using ends the subscription after the click.
            Using QuandoAbrir(Of VerificaConsistenciaDados)(Sub(f)
                                                                lAberto = {f.txtCodigo.Text, f.txtDataInicial.Text, f.txtDataFinal.Text}
                                                                pAcao(f)
                                                                f.Close()
                                                            End Sub)
                ' The final assertion only passes if the callback ran during this click's
                ' handling.
                lMenu.VerificaConsistenciaDosDadosToolStripMenuItem.PerformClick()
            End Using
        End Using
        Assert.Equal({"151", pDataInicial, pDataFinal}, lAberto)
    End Sub

    ''' <summary>
    ''' Verificar Consistência dos Dados over the period: only the CAT 52 row ticked (pSoCat52), or every row but CAT 52 (which
    ''' would ask for the files of the other days). Returns the report's lines.
    ''' </summary>
    Private Function Verifica(pDataInicial As String, pDataFinal As String, pSoCat52 As Boolean) As String()
        ' Messages shown while lDialogos is in use are gathered in Mensagens and searched for the
        ' completion text.
        Using lDialogos As New Dialogos("OK")
            PeloMenu(pDataInicial, pDataFinal, Sub(f)
                                                   ' Desmarcar clears every row and row 1 is then
                                                   ' ticked alone; Marcar ticks every row and row 1 is
                                                   ' then cleared.
                                                   If pSoCat52 Then f.btnDesmarcar.PerformClick() Else f.btnMarcar.PerformClick()
                                                   f.dtgvTabela.Rows(1).Cells(0).Value = pSoCat52 ' CAT 52
                                                   f.btnVerificarConsistencia.Focus()
                                                   f.btnVerificarConsistencia.PerformClick()
                                               End Sub)
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("A consistência das informações selecionadas foram concluídas!"))
        End Using
        ' Read after the form has closed; the path is the fixed lRelatorio, so a report with
        ' another name is not seen.
        Return File.ReadAllLines(lRelatorio)
    End Function

    ''' <summary>A CAT52 record: the type, then position/text pairs (positions from 1), spaces elsewhere.</summary>
    Private Shared Function Registro(ParamArray pCampos() As Object) As String
        ' Starts as 270 spaces; each pair removes as many characters as its text has and inserts
        ' the text there, so the line keeps 270 characters, e.g. (47, "000006") fills characters
        ' 47 to 52.
        Dim lLinha As New Text.StringBuilder(New String(" "c, 270))
        For i As Integer = 0 To pCampos.Length - 1 Step 2
            lLinha.Remove(pCampos(i) - 1, CStr(pCampos(i + 1)).Length).Insert(pCampos(i) - 1, pCampos(i + 1))
        Next
        Return lLinha.ToString
    End Function

    ''' <summary>The day's CAT52 file: Redução Z counter 6, cupom 20 of 60,00 with one item (product 1) of 60,00.</summary>
    Private Sub CriaCat52()
        Directory.CreateDirectory(Path.GetDirectoryName(lCat52))
        ' E01 carries the CNPJ, E12 the counter 000006, E14 cupom 000020 with 00000000006000 for
        ' 60,00 and E15 its single item of product 1; E21 ends the file.
        File.WriteAllLines(lCat52, {Registro(1, "E01", 99, CNPJ),
                                    Registro(1, "E12", 47, "000006"),
                                    Registro(1, "E14", 53, "000020", 67, "00000000006000", 81, "0000000000000", 109, "00000000006000", 123, "N"),
                                    Registro(1, "E15", 47, "000020", 59, "001", 62, "00000000000001", 176, "0001000", 186, "00006000", 202, "00000000",
                                             210, "00000000006000", 231, "N", 267, "2"),
                                    Registro(1, "E21")})
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub VerificarConsistenciaEscreveAsDivergenciasDoMes(pConsistente As Boolean)
        ' 100 makes the item equal to its header of 100 and to the Redução Z ICMS 17 total; 90
        ' breaks both sums.
        Dim lValorItem As Decimal = If(pConsistente, 100D, 90D)
        InsereEm("banco_principal", "produtogrupo", "empresa", 151, "codigo", 1, "nome", "GRUPO 151", "cst de saida", "000", "cfop de saida", "5405")
        InsereEm("banco_principal", "produto", "empresa", 151, "codigo", 1, "nome", "PRODUTO CONSISTENCIA", "codigo do grupo", 1)
        InsereEm("banco_principal", "movimentoreducaoz", "empresa", 151, "ecf numero", 1, "data", lDia, "icms 17", 100D)
        InsereEm("banco_principal", "movimentocupomfiscalcabecalho", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 10, "data", lDia, "valor recebido", 100D)
        ' Gives the central database one more cupom header than sgp_data, the difference the "BD
        ' Cliente x Azure" check looks for.
        If Not pConsistente Then InsereEm("banco_principal", "movimentocupomfiscalcabecalho", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 11, "data", lDia)
        InsereEm("banco_principal", "movimentocupomfiscalitem", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 10, "data", lDia, "ordem", 1, "codigo do produto", 1,
                 "quantidade", 1D, "valor total", lValorItem, "aliquota icms", 17D, "codigo do grupo", 1, "cst icms", 0, "cfop", If(pConsistente, "5405", "5102"))
        For Each lTabela In {"movimento_cupom_fiscal", "movimento_cupom_fiscal_item"}
            ' Cupons 10 and 12 go into both station tables; only the item table takes lValorItem,
            ' the header keeps 100.
            InsereEm("sgp_data", lTabela, "empresa", 151, "codigo da ecf", 1, "numero do cupom", 10, "data", lDia, "ordem", 1, "quantidade", 1D,
                     "valor total", If(lTabela.EndsWith("item"), lValorItem, 100D))
            InsereEm("sgp_data", lTabela, "empresa", 151, "codigo da ecf", 1, "numero do cupom", 12, "data", lDia.AddDays(1), "ordem", 1, "quantidade", 1D, "valor total", 30D)
        Next
        ' The 6th sells only an exempt item (aliquota code 1); its Redução Z holds 20,00 of exempt sales when inconsistent.
        InsereEm("banco_principal", "movimentoreducaoz", "empresa", 151, "ecf numero", 1, "data", lDia.AddDays(1), "isentas", If(pConsistente, 30D, 20D))
        InsereEm("banco_principal", "movimentocupomfiscalcabecalho", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 12, "data", lDia.AddDays(1), "valor recebido", 30D)
        InsereEm("banco_principal", "movimentocupomfiscalitem", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 12, "data", lDia.AddDays(1), "ordem", 1, "codigo do produto", 1,
                 "quantidade", 1D, "valor total", 30D, "codigo da aliquota", 1, "codigo do grupo", 1, "cst icms", 0, "cfop", "5405")
        ' Pump 1: 1000 to 1100 on the 4th, then from 1100 (1110 when inconsistent) to 1250 on the 5th; tank measured 5000, 4900 (4800), 4750.
        InsereEm("sgp_data", "movimento_bomba_lmc", "empresa", 151, "data", lDia.AddDays(-1), "codigo da bomba", 1, "tipo de combustivel", "G", "abertura", 1000D, "encerrante", 1100D, "quantidade da saida", 100D)
        ' Consistent: the 5th opens at the 4th's 1100 and sells 1250 - 1100 = 150; inconsistent:
        ' it opens at 1110 and sells 140.
        InsereEm("sgp_data", "movimento_bomba_lmc", "empresa", 151, "data", lDia, "codigo da bomba", 1, "tipo de combustivel", "G", "abertura", If(pConsistente, 1100D, 1110D),
                 "encerrante", 1250D, "quantidade da saida", If(pConsistente, 150D, 140D))
        ' Consistent stock falls 5000 to 4900 and 4900 to 4750, matching sales of 100 and 150;
        ' 4800 makes the 4th's drop 200 against 100 sold.
        Dim lMedicoes = {5000D, If(pConsistente, 4900D, 4800D), 4750D}
        For i As Integer = 0 To 2
            InsereEm("sgp_data", "medicao_combustivel_lmc", "empresa", 151, "data", lDia.AddDays(i - 1), "tipo de combustivel", "G", "quantidade", lMedicoes(i))
        Next
        ' One credit card movement at the station; the central copy has it only when consistent.
        InsereEm("sgp_data", "cartao_credito", "codigo", 151, "nome", "VISA CREDITO 151")
        ' The station holds a card movement of 50,00 on the 5th under card 151, linked below to
        ' administradora 15.
        InsereEm("sgp_data", "movimento_cartao_credito", "empresa", 151, "codigo do cartao", 151, "data de emissao", lDia, "valor", 50D)
        InsereEm("banco_principal", "administradoracartao", "empresa", 151, "codigo", 15, "nome", "VISA", "codigo cartao credito", 151)
        ' Without this row, the report's card line ends in "*** -1" instead of matching the
        ' central copy.
        If pConsistente Then InsereEm("banco_principal", "movimentocartao", "empresa", 151, "data de emissao", lDia, "codigo da adm", 15, "credito", True, "valor", 50D)

        ' The whole of March with every check but CAT 52.
        Dim lLinhas = Verifica("01/03/2019", "31/03/2019", False)
        ' Each key names a check for the assertion message; its predicate recognises the report
        ' line that check writes.
        Dim lDivergencias As New Dictionary(Of String, Func(Of String, Boolean)) From {
            {"Redução Z", Function(l) l.StartsWith("DIVERGÊNCIA ICMS 17% EM: 05/03/2019")},
            {"Redução Z isentas", Function(l) l.StartsWith("DIVERGÊNCIA (ISENTAS) EM: 06/03/2019")},
            {"BD Cliente x Azure", Function(l) l.StartsWith("CUPOM FISCAL (CABECALHO)") AndAlso l.EndsWith("*** 1")},
            {"Cartões", Function(l) l.StartsWith("CARTAO: VISA CREDITO 151") AndAlso l.EndsWith("*** -1")},
            {"Cabeçalho x Item", Function(l) l.StartsWith("VALOR TOTAL")},
            {"Produtos CST/CFOP", Function(l) l.Contains("PRODUTO CONSISTENCIA") AndAlso l.Substring(86).Trim = "5405"}, ' only the CFOP: CST 0 is the group's "000"
            {"Crítica do LMC", Function(l) l.StartsWith("04/03/2019 G") AndAlso l.EndsWith("*")},
            {"Encerrante x Bomba", Function(l) l.StartsWith("05/03/2019 G") AndAlso l.EndsWith("*")},
            {"Demonstração dos Encerrantes", Function(l) l.StartsWith("G ") AndAlso l.EndsWith("*")}}
        For Each lVerificacao In lDivergencias
            ' Consistent data must produce none of these lines, inconsistent data at least one of
            ' each.
            Assert.True(pConsistente <> lLinhas.Any(lVerificacao.Value), lVerificacao.Key)
        Next
        ' The card line is written in both cases, with or without a divergence.
        Assert.Contains(lLinhas, Function(l) l.StartsWith("CARTAO: VISA CREDITO 151"))
    End Sub

    <Fact>
    Public Sub VerificarSoOCat52LeAsReducoesZDoPeriodo()
        CriaCat52()
        ' The central counter 5 against the file's 6 must yield the line asserted last.
        InsereEm("banco_principal", "movimentoreducaoz", "empresa", 151, "ecf numero", 1, "data", lDia, "contador de reducoes z", 5)
        ' A single day, with only the CAT 52 row ticked.
        Dim lLinhas = Verifica("05/03/2019", "05/03/2019", True)
        Assert.Contains(lLinhas, Function(l) l.StartsWith("   CAT 52 COMPARAÇÃO DO ARQUIVO:"))
        Assert.Contains(lLinhas, Function(l) l.EndsWith("O CONTADOR DE REDUÇÕES Z: 000005 ESTA DIVERGENTE DO CAT52, DEVERIA SER: 000006"))
    End Sub

    <Theory>
    <InlineData("05/03/2019")>
    <InlineData("04/03/2019")>
    Public Sub DownloadCat52GravaOArquivoGuardadoNaNuvem(pDataInicial As String)
        ' The stored bytes must come back byte for byte in the written file.
        Dim lImagem As Byte() = Text.Encoding.ASCII.GetBytes("E01 CAT52 GUARDADO")
        ' The stored name is a full Windows path; only its file name is used under the ECF-1
        ' folder, as the final read shows.
        InsereEm("sgp_nuvem", "movimentocat52", "empresa", 151, "codigo da ecf", 1, "data", lDia, "nome do arquivo", "C:\ECF\BEJ40471.53J", "imagem", lImagem)
        ' The class writes into "C:\Arquivos_SpedCerrado\ECF-1\" (upper-case C:), which Mono's CreateDirectory does not make as a path.
        Directory.CreateDirectory("C:/Arquivos_SpedCerrado/ECF-1")

        Using lDialogos As New Dialogos("OK")
            PeloMenu(pDataInicial, "05/03/2019", Sub(f)
                                                     f.btnDownloadCat52.Focus()
                                                     f.btnDownloadCat52.PerformClick()
                                                 End Sub)
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("Arquivos Cat52 gravados com sucesso!"))
        End Using
        Assert.Equal(lImagem, File.ReadAllBytes("C:/Arquivos_SpedCerrado/ECF-1/BEJ40471.53J"))
    End Sub

    <Fact>
    Public Sub ImportaCuponsECorrigeValorPeloCat52()
        CriaCat52()
        InsereEm("banco_principal", "movimentocupomfiscalcabecalho", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 20, "data", lDia, "valor recebido", 50D)
        InsereEm("banco_principal", "movimentocupomfiscalitem", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 20, "data", lDia, "ordem", 1, "valor total", 50D)

        ' Importa Cupons do Cat52: confirm, acknowledge, do not move the dates. Then Corrige Valor Cupom sets the central cupom to the file's 60,00.
        Using lDialogos As New Dialogos("OK", {"Sim", "OK", "Não"})
            PeloMenu("05/03/2019", "05/03/2019", Sub(f)
                                                     f.ImportaCuponsPeloCat52ToolStripMenuItem.PerformClick()
                                                     f.btnCorrigeValorCupom.Focus()
                                                     f.btnCorrigeValorCupom.PerformClick()
                                                 End Sub)
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("Cupons importados: 1"))
        End Using

        Dim lFiltro = " WHERE empresa = 151 AND ""numero do cupom"" = 20 AND ordem = 1"
        ' Both header columns at 60,00 sum to 120, checking the imported cupom with one query.
        Assert.Equal(120D, CDec(ExecutaEm("sgp_data", "SELECT ""valor recebido"" + ""valor total"" FROM movimento_cupom_fiscal" & lFiltro)))
        Assert.Equal(60D, CDec(ExecutaEm("sgp_data", "SELECT ""valor total"" FROM movimento_cupom_fiscal_item" & lFiltro)))
        ' The central header, first 50,00, must now hold the file's 60,00, as must its item below.
        Assert.Equal(60D, CDec(ExecutaEm("banco_principal", "SELECT ""valor recebido"" FROM movimentocupomfiscalcabecalho WHERE empresa = 151 AND ""numero do cupom"" = 20")))
        Assert.Equal(60D, CDec(ExecutaEm("banco_principal", "SELECT ""valor total"" FROM movimentocupomfiscalitem" & lFiltro)))
        ' The correction is also noted in the consistency report.
        Assert.Contains(File.ReadAllLines(lRelatorio), Function(l) l.Contains("CUPOM FISCAL CABECALHO: 000020 O VALOR RECEBIDO DEVERIA SER: 60,00"))
    End Sub

    <Fact>
    Public Sub CorrigeCupomCanceladoItemCancelaItensECupons()
        ' Cupom 30 is cancelled but its item is not; every item of cupom 31 is cancelled but the cupom is not.
        InsereEm("banco_principal", "movimentocupomfiscalcabecalho", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 30, "data", lDia, "cupom cancelado", True)
        InsereEm("banco_principal", "movimentocupomfiscalcabecalho", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 31, "data", lDia)
        For Each lCupom In {30, 31}
            ' The flag is True only for cupom 31, leaving cupom 30's item uncancelled.
            InsereEm("banco_principal", "movimentocupomfiscalitem", "empresa", 151, "codigo da ecf", 1, "numero do cupom", lCupom, "data", lDia, "ordem", 1, "item cancelado", lCupom = 31)
        Next

        Using lDialogos As New Dialogos("OK")
            PeloMenu("01/03/2019", "31/03/2019", Sub(f) f.CorrigeCupomCanceladoItemToolStripMenuItem.PerformClick())
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("Processamento concluído com sucesso!"))
        End Using
        ' Cupom 30 being cancelled, its item must now be cancelled too.
        Assert.Equal(True, ExecutaEm("banco_principal", "SELECT ""item cancelado"" FROM movimentocupomfiscalitem WHERE empresa = 151 AND ""numero do cupom"" = 30"))
        ' Every item of cupom 31 being cancelled, the cupom itself must now be.
        Assert.Equal(True, ExecutaEm("banco_principal", "SELECT ""cupom cancelado"" FROM movimentocupomfiscalcabecalho WHERE empresa = 151 AND ""numero do cupom"" = 31"))
    End Sub
    <Fact>
    Public Sub Corrige3CasasDecimaisTruncaPrecoETotal()
        InsereEm("banco_principal", "movimentocupomfiscalcabecalho", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 40, "data", lDia, "data do cupom", lDia,
                 "hora", New TimeSpan(10, 0, 0), "valor recebido", 12.35D)
        ' 12,35 is 10 x 1,2345 = 12,345 rounded; the correction truncates the price first and
        ' recomputes.
        InsereEm("banco_principal", "movimentocupomfiscalitem", "empresa", 151, "codigo da ecf", 1, "numero do cupom", 40, "data", lDia, "ordem", 1,
                 "valor unitario", 1.2345D, "quantidade", 10D, "valor total", 12.35D)

        Using lDialogos As New Dialogos("OK")
            PeloMenu("01/03/2019", "31/03/2019", Sub(f) f.Corrige3CasasDecimaisPosto55ToolStripMenuItem.PerformClick())
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("Processamento concluído com sucesso!"))
        End Using
        ' 1,2345 becomes 1,23, the item 10 x 1,23 and the cupom the sum of its items.
        Assert.Equal(12.3D, CDec(ExecutaEm("banco_principal", "SELECT ""valor total"" FROM movimentocupomfiscalitem WHERE empresa = 151 AND ""numero do cupom"" = 40")))
        Assert.Equal(12.3D, CDec(ExecutaEm("banco_principal", "SELECT ""valor recebido"" FROM movimentocupomfiscalcabecalho WHERE empresa = 151 AND ""numero do cupom"" = 40")))
    End Sub
End Class
