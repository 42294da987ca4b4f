''' <summary>
''' BrabeRio's classes over the central database (banco_principal) through the SQL Server
''' stand-in, opened as the programs open it. Test codes 90-92.
''' </summary>
Public Class BancoPrincipalTests

    ' The classes write every String property, so none may be Nothing.
    Private Shared Sub TextosVazios(pObjeto As Object)
        ' Reflection over the public properties: only String ones are set, so numbers, dates and
        ' Booleans keep their defaults.
        For Each lPropriedade In pObjeto.GetType().GetProperties()
            If lPropriedade.PropertyType Is GetType(String) Then lPropriedade.SetValue(pObjeto, "")
        Next
    End Sub

    <Fact>
    Public Sub ClienteIncluiLocalizaAlteraEExclui()
        Dim lConexao As New cConexaoAzure
        Assert.True(lConexao.AbreConexao())
        Try
            Dim lCliente As New cCliente With {.Empresa = 90, .Codigo = 32767}
            TextosVazios(lCliente)
            ' Removes a row left by an earlier failed run; its result is ignored because usually
            ' there is nothing to delete.
            lCliente.Excluir(90, 32767)
            ' A quote and square brackets check that the text reaches the table and comes back
            ' unchanged.
            lCliente.Nome = "Padaria D'Ávila [Centro]"
            ' The seconds (09) must survive the write for the equality below to hold.
            lCliente.DataAlteracao = #3/5/2024 2:05:09 PM#
            Assert.True(lCliente.Incluir())
            ' The next code passes the 16-bit range.
            Assert.Equal(32768, lCliente.ProximoCodigo(90))

            ' A separate object, so the values asserted come from the database and not from the
            ' object that wrote them.
            Dim lLido As New cCliente
            Assert.True(lLido.LocalizarCodigo(90, 32767))
            Assert.Equal("Padaria D'Ávila [Centro]", lLido.Nome)
            Assert.Equal(#3/5/2024 2:05:09 PM#, lLido.DataAlteracao)

            lLido.Cidade = "Niterói"
            Assert.True(lLido.Alterar(90, 32767))
            ' Reloading the first object proves that Alterar wrote Cidade, not just changed lLido.
            Assert.True(lCliente.LocalizarCodigo(90, 32767))
            Assert.Equal("Niterói", lCliente.Cidade)

            Assert.True(lCliente.Excluir(90, 32767))
            Assert.False(lCliente.LocalizarCodigo(90, 32767))
        Finally
            ' In Finally so the connection is closed even when an assertion fails.
            lConexao.FechaConexao()
        End Try
    End Sub

    <Fact>
    Public Sub MovimentoDeMesaDoMobileExcluirTodosEsvaziaSuaTabela()
        Dim lConexao As New cConexaoAzureMobile
        Assert.True(lConexao.AbreConexao())
        Try
            ' ExecutaEm and InsereEm work on the named database directly, without the classes
            ' under test.
            ExecutaEm("mobile", "DELETE FROM bi_movimento_mesa WHERE id_mesa = 90")
            InsereEm("mobile", "bi_movimento_mesa", "id_mesa", 90, "data", #1/10/2024#)
            Assert.True(New cSfanMovimentoMesa().ExcluirTodos())
            Assert.Equal(0L, ExecutaEm("mobile", "SELECT COUNT(*) FROM bi_movimento_mesa"))
        Finally
            lConexao.FechaConexao()
        End Try
    End Sub

    <Fact>
    Public Sub EmpresaLocalizarCodigoPreencheAConexaoDoSgp()
        Dim lConexao As New cConexaoAzure
        Assert.True(lConexao.AbreConexao())
        Try
            Dim lEmpresa As New cEmpresa With {.Codigo = 91, .Matriz = True}
            TextosVazios(lEmpresa)
            lEmpresa.Excluir(91)
            lEmpresa.RazaoSocial = "Posto 91" : lEmpresa.TipoBD = "SQLSERVER" : lEmpresa.IPBD = "127.0.0.1" : lEmpresa.PortaBD = "1433"
            lEmpresa.NomeBD = "sgp_data" : lEmpresa.UsuarioBD = "sped" : lEmpresa.SenhaBD = "sped"
            Assert.True(lEmpresa.Incluir())

            Dim lLida As New cEmpresa
            Assert.True(lLida.LocalizarCodigo(91))
            Assert.Equal({"SQLSERVER", "127.0.0.1", "1433", "sgp_data", "sped", "sped"},
                         {lLida.TipoBD, lLida.IPBD, lLida.PortaBD, lLida.NomeBD, lLida.UsuarioBD, lLida.SenhaBD})
            ' Matriz was set before Incluir; Inativo was never set and must read back False.
            Assert.True(lLida.Matriz)
            Assert.False(lLida.Inativo)
            Assert.True(lLida.Excluir(91))
        Finally
            lConexao.FechaConexao()
        End Try
    End Sub

    ' As SpedGerador reads its lists: TOP 1, + between texts, a 'yyyy/MM/dd' date (05/03 must not be
    ' read as 03/05) and a value with 4 decimals.
    <Fact>
    Public Sub MontaDSComTopConcatenacaoEData()
        ' SpedGerador's own module connection, so MontaDS is exercised as that program calls it.
        Dim lConexao = SpedGerador.gConexaoAzure
        Assert.True(lConexao.AbreConexao())
        Dim lNomes = {"Teste 92 A", "Teste 92 B", "Teste 92 C"}
        Try
            ' Rows A and B are dated 5 March, C 3 May; values are 0, 1234.5678 and 2469.1356
            ' (1234.5678 x i).
            For i = 0 To 2
                Dim lConfiguracao As New cConfiguracaoDiversa With {.Empresa = 92, .Nome = lNomes(i), .CampoUtilizado = "", .Texto = "O'Brien",
                    .Data = If(i = 2, #5/3/2024#, #3/5/2024#), .Valor = 1234.5678D * i}
                lConfiguracao.Excluir(92, lNomes(i))
                Assert.True(lConfiguracao.Incluir())
            Next
            ' The date filter keeps A and B, and Nome DESC with TOP 1 leaves B with 1234.5678; a
            ' date read with day and month swapped would match only C, giving "Teste 92 C" and
            ' 2469.1356.
            Dim lDs = lConexao.MontaDS("SELECT TOP 1 Nome + ' - ' + Texto AS Descricao, Valor FROM ConfiguracaoDiversa WHERE Empresa = 92 AND Data = " &
                                       gFuncoesDiversas.PreparaData(#3/5/2024#, gFuncoesDiversas.bdEnumAzure) & " ORDER BY Nome DESC", "ConfiguracaoDiversa")
            Dim lLinhas = lDs.Tables("ConfiguracaoDiversa").Rows
            Assert.Equal(1, lLinhas.Count)
            Assert.Equal("Teste 92 B - O'Brien", lLinhas(0)("Descricao"))
            Assert.Equal(1234.5678D, lLinhas(0)("Valor"))
        Finally
            ' Removes all three rows whatever the outcome, before closing the connection.
            For Each lNome In lNomes : Call New cConfiguracaoDiversa().Excluir(92, lNome) : Next
            lConexao.FechaConexao()
        End Try
    End Sub
End Class
