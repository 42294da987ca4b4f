Imports Npgsql
Imports SpedServidor

''' <summary>
''' Test data of the cloud tests (companies 141-149), written straight to the PostgreSQL databases behind the stand-ins.
''' 141 is a station on SQL Server (sgp_data, cloud copy sgp_nuvem), 142 one on PostgreSQL (sgp).
''' </summary>
Friend Module DadosNuvem
    ''' <summary>
    ''' Same as Executa, but the database is named per call. Every database here is reached through
    ''' Npgsql on the same host and login.
    ''' </summary>
    Friend Function ExecutaEm(pBanco As String, pSql As String, ParamArray pValores() As Object) As Object
        Using lConn As New NpgsqlConnection("Host=127.0.0.1;Username=sped;Password=sped;Database=" & pBanco)
            lConn.Open()
            Using lCmd As New NpgsqlCommand(pSql, lConn)
                For i As Integer = 0 To pValores.Length - 1
                    lCmd.Parameters.AddWithValue("p" & i, pValores(i))
                Next
                Return lCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>INSERT INTO pTabela of pBanco; pCampos alternates column name and value.</summary>
    Friend Sub InsereEm(pBanco As String, pTabela As String, ParamArray pCampos() As Object)
        ' Same column/value split as Insere: even positions are quoted names, odd positions are
        ' values bound as @p0, @p1, ….
        Dim lNomes = pCampos.Where(Function(c, i) i Mod 2 = 0).Select(Function(c) """" & CStr(c) & """")
        Dim lValores = pCampos.Where(Function(c, i) i Mod 2 = 1).ToArray
        ExecutaEm(pBanco, "INSERT INTO " & pTabela & " (" & String.Join(", ", lNomes) & ") VALUES (" &
                  String.Join(", ", lValores.Select(Function(v, i) "@p" & i)) & ")", lValores)
    End Sub

    ''' <summary>
    ''' Removes central rows of companies 141-149, then the same receipt and product rows from both
    ''' sgp_data and sgp_nuvem, the sync queue in sgp_nuvem, and the sgp rows in the 14100-14999
    ''' range.
    ''' </summary>
    Friend Sub LimpaNuvem()
        For Each lTabela In {"cliente", "fornecedor", "produto"}
            ExecutaEm("banco_principal", "DELETE FROM " & lTabela & " WHERE empresa BETWEEN 141 AND 149")
        Next
        ExecutaEm("banco_principal", "DELETE FROM empresa WHERE codigo BETWEEN 141 AND 149")
        For Each lBanco In {"sgp_data", "sgp_nuvem"}
            For Each lTabela In {"movimento_cupom_fiscal", "movimento_cupom_fiscal_item"}
                ExecutaEm(lBanco, "DELETE FROM " & lTabela & " WHERE empresa BETWEEN 141 AND 149")
            Next
            ExecutaEm(lBanco, "DELETE FROM produto WHERE codigo BETWEEN 14100 AND 14999")
        Next
        ExecutaEm("sgp_data", "DELETE FROM cliente WHERE codigo BETWEEN 14100 AND 14999")
        ExecutaEm("sgp_data", "DELETE FROM fornecedor WHERE empresa BETWEEN 141 AND 149")
        ExecutaEm("sgp_nuvem", "DELETE FROM integracaonuvem WHERE empresa BETWEEN 141 AND 149")
        For Each lTabela In {"cliente", "fornecedor"}
            ExecutaEm("sgp", "DELETE FROM " & lTabela & " WHERE codigo BETWEEN 14100 AND 14999")
        Next
        ExecutaEm("sgp", "DELETE FROM produto WHERE subcodigo BETWEEN 14100 AND 14999")
    End Sub

    Friend Sub CriaEmpresas()
        LimpaNuvem()
        ' Only 141 has "ip bd nuvem" set; 142 leaves it out.
        InsereEm("banco_principal", "empresa", "codigo", 141, "razao social", "POSTO NUVEM 141", "nome fantasia", "NUVEM 141", "cnpj", "14141414000141",
                 "tipo de empresa posto", True, "codigo bd", 141, "tipo bd", "SQLSERVER", "ip bd", "127.0.0.1", "porta bd", "1433", "nome bd", "sgp_data",
                 "usuario bd", "sped", "senha bd", "sped", "ip bd nuvem", "127.0.0.1")
        InsereEm("banco_principal", "empresa", "codigo", 142, "razao social", "POSTO NUVEM 142", "nome fantasia", "NUVEM 142", "cnpj", "14141414000242",
                 "tipo de empresa posto", True, "codigo bd", 142, "tipo bd", "POSTGRESQL", "ip bd", "127.0.0.1", "porta bd", "5432", "nome bd", "sgp",
                 "usuario bd", "sped", "senha bd", "sped")
    End Sub

    ''' <summary>Calls pAcao on the UI thread as soon as a form of type T is shown (e.g. a modal one).</summary>
    Friend Function QuandoAbrir(Of T As Form)(pAcao As Action(Of T)) As Timer
        ' Polls every 200 ms. The timer keeps polling until a visible form of type T appears or
        ' the caller disposes the returned timer.
        Dim lTimer As New Timer With {.Interval = 200}
        AddHandler lTimer.Tick, Sub()
                                    Dim lForm = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
                                    If lForm Is Nothing Then Return
                                    ' Stopped before pAcao runs, because pAcao can run a message
                                    ' loop of its own (clicks that open dialogs). Without this the
                                    ' next tick would find the same form and call pAcao again
                                    ' inside it.
                                    lTimer.Stop()
                                    pAcao(lForm)
                                End Sub
        lTimer.Start()
        Return lTimer
    End Function
End Module

Public Class IntegracaoNuvemTests
    Implements IDisposable

    ''' <summary>
    ''' The receipt's key fields (company, ECF, date, receipt number, order), each followed by
    ''' "|@|". They match the rows inserted in the constructor.
    ''' </summary>
    Private Const CHAVE_CUPOM As String = "141|@|1|@|10/01/2019|@|5|@|1|@|"

    Public Sub New()
        CriaEmpresas()
        ' Product 14101 exists only in the cloud, so the integration must create it in sgp_data
        ' (557).
        InsereEm("sgp_nuvem", "produto", "codigo", 14101, "nome", "PRODUTO DA NUVEM", "data da alteracao", #1/10/2019#)
        For Each lBanco In {"sgp_data", "sgp_nuvem"}
            ' The same receipt with a different total in each database: 10 in sgp_data and 12,5 in
            ' the cloud. The cloud value has to overwrite the station's (558).
            InsereEm(lBanco, "movimento_cupom_fiscal", "empresa", 141, "codigo da ecf", 1, "data", #1/10/2019#, "numero do cupom", 5, "ordem", 1,
                     "data do cupom", #1/10/2019#, "valor total", If(lBanco = "sgp_data", 10D, 12.5D))
            ExecutaEm(lBanco, "UPDATE movimento_cupom_fiscal SET hora = '10:00' WHERE empresa = 141")
        Next
        ' The item exists only in sgp_data. After integration the test expects it gone (559).
        InsereEm("sgp_data", "movimento_cupom_fiscal_item", "empresa", 141, "codigo da ecf", 1, "data", #1/10/2019#, "numero do cupom", 5, "ordem", 1, "valor total", 10D)
        ' The timestamps rise by one minute to fix the queue order. The last entry names product
        ' 14102, which exists in neither database.
        Pendente(#1/10/2019 8:00:00 AM#, "Produto", "14101|@|", "1")
        Pendente(#1/10/2019 8:01:00 AM#, "MovimentoCupomFiscal", CHAVE_CUPOM, "2")
        Pendente(#1/10/2019 8:02:00 AM#, "MovimentoCupomFiscalItem", CHAVE_CUPOM, "3")
        Pendente(#1/10/2019 8:03:00 AM#, "Produto", "14102|@|", "1")
    End Sub

    Private Shared Sub Pendente(pData As Date, pTabela As String, pChave As String, pOperacao As String)
        InsereEm("sgp_nuvem", "integracaonuvem", "empresa", 141, "data", pData, "nome da tabela", pTabela, "chave de acesso", pChave, "tipo de operacao", pOperacao)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        LimpaNuvem()
    End Sub

    <Fact>
    Public Sub IntegracaoAutomaticaAplicaPendenciasNoBdDoPosto()
        Using lDialogos As New Dialogos("OK"), lMenu As New MenuServidor
            lMenu.Show()
            ' The button stays hidden (Visible=False), so PerformClick would not reach its handler.
            GetType(Button).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(lMenu.btnIntegracaoAutomatica, {EventArgs.Empty})
            Assert.Contains(lDialogos.Mensagens, Function(m) m.Contains("Não foi possível localizar o registro IntegracaoNuvem"))
        End Using
        Assert.Equal("PRODUTO DA NUVEM", ExecutaEm("sgp_data", "SELECT nome FROM produto WHERE codigo = 14101"))
        Assert.Equal(12.5D, CDec(ExecutaEm("sgp_data", "SELECT ""valor total"" FROM movimento_cupom_fiscal WHERE empresa = 141 AND ""numero do cupom"" = 5")))
        Assert.Equal(0L, ExecutaEm("sgp_data", "SELECT COUNT(*) FROM movimento_cupom_fiscal_item WHERE empresa = 141"))
        ' Only the 14102 entry may remain without "integrado em". Every entry that was applied
        ' must be marked.
        Assert.Equal("14102|@|", ExecutaEm("sgp_nuvem", "SELECT string_agg(""chave de acesso"", ',') FROM integracaonuvem WHERE empresa = 141 AND ""integrado em"" IS NULL"))
    End Sub
End Class
