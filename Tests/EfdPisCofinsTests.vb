Imports Npgsql
Imports SpedGerador

''' <summary>
''' Test data of the Gerador tests (companies 111-119), written straight to PostgreSQL.
''' Company 111 is a head office (regime R) with branch 112; in January 2019 111 buys product 1
''' on an NF-e (PIS 1,65 / COFINS 7,60) and 112 sells it on a cupom (PIS 3,30 / COFINS 15,20;
''' a cupom item's Valor PIS/COFINS hold the base, as C481/C485 read them).
''' </summary>
Friend Module DadosGerador
    ''' <summary>
    ''' Connection string of the central PostgreSQL database. Executa opens a new connection with it
    ''' on every call, so no connection or transaction is shared between the statements of a test.
    ''' </summary>
    Friend Const BANCO As String = "Host=127.0.0.1;Username=sped;Password=sped;Database=banco_principal"
    Friend Const CNPJ_MATRIZ As String = "11111111000111"

    Friend Function Executa(pSql As String, ParamArray pValores() As Object) As Object
        Using lConn As New NpgsqlConnection(BANCO)
            lConn.Open()
            Using lCmd As New NpgsqlCommand(pSql, lConn)
                For i As Integer = 0 To pValores.Length - 1
                    lCmd.Parameters.AddWithValue("p" & i, pValores(i))
                Next
                Return lCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>INSERT INTO pTabela; pCampos alternates column name and value.</summary>
    Friend Sub Insere(pTabela As String, ParamArray pCampos() As Object)
        ' Even positions hold the column names. Each name is wrapped in double quotes, so names
        ' with spaces, such as "razao social", are valid PostgreSQL identifiers.
        Dim lNomes = pCampos.Where(Function(c, i) i Mod 2 = 0).Select(Function(c) """" & CStr(c) & """")
        ' Odd positions hold the values, so pCampos needs an even length. Otherwise the last name
        ' has no value and the INSERT lists more columns than values.
        Dim lValores = pCampos.Where(Function(c, i) i Mod 2 = 1).ToArray
        ' For example, Insere("t", "a", 1, "b", 2) becomes INSERT INTO t ("a","b") VALUES
        ' (@p0,@p1) with p0 = 1 and p1 = 2. The placeholder index equals the value's position in
        ' lValores, which is the index Executa binds.
        Executa("INSERT INTO " & pTabela & " (" & String.Join(",", lNomes) & ") VALUES (" & String.Join(",", lValores.Select(Function(v, i) "@p" & i)) & ")", lValores)
    End Sub

    ''' <summary>
    ''' Deletes the test rows in order. First go the rows that companies 111-119 own in each
    ''' movement and register table, then the companies themselves, then the accountant, city and
    ''' unit that CriaDados adds. The test class's constructor (through CriaDados) and its Dispose
    ''' both call this, so a test starts and ends without these rows.
    ''' </summary>
    Friend Sub Limpa()
        For Each lTabela In {"produto", "produtogrupo", "fornecedor", "cliente", "movimentonotafiscalcabecalho", "movimentonotafiscalitem",
                             "equipamentoecf", "movimentoreducaoz", "movimentocupomfiscalcabecalho", "movimentocupomfiscalitem", "movimentouploadsped"}
            Executa("DELETE FROM " & lTabela & " WHERE empresa BETWEEN 111 AND 119")
        Next
        Executa("DELETE FROM empresa WHERE codigo BETWEEN 111 AND 119")
        Executa("DELETE FROM contabilista WHERE codigo = 111")
        Executa("DELETE FROM cidadeibge WHERE codigo = '9911101'")
        Executa("DELETE FROM unidademedida WHERE codigo = 'U11'")
        ' The emailpadrao rows that refer to types 111 and 112 are deleted before those types in
        ' tipoemailpadrao.
        Executa("DELETE FROM emailpadrao WHERE ""codigo do tipo de email"" IN (111, 112)")
        Executa("DELETE FROM tipoemailpadrao WHERE codigo IN (111, 112)")
    End Sub

    ''' <summary>
    ''' Starts with Limpa, so rows left by an interrupted run are removed before the same keys are
    ''' inserted again.
    ''' </summary>
    Friend Sub CriaDados()
        Limpa()
        ' Every note, reduction and receipt uses this one date. It falls inside the period that
        ' AbreForm types.
        Dim lData As Date = #1/10/2019#
        Insere("cidadeibge", "codigo", "9911101", "nome", "CIDADE TESTE GERADOR", "uf", "RJ")
        Insere("unidademedida", "codigo", "U11", "descricao", "UNIDADE TESTE")
        Insere("contabilista", "codigo", 111, "nome", "CONTADOR TESTE", "crc", "RJ1", "cidade", "CIDADE TESTE GERADOR", "estado", "RJ", "email", "contador111@teste.com.br")
        ' Both companies get the same group 1 and product 1. Only 111 has "matriz" set, and each
        ' company's "filiais" names the other, followed by the "|@|" separator.
        For Each lCodigo In {111, 112}
            Insere("empresa", "codigo", lCodigo, "razao social", "EMPRESA TESTE " & lCodigo, "nome fantasia", "TESTE " & lCodigo, "cidade", "CIDADE TESTE GERADOR",
                   "estado", "RJ", "cnpj", If(lCodigo = 111, CNPJ_MATRIZ, "11111111000212"), "tipo de empresa posto", True, "codigo do contabilista", 111,
                   "matriz", lCodigo = 111, "filiais", If(lCodigo = 111, "112|@|", "111|@|"), "tipo de regime tributario", "R", "email", "empresa111@teste.com.br")
            ' Entry CST 50 and exit CST 01 with rates 1,65 and 7,6. These are the values
            ' RecalculaPisCofinsPeloGrupoEPeloCfop expects to be copied back onto a note item.
            Insere("produtogrupo", "empresa", lCodigo, "codigo", 1, "nome", "GRUPO", "cst pis entrada", "50", "cst cofins entrada", "50",
                   "cst pis saida", "01", "cst cofins saida", "01", "aliquota pis", 1.65D, "aliquota cofins", 7.6D)
            Insere("produto", "empresa", lCodigo, "codigo", 1, "nome", "PRODUTO TESTE", "unidade", "U11", "codigo ncm", "22021000", "codigo do grupo", 1)
        Next
        ' Supplier 5 is the participant that note 901's header and items point to through "codigo
        ' do participante".
        Insere("fornecedor", "empresa", 111, "codigo", 5, "nome", "FORNECEDOR TESTE", "cnpj", "22222222000122", "cidade", "CIDADE TESTE GERADOR", "estado", "RJ")
        ' The totals are consistent: PIS 1,65 = 100 × 1,65% and COFINS 7,60 = 100 × 7,6%.
        ' InsereItem gives the item the same amounts.
        Insere("movimentonotafiscalcabecalho", "empresa", 111, "entrada", True, "codigo do participante", 5, "codigo do modelo", "55", "serie", "1", "numero", "901",
               "data da emissao", lData, "data da entrada ou saida", lData, "valor total", 100D, "valor produtos", 100D, "valor pis", 1.65D, "valor cofins", 7.6D)
        ' Item 1 with CFOP 1102. The test at 179 reads this CFOP back from C170.
        InsereItem(1, "1102", 1.65D, 7.6D)
        ' The ECF of branch 112 is cash register 1. The reduction ("ecf numero") and the receipt
        ' ("codigo da ecf") both refer to it by that number.
        Insere("equipamentoecf", "empresa", 112, "codigo do modelo", "2D", "modelo do equipamento", "ECF TESTE", "numero de serie", "SERIE1", "numero do caixa", 1)
        Insere("movimentoreducaoz", "empresa", 112, "data", lData, "numero", 10, "ecf numero", 1, "contador de reducoes z", 1, "valor contabil", 200D)
        Insere("movimentocupomfiscalcabecalho", "empresa", 112, "codigo da ecf", 1, "numero do cupom", 1, "data", lData, "data do cupom", lData, "valor recebido", 200D)
        ' "valor pis" and "valor cofins" hold the base, 200. With rates 1,65 and 7,6 this gives
        ' 200 × 1,65% = 3,30 and 200 × 7,6% = 15,20, the debits the first test expects in M200 and
        ' M600.
        Insere("movimentocupomfiscalitem", "empresa", 112, "codigo da ecf", 1, "numero do cupom", 1, "data", lData, "ordem", 1, "codigo do produto", 1,
               "quantidade", 2D, "valor total", 200D, "cst pis", "01", "cst cofins", "01", "aliquota pis", 1.65D, "aliquota cofins", 7.6D, "valor pis", 200D, "valor cofins", 200D, "cfop", "5102")
    End Sub

    ''' <summary>An item of note 901 of company 111 (R$ 100,00 of product 1).</summary>
    Friend Sub InsereItem(pOrdem As Integer, pCfop As String, pPis As Decimal, pCofins As Decimal)
        ' Uses the same date, model, series, number and participant as the header from CriaDados,
        ' so the item belongs to note 901.
        Dim lData As Date = #1/10/2019#
        ' A positive amount sets CST 50, base 100 and the group's rate. Zero sets CST 0, base 0
        ' and rate 0. For example, InsereItem(2, "1403", 1.65D, 7.6D) gives CST 50, base 100, rate
        ' 1,65 and PIS 1,65.
        Insere("movimentonotafiscalitem", "empresa", 111, "data da emissao", lData, "data da entrada", lData, "codigo do modelo", "55", "serie", "1", "numero", "901",
               "codigo do participante", 5, "ordem", pOrdem, "entrada", True, "cfop", pCfop, "codigo do produto", 1, "quantidade", 1D, "valor unitario", 100D, "valor total", 100D,
               "cst pis", If(pPis > 0, 50, 0), "valor bc pis", If(pPis > 0, 100D, 0D), "aliquota pis", If(pPis > 0, 1.65D, 0D), "valor pis", pPis,
               "cst cofins", If(pCofins > 0, 50, 0), "valor bc cofins", If(pCofins > 0, 100D, 0D), "aliquota cofins", If(pCofins > 0, 7.6D, 0D), "valor cofins", pCofins)
    End Sub

    ''' <summary>Opens the form as the menu does, on company pEmpresa and January 2019.</summary>
    Friend Function AbreForm(pEmpresa As Short) As GeraArquivoEfdPisCofins
        ' The form is shown before its fields are filled in. The caller owns it and disposes it
        ' through Using.
        Dim lForm As New GeraArquivoEfdPisCofins
        lForm.Show()
        ' SelectedValue takes the company code. The dates are typed as day/month/year text.
        lForm.cboEmpresa.SelectedValue = pEmpresa
        lForm.txtDataInicial.Text = "01/01/2019"
        lForm.txtDataFinal.Text = "31/01/2019"
        Return lForm
    End Function

    ''' <summary>Files of company 111 in c:\Arquivos_FendaNix (under Mono ./c:/Arquivos_FendaNix, made here).</summary>
    Friend Function ArquivosDaMatriz() As String()
        ' CreateDirectory does nothing if the folder exists. Calling it here keeps GetFiles from
        ' throwing on a first run, when the folder does not exist yet.
        IO.Directory.CreateDirectory("c:/Arquivos_FendaNix")
        ' Only names that contain the head office's CNPJ match, so files generated for the branch
        ' are left out.
        Return IO.Directory.GetFiles("c:/Arquivos_FendaNix", "*" & CNPJ_MATRIZ & "*")
    End Function
End Module

''' <summary>
''' xUnit creates a new instance for each test. The constructor and Dispose therefore run around
''' every test, and the tests share no state except the database and the output folder.
''' </summary>
Public Class EfdPisCofinsTests
    Implements IDisposable

    Public Sub New()
        CriaDados()
        ' Generated files are not removed by Dispose but here, before each test. The .Single calls
        ' below then see only the file the current test produced.
        Array.ForEach(ArquivosDaMatriz(), Sub(f) IO.File.Delete(f))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Limpa()
    End Sub

    <Fact>
    Public Sub OkGeraArquivoDaMatrizComFilial()
        ' Dialogos answers "OK" to every modal dialog, including the final success message. The
        ' timer keeps ticking inside the modal loop, so PerformClick returns only after the
        ' generation and its dialogs are done.
        Using lForm = AbreForm(111), lDialogos As New Dialogos("OK")
            lForm.btnOk.PerformClick()
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("Gerado com Sucesso"))
        End Using
        ' Single fails unless exactly one head office file was written.
        Dim lLinhas = IO.File.ReadAllLines(ArquivosDaMatriz().Single)
        ' Each line starts with "|", so the split gives an empty element 0 and the register code
        ' at index 1. For example, "|0140|111|…" splits into {"", "0140", "111", …}, so c(2) is
        ' the first field after the code.
        Dim lCampos = Function(pReg As String) lLinhas.Where(Function(l) l.StartsWith("|" & pReg & "|")).Select(Function(l) l.Split("|"c)).ToList
        Assert.Equal("0", lCampos("0000").Single()(3))
        ' Assert.Equal compares sequences in order, so the 0140 lines must come for 111 first and
        ' then for 112.
        Assert.Equal({"111", "112"}, lCampos("0140").Select(Function(c) c(2)))
        ' Index 8 of C100 holds the note number and index 11 of C170 holds the CFOP, both set in
        ' CriaDados and InsereItem.
        Assert.Equal("901", lCampos("C100").Single()(8))
        Assert.Equal("1102", lCampos("C170").Single()(11))
        ' Debit = the cupom items' PIS/COFINS, credit = the note items', due = their difference.
        Dim lM200 = lCampos("M200").Single, lM600 = lCampos("M600").Single
        ' Index 2 = 200 × 1,65% = 3,30; index 3 = 100 × 1,65% = 1,65; index 13 = 3,30 − 1,65 =
        ' 1,65. The file writes decimals with a comma.
        Assert.Equal({"3,30", "1,65", "1,65"}, {lM200(2), lM200(3), lM200(13)})
        ' The same trace for COFINS: 200 × 7,6% = 15,20 and 100 × 7,6% = 7,60, leaving 15,20 −
        ' 7,60 = 7,60.
        Assert.Equal({"15,20", "7,60", "7,60"}, {lM600(2), lM600(3), lM600(13)})
        ' Every register code in the file needs a 9900 line with its exact line count. The 9900
        ' lines are grouped too, so the count in "|9900|9900|n|" must include the 9900 lines
        ' themselves.
        For Each lGrupo In lLinhas.GroupBy(Function(l) l.Split("|"c)(1))
            Assert.Contains("|9900|" & lGrupo.Key & "|" & lGrupo.Count & "|", lLinhas)
        Next
        ' The last line must be 9999, carrying the total number of lines in the file, itself
        ' included.
        Assert.Equal("|9999|" & lLinhas.Length & "|", lLinhas.Last)
    End Sub

    <Fact>
    Public Sub OkGeraM500DaCofinsPelosTotaisDaCofins()
        ' PIS credit 5,00 above its debit 3,30, COFINS credit 7,60 below its debit 15,20: all of the COFINS credit is used.
        Executa("UPDATE movimentonotafiscalitem SET ""valor pis"" = 5 WHERE empresa = 111")
        Using lForm = AbreForm(111), lDialogos As New Dialogos("OK")
            lForm.btnOk.PerformClick()
        End Using
        Dim lM500 = IO.File.ReadAllLines(ArquivosDaMatriz().Single).Single(Function(l) l.StartsWith("|M500|")).Split("|"c)
        ' Fields 13 to 15 of M500 must read 0, 7,60 and 0,00. This is the whole COFINS credit of
        ' 7,60 used against its debit of 15,20, with nothing carried over. The PIS surplus of 5,00
        ' − 3,30 does not change these COFINS fields.
        Assert.Equal({"0", "7,60", "0,00"}, {lM500(13), lM500(14), lM500(15)})
    End Sub

    <Fact>
    Public Sub OkRecusaEmpresaFilial()
        ' Company 112 has "matriz" unset, so the form must refuse it.
        Using lForm = AbreForm(112), lDialogos As New Dialogos("OK")
            lForm.btnOk.PerformClick()
            ' Single also requires that the refusal is the only dialog shown.
            Assert.Contains("Esta é uma empresa filial, favor gerar pela matriz!", lDialogos.Mensagens.Single)
        End Using
        ' No file carrying the branch's CNPJ may be written.
        Assert.Empty(IO.Directory.GetFiles("c:/Arquivos_FendaNix", "*11111111000212*"))
    End Sub

    <Fact>
    Public Sub RecalculaPisCofinsPeloGrupoEPeloCfop()
        ' Item 1 loses its CST, base and amounts but keeps its rates. Recalculation must restore
        ' them from product 1's group.
        Executa("UPDATE movimentonotafiscalitem SET ""cst pis"" = 0, ""valor pis"" = 0, ""valor bc pis"" = 0, ""cst cofins"" = 0, ""valor cofins"" = 0 WHERE empresa = 111")
        ' Item 2 has full amounts but CFOP 1403. Its expected result shows the CFOP overriding the
        ' group.
        InsereItem(2, "1403", 1.65D, 7.6D)
        Using lForm = AbreForm(111), lDialogos As New Dialogos("OK")
            lForm.btnRecalculaPisCofins.PerformClick()
        End Using
        ' concat_ws joins the columns in PostgreSQL's text form. Numerics therefore appear with a
        ' period and four decimals, unlike the comma used in the generated file.
        Dim lItem = Function(pOrdem As Integer) CStr(Executa("SELECT concat_ws(';', ""cst pis"", ""valor bc pis"", ""aliquota pis"", ""valor pis"", ""cst cofins"", ""valor bc cofins"", ""valor cofins"") FROM movimentonotafiscalitem WHERE empresa = 111 AND ordem = @p0", pOrdem))
        ' Item 1 gets back the group's entry CST 50, base 100, rate 1,65, PIS 1,65 and COFINS
        ' 7,60.
        Assert.Equal("50;100.0000;1.6500;1.6500;50;100.0000;7.6000", lItem(1))
        ' With CFOP 1403, item 2 gets CST 70 and every value zeroed, even though it was inserted
        ' with credits.
        Assert.Equal("70;0.0000;0.0000;0.0000;70;0.0000;0.0000", lItem(2))
    End Sub
End Class
