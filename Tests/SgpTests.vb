Imports Npgsql

''' <summary>
''' BrabeRio's SGP classes over the OLE DB stand-in, with SQLOLEDB strings as SpedServidor
''' builds them from an Empresa row, and the SGP PostgreSQL database. Test codes 95-99.
''' </summary>
Public Class SgpTests

    Private Shared Function StringSgp(pCatalogo As String) As String
        Return "PROVIDER=SQLOLEDB.1;DATA SOURCE=127.0.0.1,1433;INITIAL CATALOG=" & pCatalogo & ";USER ID=sped;PASSWORD=sped;"
    End Function

    ' Test data goes straight to PostgreSQL, apart from the code under test.
    Private Shared Sub Pg(pBanco As String, pSQL As String, ParamArray pValores() As Object)
        ' Each call opens and closes its own connection, so every setup statement is done before
        ' the code under test runs.
        Using lConn As New NpgsqlConnection("Server=127.0.0.1;Port=5432;Database=" & pBanco & ";User Id=sped;Password=sped;")
            lConn.Open()
            Using lCmd As New NpgsqlCommand(pSQL, lConn)
                ' Values are named p0, p1… by position, so the SQL must use @p0, @p1… in the same
                ' order.
                For i = 0 To pValores.Length - 1 : lCmd.Parameters.AddWithValue("p" & i, pValores(i)) : Next
                lCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ProdutoECupomFiscalNoSgpPeloOleDb()
        ' Rows are cleaned before the insert as well as after, so a failed earlier run can't break
        ' it.
        Pg("sgp_data", "DELETE FROM produto WHERE codigo = @p0; DELETE FROM movimento_cupom_fiscal WHERE empresa = @p1", 9500001, 95)
        Pg("sgp_data", "INSERT INTO produto (codigo, nome, inativo) VALUES (@p0, @p1, @p2)", 9500001, "PRODUTO 95", True)
        ' cSgpProduto and cSgpMovCupomFiscal take no connection argument. This connection is
        ' opened first and closed in the Finally.
        Dim lConexao As New BrabeRio.cConexaoSgp(StringSgp("sgp_data"))
        Try
            Assert.True(lConexao.AbreConexao())
            Dim lProduto As New cSgpProduto
            Assert.True(lProduto.LocalizarCodigo(9500001))
            Assert.Equal("PRODUTO 95", lProduto.Nome)
            Assert.True(lProduto.Inativo)
            ' Hora carries a time of 14:30 as well as the date.
            Dim lCupom As New cSgpMovCupomFiscal With {.Empresa = 95, .CodigoEcf = 1, .Data = #3/25/2024#, .DataCupom = #3/25/2024#,
                .NumeroCupom = 123, .Ordem = 1, .Hora = #3/25/2024 2:30:00 PM#, .CodigoProduto = 9500001, .ValorTotal = 12.34D,
                .CupomCancelado = True, .Periodo = "1", .TipoMovimento = "V", .NumeroCheque = "", .Telefone = "", .Nome = "",
                .CPFCNPJ = "", .TipoCombustivel = ""}
            Assert.True(lCupom.Incluir())
            Dim lLido As New cSgpMovCupomFiscal
            ' The key is company, ECF, date, cupom number and ordem.
            Assert.True(lLido.LocalizarCodigo(95, 1, #3/25/2024#, 123, 1))
            Assert.Equal(12.34D, lLido.ValorTotal)
            Assert.True(lLido.CupomCancelado)
            Assert.Equal(9500001, lLido.CodigoProduto)
            ' The same cupom with ordem 2 was never written, so the lookup returns False.
            Assert.False(lLido.LocalizarCodigo(95, 1, #3/25/2024#, 123, 2))
        Finally
            lConexao.FechaConexao()
            Pg("sgp_data", "DELETE FROM produto WHERE codigo = @p0; DELETE FROM movimento_cupom_fiscal WHERE empresa = @p1", 9500001, 95)
        End Try
    End Sub

    ' VerificaConsistenciaDados "Download Cat52": every file but the MFD ones, each under ECF-<n>.
    <Fact>
    Public Sub GravaArquivosNoHDGravaOsArquivosDoCat52()
        Dim lDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "sgp_cat52_95")
        Pg("sgp_nuvem", "DELETE FROM movimentocat52 WHERE empresa = @p0", 95)
        ' Both rows belong to company 95, ECF 2 and 25 Mar 2024 and have the same bytes; they
        ' differ only in the stored path, AB0123 or MFD0123.
        Pg("sgp_nuvem", "INSERT INTO movimentocat52 VALUES (@p0, 2, @p1, @p2, @p3), (@p0, 2, @p1, @p4, @p3)",
           95, #3/25/2024#, "C:\Cat52\AB0123.TXT", New Byte() {1, 2, 0, 255}, "C:\Cat52\MFD0123.TXT")
        Dim lConexao As New BrabeRio.cConexaoSgpNuvem(StringSgp("sgp_nuvem"))
        Try
            Assert.True(lConexao.AbreConexao())
            ' The period from 24 to 26 Mar contains the rows' date.
            Assert.True(New cSgpMovimentoCat52().GravaArquivosNoHD(95, #3/24/2024#, #3/26/2024#, lDir, "NOT", "MFD"))
            ' The file lands in an ECF-2 subfolder under its bare name from the stored path, with
            ' its bytes unchanged.
            Assert.Equal(New Byte() {1, 2, 0, 255}, IO.File.ReadAllBytes(IO.Path.Combine(lDir, "ECF-2", "AB0123.TXT")))
            Assert.False(IO.File.Exists(IO.Path.Combine(lDir, "ECF-2", "MFD0123.TXT")))
        Finally
            lConexao.FechaConexao()
            Pg("sgp_nuvem", "DELETE FROM movimentocat52 WHERE empresa = @p0", 95)
            ' Deletes the folder and everything in it.
            If IO.Directory.Exists(lDir) Then IO.Directory.Delete(lDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub MontaDSLeOSgpPostgre()
        ' The sgp database uses the columns subcodigo and descricao.
        Pg("sgp", "DELETE FROM produto WHERE subcodigo = @p0", 9500001)
        Pg("sgp", "INSERT INTO produto (subcodigo, descricao) VALUES (@p0, @p1)", 9500001, "PRODUTO PG 95")
        Dim lConexao As New cConexaoPostgre("Server=127.0.0.1;Port=5432;Database=sgp;User Id=sped;Password=sped;")
        Try
            Assert.True(lConexao.AbreConexao())
            ' The aliases let the row be read by "Nome" below.
            Dim lDs As DataSet = lConexao.MontaDS("SELECT subcodigo AS Codigo, descricao AS Nome FROM produto WHERE subcodigo = 9500001")
            Assert.Equal("PRODUTO PG 95", lDs.Tables(0).Rows(0)("Nome"))
        Finally
            lConexao.FechaConexao()
            Pg("sgp", "DELETE FROM produto WHERE subcodigo = @p0", 9500001)
        End Try
    End Sub

End Class
