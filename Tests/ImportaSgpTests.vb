Imports SpedServidor

''' <summary>
''' MenuServidor's "Importação das Tabelas Selecionadas" on made-up SGP data (companies 121-123): 121 is a station on SQL
''' Server (sgp_data), 122 one on PostgreSQL (sgp), 123 a SQL Server station whose CNPJ differs from the company's.
''' </summary>
Public Class ImportaSgpTests
    Implements IDisposable

    ''' <summary>
    ''' Central tables whose rows for companies 121-123 Dispose removes.
    ''' </summary>
    Private Shared ReadOnly lAzure As String() = {"cliente", "fornecedor", "produto", "produtogrupo", "movimentocupomfiscalcabecalho", "movimentocupomfiscalitem",
                                                 "movimentoreducaoz", "movimentobico", "movimentocartao", "administradoracartao"}
    ''' <summary>
    ''' SGP movement tables in sgp_data cleared by company.
    ''' </summary>
    Private Shared ReadOnly lSgp As String() = {"fornecedor", "movimento_cupom_fiscal", "movimento_cupom_fiscal_item", "mapa_resumo", "movimento_bomba_lmc", "movimento_cartao_credito"}

    Public Sub New()
        ' Clears leftovers of an earlier run before the companies are inserted.
        Dispose()
        Empresa(121, "SQLSERVER", "1433", "sgp_data", "12121212000121")
        Empresa(122, "POSTGRESQL", "5432", "sgp", "12121212000122")
        Empresa(123, "SQLSERVER", "1433", "sgp_data", "12121212000123")
        ' Station 121's own record carries its company's CNPJ, while 123's carries a different
        ' one. CnpjDiferenteDoPostoRecusaImportacao relies on that mismatch.
        InsereEm("sgp_data", "empresas", "codigo", 121, "cgc", "12121212000121")
        InsereEm("sgp_data", "empresas", "codigo", 123, "cgc", "99999999000199")
    End Sub

    Private Shared Sub Empresa(pCodigo As Short, pTipo As String, pPorta As String, pBanco As String, pCnpj As String)
        ' "codigo bd" repeats the company code, and the remaining columns point the import at the
        ' chosen database on the local host.
        InsereEm("banco_principal", "empresa", "codigo", pCodigo, "razao social", "POSTO SGP " & pCodigo, "nome fantasia", "SGP " & pCodigo, "cnpj", pCnpj,
                 "tipo de empresa posto", True, "codigo bd", pCodigo, "tipo bd", pTipo, "ip bd", "127.0.0.1", "porta bd", pPorta, "nome bd", pBanco,
                 "usuario bd", "sped", "senha bd", "sped")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Central rows go first, then the sgp_data rows by company and by the code range
        ' 12100-12399, then the individual sgp codes used by the PostgreSQL test.
        For Each lTabela In lAzure
            ExecutaEm("banco_principal", "DELETE FROM " & lTabela & " WHERE empresa BETWEEN 121 AND 123")
        Next
        ExecutaEm("banco_principal", "DELETE FROM empresa WHERE codigo BETWEEN 121 AND 123")
        For Each lTabela In lSgp
            ExecutaEm("sgp_data", "DELETE FROM " & lTabela & " WHERE empresa BETWEEN 121 AND 123")
        Next
        For Each lTabela In {"empresas", "grupo", "aliquota"}
            ExecutaEm("sgp_data", "DELETE FROM " & lTabela & " WHERE codigo BETWEEN 121 AND 123")
        Next
        ExecutaEm("sgp_data", "DELETE FROM cliente WHERE codigo BETWEEN 12100 AND 12399")
        ExecutaEm("sgp_data", "DELETE FROM produto WHERE codigo BETWEEN 12100 AND 12399")
        ' 16001 lies outside the 12100-12399 range, so it is listed by code.
        ExecutaEm("sgp", "DELETE FROM cliente WHERE codigo IN (16001, 12202)")
        ExecutaEm("sgp", "DELETE FROM fornecedor WHERE codigo = 12201")
        ExecutaEm("sgp", "DELETE FROM produto WHERE subcodigo = 12201")
        ExecutaEm("sgp", "DELETE FROM grupo WHERE codigo = 122")
    End Sub

    ''' <summary>Picks the company and January 2019, ticks the rows (all if none given) and presses the import button.</summary>
    Private Shared Function Importa(pEmpresa As Short, ParamArray pLinhas() As String) As List(Of String)
        ' Every dialog gets OK. Mensagens is returned after the Using ends, since the list
        ' survives Dispose.
        Using lDialogos As New Dialogos("OK"), lMenu As New MenuServidor
            lMenu.Show()
            lMenu.cboEmpresa.SelectedValue = pEmpresa
            lMenu.txtDataInicial.Text = "01/01/2019"
            lMenu.txtDataFinal.Text = "31/01/2019"
            ' Marking everything happens only when no rows are named. Named rows are then ticked
            ' one by one in column 0, matching the title in column 1.
            If pLinhas.Length = 0 Then lMenu.btnMarcar.PerformClick()
            For Each lLinha As DataGridViewRow In lMenu.dtgvTabela.Rows
                If pLinhas.Contains(CStr(lLinha.Cells(1).Value)) Then lLinha.Cells(0).Value = True
                ' With an empty cloud there is nothing to update yet.
                If CStr(lLinha.Cells(1).Value).EndsWith("(Atualização)") AndAlso pLinhas.Length = 0 Then lLinha.Cells(0).Value = False
            Next
            lMenu.btnImportaTabelaSelecionada.PerformClick()
            Return lDialogos.Mensagens
        End Using
    End Function

    ''' <summary>A value of the central database; @p0 is the company.</summary>
    Private Shared Function Azure(pSql As String, ParamArray pValores() As Object) As Object
        ' Appends the company filter, so pValores(0) must be the company and the other values
        ' start at @p1.
        Return ExecutaEm("banco_principal", pSql & " AND empresa = @p0", pValores)
    End Function

    <Fact>
    Public Sub SqlServerImportaTodasAsTabelas()
        InsereEm("sgp_data", "cliente", "codigo", 12101, "razao social", "CLIENTE SGP", "cgc", "12121212000101", "cidade", "goiania", "uf", "go",
                 "telefone", "06232321234", "data da alteracao", #1/5/2019#)
        InsereEm("sgp_data", "cliente", "codigo", 12102, "razao social", "CLIENTE ANTIGO", "data da alteracao", #1/1/2019#)
        InsereEm("sgp_data", "fornecedor", "empresa", 121, "codigo", 12101, "razao social", "FORNECEDOR SGP", "cgc", "12121212000201")
        InsereEm("sgp_data", "produto", "codigo", 12101, "nome", "GASOLINA COMUM", "unidade", "LT", "codigo do grupo", 121, "tipo de combustivel", "GC")
        InsereEm("sgp_data", "aliquota", "codigo", 121, "aliquota do imposto", 17D)
        For lOrdem As Short = 1 To 2 ' the SGP repeats the receipt's header on every item row
            ' Both copies of the header have the same key. The total of 50 asserted at 405 shows
            ' that only one copy reaches movimentocupomfiscalcabecalho.
            InsereEm("sgp_data", "movimento_cupom_fiscal", "empresa", 121, "codigo da ecf", 1, "data", #1/10/2019#, "numero do cupom", 500, "ordem", lOrdem,
                     "valor recebido", 50D, "periodo", "1")
        Next
        InsereEm("sgp_data", "movimento_cupom_fiscal_item", "empresa", 121, "codigo da ecf", 1, "data", #1/10/2019#, "numero do cupom", 500, "ordem", 1,
                 "codigo do produto", 12101, "quantidade", 10D, "valor unitario", 5D, "valor total", 50D, "codigo da aliquota", 121, "codigo do grupo", 121)
        ' Imported into movimentoreducaoz; 407 checks the total and the note by reduction number
        ' 45.
        InsereEm("sgp_data", "mapa_resumo", "empresa", 121, "data", #1/10/2019#, "numero", 45, "ecf numero", 1, "valor contabil", 1234.56D, "icms 17", 1000D,
                 "observacao 1", "OBS")
        ' Expected in movimentobico: sale 80, calibration 20 and final reading 1100. Sale 80
        ' equals 100 − 20, which here also equals 1100 − 1000 − 20.
        InsereEm("sgp_data", "movimento_bomba_lmc", "empresa", 121, "data", #1/10/2019#, "codigo da bomba", 1, "codigo do bico", 3, "codigo do tanque", 2,
                 "codigo do produto", 12101, "tipo de combustivel", "GC", "abertura", 1000D, "encerrante", 1100D, "afericao", 20D, "quantidade da saida", 100D)
        ' The card company row in the central database maps credit card code 12 to card company 5.
        ' The card movement at 396 uses code 12, so 409 expects company 5 and credito true.
        InsereEm("banco_principal", "administradoracartao", "empresa", 121, "codigo", 5, "codigo cartao debito", 11, "codigo cartao credito", 12)
        InsereEm("sgp_data", "movimento_cartao_credito", "empresa", 121, "codigo do cartao", 12, "data de emissao", #1/10/2019#, "periodo", "1",
                 "numero do lancamento", 7, "data do vencimento", #2/10/2019#, "valor", 80D, "numero do cartao", "5555444433332222", "nome", "FULANO", "numero da ilha", 1)

        Dim lMensagens = Importa(121)
        Assert.DoesNotContain(lMensagens, Function(m) m.Contains("Erro"))
        Assert.Contains(lMensagens, Function(m) m.Contains("Importação das Tabelas selecionadas concluída!"))
        ' The leading zero of the phone number is not kept.
        Assert.Equal("6232321234", Azure("SELECT telefone FROM cliente WHERE codigo = @p1", 121S, 12101))
        Assert.Equal("FORNECEDOR SGP", Azure("SELECT nome FROM fornecedor WHERE codigo = @p1", 121S, 12101))
        Assert.Equal("LT", Azure("SELECT unidade FROM produto WHERE codigo = @p1", 121S, 12101S))
        Assert.Equal(50D, CDec(Azure("SELECT SUM(""valor recebido"") FROM movimentocupomfiscalcabecalho WHERE ""numero do cupom"" = @p1", 121S, 500)))
        ' The rate 17 comes from aliquota 121 and the unit LT from product 12101. Numerics are
        ' shown in PostgreSQL's text form.
        Assert.Equal("17.0000|LT|50.0000", Azure("SELECT ""aliquota icms"" || '|' || ""unidade de medida"" || '|' || ""valor total"" FROM movimentocupomfiscalitem WHERE ordem = @p1", 121S, 1S))
        Assert.Equal("1234.5600|OBS", Azure("SELECT ""valor contabil"" || '|' || ""observacao 1"" FROM movimentoreducaoz WHERE numero = @p1", 121S, 45))
        Assert.Equal("80.0000|20.0000|1100.0000", Azure("SELECT venda || '|' || afericao || '|' || ""leitura final"" FROM movimentobico WHERE ""codigo do bico"" = @p1", 121S, 3S))
        ' Only the last four digits of the card number are expected in the partial-number column.
        Assert.Equal("5|true|2222|80.0000", Azure("SELECT ""codigo da adm"" || '|' || credito || '|' || ""numero parcial do cartao"" || '|' || valor FROM movimentocartao WHERE ""numero do lancamento"" = @p1", 121S, 7S))

        ' Atualização: only the clients changed since the newest change already in the cloud.
        ExecutaEm("sgp_data", "UPDATE cliente SET ""razao social"" = 'CLIENTE ALTERADO', ""data da alteracao"" = '2019-01-20' WHERE codigo = 12101")
        ' 12102's name changes but its change date does not, so the update must leave its cloud
        ' row as it was.
        ExecutaEm("sgp_data", "UPDATE cliente SET ""razao social"" = 'NAO VEM' WHERE codigo = 12102")
        Assert.Contains(Importa(121, "Cliente (Atualização)"), Function(m) m.Contains("concluída"))
        Assert.Equal("CLIENTE ALTERADO", Azure("SELECT nome FROM cliente WHERE codigo = @p1", 121S, 12101))
        Assert.Equal("CLIENTE ANTIGO", Azure("SELECT nome FROM cliente WHERE codigo = @p1", 121S, 12102))
    End Sub

    <Fact>
    Public Sub PostgreSqlImportaClienteFornecedorProdutoEGrupo()
        InsereEm("sgp", "cliente", "codigo", 16001, "razao_social", "CLIENTE PG", "cgc", "12121212000301", "data_alteracao", #1/5/2019#)
        InsereEm("sgp", "cliente", "codigo", 12202, "razao_social", "CLIENTE PG 12202", "data_alteracao", #1/5/2019#)
        InsereEm("sgp", "fornecedor", "codigo", 12201, "razao_social", "FORNECEDOR PG", "cgc", "12121212000401")
        ' The product's "subcodigo" becomes the code in the central database, and "codigo_grupo"
        ' becomes "codigo do grupo" (checked at 431).
        InsereEm("sgp", "produto", "subcodigo", 12201, "descricao", "DIESEL PG", "codigo_grupo", 122)
        InsereEm("sgp", "grupo", "codigo", 122, "descricao", "COMBUSTIVEIS PG")

        ' The rows are named explicitly, so no (Atualização) row and nothing else is imported.
        Assert.Contains(Importa(122, "Cliente (Completo)", "Fornecedor (Completo)", "Produto (Completo)", "Grupo"), Function(m) m.Contains("concluída"))
        Assert.Equal("CLIENTE PG", Azure("SELECT nome FROM cliente WHERE codigo = @p1", 122S, 16001))
        Assert.Equal("CLIENTE PG 12202", Azure("SELECT nome FROM cliente WHERE codigo = @p1", 122S, 12202))
        Assert.Equal("FORNECEDOR PG", Azure("SELECT nome FROM fornecedor WHERE codigo = @p1", 122S, 12201))
        Assert.Equal(122S, CShort(Azure("SELECT ""codigo do grupo"" FROM produto WHERE codigo = @p1", 122S, 12201S)))
        Assert.Equal("COMBUSTIVEIS PG", Azure("SELECT nome FROM produtogrupo WHERE codigo = @p1", 122S, 122S))

        ' In sgp the change date column is data_alteracao. Moving it later makes the update pick
        ' up the new name.
        ExecutaEm("sgp", "UPDATE cliente SET razao_social = 'CLIENTE PG ALTERADO', data_alteracao = '2019-01-20' WHERE codigo = 16001")
        Assert.Contains(Importa(122, "Cliente (Atualização)"), Function(m) m.Contains("concluída"))
        Assert.Equal("CLIENTE PG ALTERADO", Azure("SELECT nome FROM cliente WHERE codigo = @p1", 122S, 16001))
    End Sub

    <Fact>
    Public Sub CnpjDiferenteDoPostoRecusaImportacao()
        ' A client exists, so the only reason for importing nothing is the CNPJ mismatch.
        InsereEm("sgp_data", "cliente", "codigo", 12301, "razao social", "CLIENTE 123")
        Dim lMensagens = Importa(123, "Cliente (Completo)")
        Assert.Contains(lMensagens, Function(m) m.Contains("O CNPJ da empresa selecionada não confere"))
        Assert.DoesNotContain(lMensagens, Function(m) m.Contains("concluída"))
        Assert.Equal(0L, ExecutaEm("banco_principal", "SELECT COUNT(*) FROM cliente WHERE empresa = 123"))
    End Sub
End Class
