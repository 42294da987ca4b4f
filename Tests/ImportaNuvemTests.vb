Imports SpedServidor

Public Class ImportaNuvemTests
    Implements IDisposable

    ''' <summary>
    ''' CriaEmpresas clears companies 141-149 and creates 141 (on sgp_data) and 142 (on sgp). The
    ''' rows below are the source data each station's database offers.
    ''' </summary>
    Public Sub New()
        CriaEmpresas()
        InsereEm("sgp_data", "cliente", "codigo", 14101, "razao social", "CLIENTE SGP", "cgc", "14141414000100", "cidade", "GOIANIA", "uf", "go")
        InsereEm("sgp_data", "fornecedor", "empresa", 141, "codigo", 14101, "razao social", "FORNECEDOR SGP", "cgc", "14141414000200", "telefone", "06233334444")
        ' Supplier 14102 belongs to company 149. The last assertion requires that it is never
        ' copied to the central database.
        InsereEm("sgp_data", "fornecedor", "empresa", 149, "codigo", 14102, "razao social", "FORNECEDOR DE OUTRA EMPRESA")
        InsereEm("sgp_data", "produto", "codigo", 14101, "nome", "PRODUTO SGP", "codigo anp", "810101001")
        InsereEm("sgp", "cliente", "codigo", 14201, "razao_social", "CLIENTE PG", "cgc", "14141414000300")
        InsereEm("sgp", "fornecedor", "codigo", 14201, "razao_social", "FORNECEDOR PG", "cgc", "14141414000400")
        ' In sgp, products are keyed by "subcodigo" and clients and suppliers by "codigo".
        InsereEm("sgp", "produto", "subcodigo", 14201, "descricao", "PRODUTO PG", "codigo_grupo", 3)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LimpaNuvem()
    End Sub

    <Theory>
    <InlineData(141S, 14101, "CLIENTE SGP", "FORNECEDOR SGP", "PRODUTO SGP")>
    <InlineData(142S, 14201, "CLIENTE PG", "FORNECEDOR PG", "PRODUTO PG")>
    Public Sub MenuAbreImportacaoQueCopiaClienteFornecedorEProduto(pEmpresa As Short, pCodigo As Integer, pCliente As String, pFornecedor As String, pProduto As String)
        ' The menu must be shown before its menu item is clicked. Dialogos answers every message
        ' box with OK while the menu is open.
        Using lDialogos As New Dialogos("OK"), lMenu As New MenuServidor
            lMenu.Show()
            ' The menu opens the form modally: it is driven (all three rows ticked) while it is open, then closed.
            Using QuandoAbrir(Of ImportaNuvemParaCliente)(Sub(f)
                                                              f.cboEmpresa.SelectedValue = pEmpresa
                                                              f.btnImportaTabelaSelecionada.PerformClick()
                                                              ' Closing the form ends the modal loop, so the menu
                                                              ' item's PerformClick below returns.
                                                              f.Close()
                                                          End Sub)
                lMenu.ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem.PerformClick()
            End Using
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("Importação das Tabelas selecionadas concluída!"))
        End Using
        Dim lFiltro = " WHERE empresa = @p0 AND codigo = @p1"
        Assert.Equal(pCliente, ExecutaEm("banco_principal", "SELECT nome FROM cliente" & lFiltro, pEmpresa, pCodigo))
        Assert.Equal(pFornecedor, ExecutaEm("banco_principal", "SELECT nome FROM fornecedor" & lFiltro, pEmpresa, pCodigo))
        ' The product code is passed as a Short, as the other tests do for produto codes.
        Assert.Equal(pProduto, ExecutaEm("banco_principal", "SELECT nome FROM produto" & lFiltro, pEmpresa, CShort(pCodigo)))
        ' COUNT(*) returns a PostgreSQL bigint, so the expected value is a Long.
        Assert.Equal(0L, ExecutaEm("banco_principal", "SELECT COUNT(*) FROM fornecedor WHERE codigo = 14102"))
    End Sub
End Class
