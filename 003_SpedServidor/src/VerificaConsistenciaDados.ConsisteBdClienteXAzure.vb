Imports System.Text
Imports BrabeRio


Partial Public Class VerificaConsistenciaDados
    Inherits Form

    ''' <summary>
    ''' Compares the client database with Azure for the date range in txtDataInicial and
    ''' txtDataFinal. It writes one line per category through GeraLinhaBdAzureXCliente. It also
    ''' writes one line per local outgoing note that is missing from Azure or has a reception number
    ''' of "0". lEmpresa, gConexaoAzure, lSbSQL and lArquivoGravacao must be ready before it runs.
    ''' </summary>
    Private Sub ConsisteBdClienteXAzure()
        ' Holds the Azure-side figure for the line being built and is overwritten before each
        ' GeraLinhaBdAzureXCliente call. Values arrive through CLng and are narrowed to Integer on
        ' assignment, so a result outside the Int32 range throws OverflowException into the second
        ' Catch.
        Dim lQtdAzure As Integer
        ' Holds the local-side figure. It is normally overwritten for each category. The
        ' entry-products line and each card line add a second count to it with +=, so the plain
        ' assignment just before each += is what resets it.
        Dim lQtdCliente As Integer
        ' Reused for several local and Azure result sets in turn: grouped header counts, the
        ' outgoing-note list and the per-fuel totals. Each use reassigns it before reading, so no
        ' result carries over from one block to the next.
        Dim lDsCliente As DataView
        ' Ends up holding the card codes and names from the local union query. The card loop walks
        ' it row by row, and it is disposed after that loop.
        Dim lDVCombustivel As New DataView
        ' Opened in the first Try and used by every local query in the second. It is closed either
        ' at the end of the method or in the second Catch, and the first Catch leaves without
        ' touching it.
        Dim lConexaoBdCliente As cConexaoSgp
        ' Accumulates the OLE DB connection string for the client database from the lEmpresa
        ' settings.
        Dim lStrConexaoBdCliente As New StringBuilder
        ' These twelve totals serve first the fuel-entry comparison and then the fuel-sales one,
        ' with one variable per fuel type and side.
        Dim lTotalCombustivelAMostra As Decimal = 0
        Dim lTotalCombustivelAAMostra As Decimal = 0
        Dim lTotalCombustivelDMostra As Decimal = 0
        Dim lTotalCombustivelDAMostra As Decimal = 0
        Dim lTotalCombustivelGMostra As Decimal = 0
        Dim lTotalCombustivelGAMostra As Decimal = 0
        Dim lTotalCombustivelAAzure As Decimal = 0
        Dim lTotalCombustivelAAAzure As Decimal = 0
        Dim lTotalCombustivelDAzure As Decimal = 0
        Dim lTotalCombustivelDAAzure As Decimal = 0
        Dim lTotalCombustivelGAzure As Decimal = 0
        Dim lTotalCombustivelGAAzure As Decimal = 0
        ' Declared Integer, so the CLng value assigned from the Azure administrator lookup is
        ' narrowed. It is then written into the MovimentoCartao query with ToString.
        Dim lQtdCartaoAzure As Integer = 0
        ' lDebito is set on every card pass before it is used.
        Dim lDebito As Boolean = True
        ' Builds RowFilter expressions for filtering DataViews in memory. These strings are
        ' evaluated by the ADO.NET expression engine on rows already loaded and are never sent to
        ' a database server.
        Dim lStrDados As New StringBuilder
        ' Index of the card loop. As in the note loop, its Int16 type bounds how many card rows
        ' can be walked.
        Dim lIntCartao As Int16

        ' This Try covers only building the connection string and opening the client connection,
        ' so a failure here leaves nothing written to the report.
        Try
            ' Only a TipoBD of "SQLSERVER" gets a connection string. DATA SOURCE takes host and
            ' port as "ip,port", the SQL Server form for an explicit TCP port.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lStrConexaoBdCliente.Clear()
                ' PROVIDER=SQLOLEDB.1 selects the OLE DB provider for SQL Server, so the string is
                ' in OLE DB form rather than a SqlClient connection string.
                lStrConexaoBdCliente.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
                lStrConexaoBdCliente.Append(lEmpresa.IPBD)
                lStrConexaoBdCliente.Append(",")
                lStrConexaoBdCliente.Append(lEmpresa.PortaBD)
                lStrConexaoBdCliente.Append(";INITIAL CATALOG=")
                lStrConexaoBdCliente.Append(lEmpresa.NomeBD)
                lStrConexaoBdCliente.Append(";USER ID=")
                lStrConexaoBdCliente.Append(lEmpresa.UsuarioBD)
                lStrConexaoBdCliente.Append(";PASSWORD=")
                lStrConexaoBdCliente.Append(lEmpresa.SenhaBD)
                lStrConexaoBdCliente.Append(";")
            Else
                ' Any other TipoBD stops the method before a connection or report line exists.
                ' Chr(13) & Chr(10) inserts CR LF, so the database type, company code and trade
                ' name appear on separate lines of the message box.
                MessageBox.Show("O SGBD=" & lEmpresa.TipoBD & Chr(13) & Chr(10) & "Da empresa=" & lEmpresa.Codigo & " - " & lEmpresa.NomeFantasia & Chr(13) & Chr(10) & "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            ' The status label is the only progress feedback, and it is set before each long
            ' phase.
            lblMensagem.Text = "Aguarde... Abrindo Conexão com o BD Cliente..."
            ' DoEvents lets the label repaint before the blocking connection and queries.
            Application.DoEvents()
            ' The constructor only receives the string; the connection is opened by AbreConexao on
            ' the next call.
            lConexaoBdCliente = New cConexaoSgp(lStrConexaoBdCliente.ToString())
            If lConexaoBdCliente.AbreConexao() Then
                'Conexão com sucesso!
            End If
        Catch ex As Exception
            ' Any failure while opening the local connection is logged and ends the check before
            ' any comparison line is written.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopImportaDoSgp Erro desconhecido.", Err.Description, "")
            Exit Sub
        End Try

        ' Every comparison runs inside this one Try. The first query that fails therefore ends the
        ' whole report rather than skipping just its own category.
        Try
            lblMensagem.Text = "Aguarde... Verificando Registros BD Cliente x Azure..."
            Application.DoEvents()
            ' lSbSQL is shared by every query in this method and is not declared here. Each query
            ' begins with Clear, which keeps the text of the previous statement out of the next
            ' one. Dropping any Clear would append two statements into one invalid SQL string.
            lSbSQL.Clear()
            ' Count(1) gives a single-row, single-column result, which is read as a scalar through
            ' MontaDsComApenas1Retorno and CLng.
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' Azure-side queries filter on gEmpresaAzure and client-side queries on gEmpresaBD.
            ' Each side uses its own company code, so the two must not be swapped when a query is
            ' copied from one side to the other.
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            ' Each query reparses both text boxes with CDate, and text that is not a date throws
            ' into the catch below. Both ends of the range are inclusive. Azure queries format
            ' values with bdEnumAzure and local ones with bdEnumSgp, so each enum must match the
            ' connection its query runs on.
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' With Entrada and Combustivel both true, the query selects the fuel-entry headers.
            ' PreparaBooleano renders True in whatever form bdEnumAzure calls for.
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Combustivel = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            ' The local fuel-entry header count reads Entrada_Combustivel_LMC, the same table
            ' whose ungrouped rows serve as the item count below.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM Entrada_Combustivel_LMC")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' The local LMC rows are grouped by date and note number and the groups are counted,
            ' so a note spread over several rows counts once. For example, one note stored in
            ' three rows gives 1, matching one Azure header.
            lSbSQL.Append(" GROUP BY Data, [Numero da Nota]")
            ' MontaDS returns a DataSet, and the first table's DefaultView exposes the grouped
            ' rows. With GROUP BY, one row comes back per group, so Count is the number of
            ' distinct notes. An empty range gives 0 because no rows are returned, not because a
            ' row holds 0.
            lDsCliente = lConexaoBdCliente.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            lQtdCliente = lDsCliente.Count
            ' The view is released before lDsCliente is reassigned for the next result.
            lDsCliente.Dispose()

            ' The CABECALHO call with two zeros comes before any category line; keep it first.
            Call GeraLinhaBdAzureXCliente("CABECALHO", 0, 0)
            ' Azure headers are compared with distinct local notes. Azure is always the second
            ' argument and the local figure the third.
            Call GeraLinhaBdAzureXCliente("NFe ENTRADA COMBUSTÍVEL (CABECALHO)", lQtdAzure, lQtdCliente)

            ' Item-level Azure count for entries, filtered on [Data da Emissao] like the header
            ' count above.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' The Azure item side has no Combustivel filter; the tank-number condition below is
            ' its only fuel restriction.
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' Only Azure items with a tank number above zero count here. They are compared with
            ' every row of Entrada_Combustivel_LMC in the range.
            lSbSQL.Append("   AND [Numero do Tanque] > 0")
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM Entrada_Combustivel_LMC")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' This item count takes every local LMC row in the range, ungrouped.
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NFe ENTRADA COMBUSTÍVEL (ITEM)", lQtdAzure, lQtdCliente)

            'NF de Energia Elétrica
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' Model codes pass through PreparaTexto as text, so the leading zero of "06" is kept
            ' in the comparison. Azure filters its [Codigo do Modelo] column, while the local
            ' query below filters Modelo with the same code.
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            ' The local side counts EntradaProdutoCabecalho by [Data da Entrada], whereas Azure
            ' counts by [Data da Emissao]. A note issued inside the range but entered after it
            ' appears only in the Azure figure.
            lSbSQL.Append(" FROM EntradaProdutoCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Modelo = " & gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NF ENERGIA ELÉTRICA", lQtdAzure, lQtdCliente)

            'Conhecimento de Frete Rodoviário
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' The IN list is assembled over three Append calls, giving IN ( "08", "57" ) with each
            ' code formatted by PreparaTexto. The closing parenthesis on the third call is
            ' required for valid SQL.
            lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("57", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" )")
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM EntradaProdutoCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' These are the same two codes as in the Azure list above. Both lists must change
            ' together for the line to compare like with like.
            lSbSQL.Append("   AND Modelo IN ( " & gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("57", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(" )")
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("CONHECIMENTO DE TRANSPORTE RODOVIÁRIO", lQtdAzure, lQtdCliente)

            'NF de Serviço de Comunicação
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' Single-code filter for model 21, matched by the local Modelo filter below.
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM EntradaProdutoCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Modelo = " & gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NF DE SERVIÇO DE COMUNICAÇÃO", lQtdAzure, lQtdCliente)

            'NF de Serviço de Telecomunicação
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            ' This Azure count filters on [Data da Entrada ou Saida] and takes its range from
            ' lDataInicial and lDataFinal. The local count below reads the two text boxes instead.
            lSbSQL.Append("   AND [Data da Entrada ou Saida] >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Entrada ou Saida] <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' Model 22 on the Azure side; the local filter below tests Modelo against the same
            ' code.
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30)

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM EntradaProdutoCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            ' The local count for model 22 takes its range from the text boxes on [Data da
            ' Entrada]. The Azure count above uses another column and another source for its
            ' range.
            lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Modelo = " & gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NF DE SERVIÇO DE TELECOMUNICAÇÃO", lQtdAzure, lQtdCliente)

            'NF de Água Canalizada
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' Model 29 line. This code also appears in both NOT IN lists of the entry-products
            ' line, which keeps these notes out of that line's figures.
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM EntradaProdutoCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Modelo = " & gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NF DE ÁGUA CANALIZADA", lQtdAzure, lQtdCliente)

            'NF ENTRADA PRODUTOS / DESPESAS
            lSbSQL.Clear()
            ' This is the catch-all line for Azure entry headers that are neither fuel nor one of
            ' the five models compared separately.
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            ' This Azure count filters on [Data da Entrada ou Saida], while the local count
            ' filters on [Data da Entrada].
            lSbSQL.Append("   AND [Data da Entrada ou Saida] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Entrada ou Saida] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' Combustivel false keeps fuel notes out of this line, since the first comparison line
            ' already covers them.
            lSbSQL.Append("   AND Combustivel = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Models 06, 08, 21, 22 and 29, each compared on its own line above, are left out
            ' here. The local query below uses the same list, and the two must stay equal.
            lSbSQL.Append("   AND [Codigo do Modelo] NOT IN ( " & gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" )")
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            ' This is the local base count for the line: EntradaProdutoCabecalho entries outside
            ' the same five models.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) AS QTD")
            lSbSQL.Append(" FROM EntradaProdutoCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' Only local entries with [Tipo da Entrada] = 1 are counted.
            lSbSQL.Append("   AND [Tipo da Entrada] = 1")
            lSbSQL.Append("   AND Modelo NOT IN ( " & gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(" )")
            ' Plain assignment, so the local count of the previous category is replaced here
            ' before the outgoing-note count is added.
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            lDsCliente.Dispose()

            ' Rows of the outgoing-note table whose CFOP starts with 1 or 2 are added to the local
            ' entry count. The outgoing counts further down exclude exactly these CFOPs, so each
            ' local outgoing row lands in one of the two lines.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM MovimentoNotaFiscalSaidaCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' Cancelled outgoing notes are excluded here. The local cancelled-header count further
            ' down takes them regardless of CFOP.
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumSgp))
            ' The OR pair is wrapped in parentheses so that it combines with the earlier AND
            ' conditions as one test. Without them, SQL precedence would let any row with a CFOP
            ' starting with 2 count, whatever its company, date or cancellation.
            lSbSQL.Append("   AND ( CFOP LIKE " & gFuncoesDiversas.PreparaTexto("1%", gFuncoesDiversas.bdEnumSgp))
            ' For example, CFOP 1102 or 2102 passes one of these LIKE tests and is counted here,
            ' while 5102 or 6102 fails both and is left to the outgoing count.
            lSbSQL.Append("    OR CFOP LIKE " & gFuncoesDiversas.PreparaTexto("2%", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(" )")
            ' The += builds on the EntradaProdutoCabecalho count taken just above. Keep the two
            ' queries in this order with no reset between them.
            lQtdCliente += CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            Call GeraLinhaBdAzureXCliente("NF ENTRADA PRODUTOS / DESPESAS", lQtdAzure, lQtdCliente)

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            ' Azure receipt headers come from MovimentoCupomFiscalCabecalho. The local side is
            ' derived by grouping Movimento_Cupom_Fiscal below.
            lSbSQL.Append(" FROM MovimentoCupomFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Only receipts not cancelled count on either side; the local query applies the same
            ' [Cupom Cancelado] = false test.
            lSbSQL.Append("   AND [Cupom Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            ' Local receipts are selected with the same company, range and cancellation tests as
            ' on Azure, then grouped.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM Movimento_Cupom_Fiscal")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Cupom Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumSgp))
            ' Local receipts are grouped by date, ECF code and receipt number and the groups are
            ' counted. Each receipt therefore counts once even when it spans several rows.
            lSbSQL.Append(" GROUP BY Data, [Codigo da Ecf], [Numero do Cupom]")
            ' One view row per grouped receipt, so Count gives the number of receipts, and an
            ' empty range gives 0.
            lDsCliente = lConexaoBdCliente.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            lQtdCliente = lDsCliente.Count
            lDsCliente.Dispose()
            Call GeraLinhaBdAzureXCliente("CUPOM FISCAL (CABECALHO)", lQtdAzure, lQtdCliente)

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Items are compared ungrouped: one row for each item not cancelled, on each side.
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM Movimento_Cupom_Fiscal_Item")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("CUPOM FISCAL (ITEM)", lQtdAzure, lQtdCliente)

            'NFe de Saída (Cabecalho)
            lSbSQL.Clear()
            ' Outgoing Azure headers. Their local counterpart is
            ' MovimentoNotaFiscalSaidaCabecalho, restricted by CFOP.
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Saida true and Cancelada false restrict Azure to active outgoing headers.
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Rows marked Inutilizada are left out of the Azure count. The local ones live in
            ' MovimentoNFeSaidaInutilizada and are compared on their own line further down.
            lSbSQL.Append("   AND Inutilizada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM MovimentoNotaFiscalSaidaCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumSgp))
            ' These two NOT LIKE filters are the complement of the CFOP filter in the entry count
            ' above; change both together.
            lSbSQL.Append("   AND CFOP NOT LIKE " & gFuncoesDiversas.PreparaTexto("1%", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND CFOP NOT LIKE " & gFuncoesDiversas.PreparaTexto("2%", gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NFe DE SAÍDA (CABECALHO)", lQtdAzure, lQtdCliente)

            '=========================================================================================================
            lSbSQL.Clear()
            ' Lists the rows counted by the outgoing query just above, using identical filters, so
            ' the per-note check covers exactly the notes in that figure.
            lSbSQL.Append("SELECT Data, Serie, Numero")
            lSbSQL.Append(" FROM MovimentoNotaFiscalSaidaCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND CFOP NOT LIKE " & gFuncoesDiversas.PreparaTexto("1%", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND CFOP NOT LIKE " & gFuncoesDiversas.PreparaTexto("2%", gFuncoesDiversas.bdEnumSgp))
            lDsCliente = lConexaoBdCliente.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ' The per-note check runs only when the local side has outgoing notes in the range;
            ' otherwise Azure is not queried for them.
            If lDsCliente.Count > 0 Then
                Dim lDsAzure As DataSet
                Dim lDVFiltrarAzure As DataView
                lSbSQL.Clear()
                ' Azure headers are fetched with the same filters as the Azure outgoing count. A
                ' note excluded there, for example one marked Inutilizada, also reads as missing
                ' here.
                lSbSQL.Append("SELECT [Data da Emissao], Serie, Numero, [Chave da NFe]")
                lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND Inutilizada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
                ' The Azure headers and the local MovimentoNFe rows are each loaded once for the
                ' whole range. Each note is then filtered in memory, rather than queried one at a
                ' time.
                lDsAzure = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho")

                lSbSQL.Clear()
                lSbSQL.Append("SELECT Data, Serie, Numero, [Numero da Recepcao]")
                lSbSQL.Append(" FROM MovimentoNFe")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
                lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
                ' MovimentoNFe is filtered only by company and date, with no cancellation or CFOP
                ' test. Each note is then looked up in it by date, series and number.
                Dim lDsCliente2 As DataSet = lConexaoBdCliente.MontaDS(lSbSQL.ToString)

                ' The Int16 index limits this loop to 32,767 local notes.
                For lIndiceCli As Int16 = 0 To lDsCliente.Count - 1
                    ' Cleared on each pass so that the filter holds only the current note's
                    ' values.
                    lStrDados.Clear()
                    ' The filter string is evaluated by the DataView on the Azure rows already
                    ' loaded, not by a server. The date literal is formatted with bdEnumSgp and
                    ' the series with PreparaTexto.
                    lStrDados.Append("[Data da Emissao] = ")
                    lStrDados.Append(gFuncoesDiversas.PreparaData(CDate(lDsCliente.Item(lIndiceCli).Item("Data")), gFuncoesDiversas.bdEnumSgp))
                    lStrDados.Append(" AND Serie = ")
                    lStrDados.Append(gFuncoesDiversas.PreparaTexto(CStr(lDsCliente.Item(lIndiceCli).Item("Serie")), gFuncoesDiversas.bdEnumSgp))
                    lStrDados.Append(" AND Numero = ")
                    ' Numero is appended without quotes, so the filter compares it as a number
                    ' rather than as text.
                    lStrDados.Append(lDsCliente.Item(lIndiceCli).Item("Numero").ToString)

                    ' DefaultView returns the same view on every pass, so each RowFilter
                    ' assignment replaces the previous note's filter.
                    lDVFiltrarAzure = lDsAzure.Tables(0).DefaultView
                    lDVFiltrarAzure.RowFilter = lStrDados.ToString
                    ' A note is matched on date, series and number. When Azure has no match, the
                    ' missing-header line is written and the reception check is skipped.
                    If lDVFiltrarAzure.Count > 0 Then

                        ' The MovimentoNFe rows use Data rather than [Data da Emissao], so a
                        ' second expression is built with the same values under that column name.
                        lStrDados.Clear()
                        lStrDados.Append("Data = ")
                        lStrDados.Append(gFuncoesDiversas.PreparaData(CDate(lDsCliente.Item(lIndiceCli).Item("Data")), gFuncoesDiversas.bdEnumSgp))
                        lStrDados.Append(" AND Serie = ")
                        lStrDados.Append(gFuncoesDiversas.PreparaTexto(CStr(lDsCliente.Item(lIndiceCli).Item("Serie")), gFuncoesDiversas.bdEnumSgp))
                        lStrDados.Append(" AND Numero = ")
                        lStrDados.Append(lDsCliente.Item(lIndiceCli).Item("Numero").ToString)

                        ' This lookup runs only after an Azure match, so a note missing from Azure
                        ' is never checked against MovimentoNFe.
                        Dim lDVFiltrarBdCliente As DataView = lDsCliente2.Tables(0).DefaultView
                        lDVFiltrarBdCliente.RowFilter = lStrDados.ToString
                        ' A note absent from MovimentoNFe writes nothing. Only a row that is
                        ' present with [Numero da Recepcao] equal to the text "0" is reported.
                        If lDVFiltrarBdCliente.Count > 0 Then
                            ' When several MovimentoNFe rows share the same date, series and
                            ' number, only the first one is examined; the later rows have no
                            ' effect on the report.
                            If lDVFiltrarBdCliente.Item(0).Item("Numero da Recepcao") = "0" Then
                                ' lArquivoGravacao must already be open for writing when this
                                ' method runs.
                                lArquivoGravacao.WriteLine("   NFe não tem [Numero da Recepcao]." & _
                                                                                      " NFe N." & lDsCliente.Item(lIndiceCli).Item("Numero").ToString & _
                                                                                      " Data=" & Format(lDsCliente.Item(lIndiceCli).Item("Data"), "dd/MM/yyyy") & " - Verifique na Sefaz se esta foi processada.")
                            End If
                        End If
                    Else
                        ' Written once per local note that has no Azure header match, so this
                        ' message can repeat for many notes in one range.
                        lArquivoGravacao.WriteLine("   Cabecalho desta NFe não está no Azure." & _
                                                                       " NFe N." & lDsCliente.Item(lIndiceCli).Item("Numero").ToString & _
                                                                       " Data=" & Format(lDsCliente.Item(lIndiceCli).Item("Data"), "dd/MM/yyyy") & " - Verifique na Sefaz se esta foi processada.")
                    End If
                Next
            End If
            ' Runs whether or not the loop executed, releasing the outgoing-note list before
            ' lDsCliente is reused for the fuel totals.
            lDsCliente.Dispose()
            '======================================================================================================

            'NFe de Saída (Itens)
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Azure items here are filtered on Cancelada and Saida only; unlike the outgoing
            ' header count, they carry no Inutilizada test.
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM MovimentoNotaFiscalSaidaItem")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' Local items use the item-level Cancelado flag and the same CFOP complement as the
            ' outgoing headers, so items with entry CFOPs are left out.
            lSbSQL.Append("   AND Cancelado = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND CFOP NOT LIKE " & gFuncoesDiversas.PreparaTexto("1%", gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND CFOP NOT LIKE " & gFuncoesDiversas.PreparaTexto("2%", gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NFe DE SAÍDA (ITEM)", lQtdAzure, lQtdCliente)

            'NFe de Saída CANCELADA (Cabecalho)
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' Cancelled Azure headers are counted regardless of Inutilizada.
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM MovimentoNotaFiscalSaidaCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' The local cancelled count has no CFOP filter. Cancelled notes of any CFOP, including
            ' those starting with 1 or 2, therefore land on this line.
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NFe DE SAÍDA (CABECALHO) CANCELADA", lQtdAzure, lQtdCliente)

            'NFe de Saída INUTILIZADA (Cabecalho)
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Data da Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            ' On the Azure side the test is Inutilizada true, with no Cancelada condition.
            lSbSQL.Append("   AND Inutilizada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            ' Local voided numbers come from their own table and are filtered only by company and
            ' date.
            lSbSQL.Append(" FROM MovimentoNFeSaidaInutilizada")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("NFe DE SAÍDA (CABECALHO) INUTILIZADA", lQtdAzure, lQtdCliente)

            ' =======================================================================================================
            'CLIENTES
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM Cliente")
            ' Azure counts only the customers of gEmpresaAzure.
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM Cliente")
            ' The local count covers the whole Cliente table with no Empresa filter, while the
            ' Azure count is per company. Customer, supplier and product counts ignore the date
            ' range.
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("CLIENTES", lQtdAzure, lQtdCliente)

            'FORNECEDORES
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM Fornecedor")
            ' Unlike Cliente and Produto, both Fornecedor counts filter by their own company code.
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            lSbSQL.Append(" FROM Fornecedor")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("FORNECEDORES", lQtdAzure, lQtdCliente)

            'PRODUTOS
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1) ")
            lSbSQL.Append(" FROM Produto")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Count(1)")
            ' As with Cliente, the local Produto count has no Empresa filter.
            lSbSQL.Append(" FROM Produto")
            lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
            Call GeraLinhaBdAzureXCliente("PRODUTOS", lQtdAzure, lQtdCliente)

            'ENTRADA COMBUSTÍVEL
            lSbSQL.Clear()
            ' Returns one row per fuel type with its Quantidade summed over the range. A type with
            ' no rows in the range returns nothing and keeps its total at zero.
            lSbSQL.Append("SELECT [Tipo de Combustivel], SUM(Quantidade) AS Total")
            lSbSQL.Append(" FROM EntradaCombustivel")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   GROUP BY [Tipo de Combustivel]")
            lSbSQL.Append("   ORDER BY [Tipo de Combustivel]")
            ' The reused view now holds Azure results, although earlier in the method it held
            ' local data.
            lDsCliente = gConexaoAzure.MontaDS(lSbSQL.ToString, "EntradaCombustivel").Tables(0).DefaultView

            ' In this block the Azure totals go into the ...Mostra variables and the local totals
            ' into the ...Azure variables. The calls below pass the Mostra value first, which
            ' keeps the same Azure-then-local argument order as every other comparison line.
            For X As Int16 = 0 To lDsCliente.Count - 1
                ' Trim lets codes stored with padding, such as "A ", match the one-letter values.
                If lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "A" Then
                    ' CDec converts the SUM result. If every Quantidade in a group is NULL, the
                    ' sum is NULL; CDec of DBNull then throws and the report ends in the second
                    ' Catch.
                    lTotalCombustivelAMostra = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "AA" Then
                    lTotalCombustivelAAMostra = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "D" Then
                    lTotalCombustivelDMostra = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "DA" Then
                    lTotalCombustivelDAMostra = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "G" Then
                    lTotalCombustivelGMostra = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "GA" Then
                    lTotalCombustivelGAMostra = CDec(lDsCliente(X).Item("Total"))
                End If
            Next
            lDsCliente.Dispose()

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Tipo de Combustivel], Sum(Quantidade) AS Total")
            ' Local fuel entries come from the LMC entry table, grouped the same way, so each side
            ' produces at most one total per type.
            lSbSQL.Append(" FROM Entrada_Combustivel_LMC")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   GROUP BY [Tipo de Combustivel]")
            lSbSQL.Append("   ORDER BY [Tipo de Combustivel]")
            lDsCliente = lConexaoBdCliente.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ' A code outside the six handled values matches no branch and leaves every total
            ' unchanged.
            For X As Int16 = 0 To lDsCliente.Count - 1
                If lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "A" Then
                    lTotalCombustivelAAzure = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "AA" Then
                    lTotalCombustivelAAAzure = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "D" Then
                    lTotalCombustivelDAzure = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "DA" Then
                    lTotalCombustivelDAAzure = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "G" Then
                    lTotalCombustivelGAzure = CDec(lDsCliente(X).Item("Total"))
                ElseIf lDsCliente(X).Item("Tipo de Combustivel").ToString.Trim = "GA" Then
                    lTotalCombustivelGAAzure = CDec(lDsCliente(X).Item("Total"))
                End If
            Next
            lDsCliente.Dispose()

            ' A fuel line is written only when at least one side has a positive total. Fuel types
            ' with no movement on either side leave no line, and types other than A, AA, D, DA, G
            ' and GA are never reported.
            If lTotalCombustivelAMostra > 0 Or lTotalCombustivelAAzure > 0 Then
                ' CInt rounds the decimal totals to whole units with banker's rounding, e.g.
                ' 1234.5 becomes 1234 and 1235.5 becomes 1236. Fractional differences between the
                ' two sides can therefore disappear from the report, and a total beyond the Int32
                ' range throws.
                Call GeraLinhaBdAzureXCliente("ENTRADA COMBUSTÍVEL A ", CInt(lTotalCombustivelAMostra), CInt(lTotalCombustivelAAzure))
            End If
            ' One-letter labels such as "ENTRADA COMBUSTÍVEL A " carry a trailing space, which
            ' gives them the same length as the two-letter ones. For example, an Azure AA total of
            ' 500.0 against a local 0 still writes a line with 500 and 0, while 0 on both sides
            ' writes none.
            If lTotalCombustivelAAMostra > 0 Or lTotalCombustivelAAAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("ENTRADA COMBUSTÍVEL AA", CInt(lTotalCombustivelAAMostra), CInt(lTotalCombustivelAAAzure))
            End If
            If lTotalCombustivelDMostra > 0 Or lTotalCombustivelDAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("ENTRADA COMBUSTÍVEL D ", CInt(lTotalCombustivelDMostra), CInt(lTotalCombustivelDAzure))
            End If
            If lTotalCombustivelDAMostra > 0 Or lTotalCombustivelDAAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("ENTRADA COMBUSTÍVEL DA", CInt(lTotalCombustivelDAMostra), CInt(lTotalCombustivelDAAzure))
            End If
            If lTotalCombustivelGMostra > 0 Or lTotalCombustivelGAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("ENTRADA COMBUSTÍVEL G ", CInt(lTotalCombustivelGMostra), CInt(lTotalCombustivelGAzure))
            End If
            If lTotalCombustivelGAMostra > 0 Or lTotalCombustivelGAAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("ENTRADA COMBUSTÍVEL GA", CInt(lTotalCombustivelGAMostra), CInt(lTotalCombustivelGAAzure))
            End If

            ' Every total must be reset before the sales block. Its loops assign only the fuel
            ' types present in the results, so a type with entries but no sales would otherwise
            ' report its entry total as sales.
            lTotalCombustivelAMostra = 0
            lTotalCombustivelAAMostra = 0
            lTotalCombustivelDMostra = 0
            lTotalCombustivelDAMostra = 0
            lTotalCombustivelGMostra = 0
            lTotalCombustivelGAMostra = 0

            lTotalCombustivelAAzure = 0
            lTotalCombustivelAAAzure = 0
            lTotalCombustivelDAzure = 0
            lTotalCombustivelDAAzure = 0
            lTotalCombustivelGAzure = 0
            lTotalCombustivelGAAzure = 0

            'VENDA DE COMBUSTÍVEL
            lSbSQL.Clear()
            ' Azure sales are Venda plus Afericao per fuel type. They are compared with the local
            ' sum of [Quantidade da Saida].
            lSbSQL.Append("SELECT [Tipo de Combustivel], SUM(Venda + Afericao) AS Total")
            ' Each row's Venda and Afericao are added before summing, so a row where either column
            ' is NULL contributes nothing to its fuel type's total.
            lSbSQL.Append(" FROM MovimentoBico")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   GROUP BY [Tipo de Combustivel]")
            lSbSQL.Append("   ORDER BY [Tipo de Combustivel]")
            ' The Azure sales totals are read through the same reused view.
            lDsCliente = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoBico").Tables(0).DefaultView

            For x As Int16 = 0 To lDsCliente.Count - 1
                ' These comparisons use no Trim, so one-letter codes match only when padded to two
                ' characters, as in "A ". The entry loops above trim instead.
                If lDsCliente(x).Item("Tipo de Combustivel") = "A " Then
                    lTotalCombustivelAMostra = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "AA" Then
                    lTotalCombustivelAAMostra = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "D " Then
                    lTotalCombustivelDMostra = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "DA" Then
                    lTotalCombustivelDAMostra = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "G " Then
                    lTotalCombustivelGMostra = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "GA" Then
                    lTotalCombustivelGAMostra = CDec(lDsCliente(x).Item("Total"))
                End If
            Next
            lDsCliente.Dispose()

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Tipo de Combustivel], Sum([Quantidade da Saida]) AS Total")
            ' Local sales are the summed [Quantidade da Saida] of Movimento_Bomba_LMC for each
            ' fuel type.
            lSbSQL.Append(" FROM Movimento_Bomba_LMC")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   GROUP BY [Tipo de Combustivel]")
            lSbSQL.Append("   ORDER BY [Tipo de Combustivel]")
            lDsCliente = lConexaoBdCliente.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

            For x As Int16 = 0 To lDsCliente.Count - 1
                ' Local codes must also arrive padded to two characters, such as "D ", to reach a
                ' total.
                If lDsCliente(x).Item("Tipo de Combustivel") = "A " Then
                    lTotalCombustivelAAzure = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "AA" Then
                    lTotalCombustivelAAAzure = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "D " Then
                    lTotalCombustivelDAzure = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "DA" Then
                    lTotalCombustivelDAAzure = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "G " Then
                    lTotalCombustivelGAzure = CDec(lDsCliente(x).Item("Total"))
                ElseIf lDsCliente(x).Item("Tipo de Combustivel") = "GA" Then
                    lTotalCombustivelGAAzure = CDec(lDsCliente(x).Item("Total"))
                End If
            Next
            lDsCliente.Dispose()

            ' Sales lines follow the same rule as entry lines: a line is written only when one
            ' side is positive, and both totals are rounded by CInt.
            If lTotalCombustivelAMostra > 0 Or lTotalCombustivelAAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("VENDA DE COMBUSTÍVEL A ", CInt(lTotalCombustivelAMostra), CInt(lTotalCombustivelAAzure))
            End If
            If lTotalCombustivelAAMostra > 0 Or lTotalCombustivelAAAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("VENDA DE COMBUSTÍVEL AA", CInt(lTotalCombustivelAAMostra), CInt(lTotalCombustivelAAAzure))
            End If
            If lTotalCombustivelDMostra > 0 Or lTotalCombustivelDAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("VENDA DE COMBUSTÍVEL D ", CInt(lTotalCombustivelDMostra), CInt(lTotalCombustivelDAzure))
            End If
            If lTotalCombustivelDAMostra > 0 Or lTotalCombustivelDAAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("VENDA DE COMBUSTÍVEL DA", CInt(lTotalCombustivelDAMostra), CInt(lTotalCombustivelDAAzure))
            End If
            If lTotalCombustivelGMostra > 0 Or lTotalCombustivelGAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("VENDA DE COMBUSTÍVEL G ", CInt(lTotalCombustivelGMostra), CInt(lTotalCombustivelGAzure))
            End If
            If lTotalCombustivelGAMostra > 0 Or lTotalCombustivelGAAzure > 0 Then
                Call GeraLinhaBdAzureXCliente("VENDA DE COMBUSTÍVEL GA", CInt(lTotalCombustivelGAMostra), CInt(lTotalCombustivelGAAzure))
            End If

            ' The card list is the union of card codes found in movements or in
            ' Baixa_Cartao_Credito within the range. UNION drops duplicates, so a card present in
            ' both tables is checked once. The final ORDER BY sorts the combined result.
            lSbSQL.Clear()
            ' The LEFT JOIN keeps cards that have movements but no Cartao_Credito row. Their Nome
            ' is NULL and reads as an empty string through ToString, so such a card is handled as
            ' credit in the loop.
            lSbSQL.Append("SELECT [Codigo do Cartao], Cartao_Credito.Nome")
            lSbSQL.Append("  FROM Movimento_Cartao_Credito")
            lSbSQL.Append("  LEFT JOIN Cartao_Credito On ( Movimento_Cartao_Credito.[Codigo do Cartao] = Cartao_Credito.Codigo )")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            ' Grouping on code and name gives one row per card from each table before the union.
            lSbSQL.Append(" GROUP BY [Codigo do Cartao], Cartao_Credito.Nome")
            lSbSQL.Append(" UNION ")

            ' The second half of the union reads Baixa_Cartao_Credito with the same company and
            ' date filters.
            lSbSQL.Append("SELECT [Codigo do Cartao], Cartao_Credito.Nome")
            lSbSQL.Append("  FROM Baixa_Cartao_Credito")
            lSbSQL.Append("  LEFT JOIN Cartao_Credito On ( Baixa_Cartao_Credito.[Codigo do Cartao] = Cartao_Credito.Codigo )")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
            lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(" GROUP BY [Codigo do Cartao], Cartao_Credito.Nome")
            ' This ORDER BY applies to the combined union result, so cards come out in code order.
            lSbSQL.Append(" ORDER BY [Codigo do Cartao], Cartao_Credito.Nome")
            lDVCombustivel = lConexaoBdCliente.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

            ' Each card goes through an Azure administrator lookup, an Azure movement count and
            ' two local counts, and then writes one report line.
            For lIntCartao = 0 To lDVCombustivel.Count - 1
                lSbSQL.Clear()
                ' The administrator lookup runs on Azure. It is keyed by the local card code,
                ' placed in either the debit or the credit code column.
                lSbSQL.Append("SELECT Codigo")
                lSbSQL.Append(" FROM AdministradoraCartao")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                ' A card counts as debit when its upper-cased name contains DEBITO or DÉBITO, and
                ' lDebito is then set to False. Since lDebito feeds the Credito filter below,
                ' debit cards match Credito = false and all other cards match Credito = true.
                If lDVCombustivel(lIntCartao).Item("Nome").ToString.ToUpper Like "*DEBITO*" _
                Or lDVCombustivel(lIntCartao).Item("Nome").ToString.ToUpper Like "*DÉBITO*" Then
                    ' For a name such as "Cartão Débito", ToUpper gives "CARTÃO DÉBITO", which
                    ' matches *DÉBITO* but not *DEBITO*. Like treats accented and unaccented
                    ' letters as different characters, which is why both spellings are tested. The
                    ' card code is appended unquoted, as a number.
                    lSbSQL.Append("   AND [Codigo Cartao Debito] = " & lDVCombustivel(lIntCartao).Item("Codigo do Cartao").ToString)
                    lDebito = False
                Else
                    lSbSQL.Append("   AND [Codigo Cartao Credito] = " & lDVCombustivel(lIntCartao).Item("Codigo do Cartao").ToString)
                    lDebito = True
                End If
                ' lQtdCartaoAzure receives the Codigo of the card administrator found in Azure,
                ' not a count. The next query uses it as [Codigo da ADM].
                lQtdCartaoAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

                lSbSQL.Clear()
                lSbSQL.Append("SELECT Count(1)")
                lSbSQL.Append(" FROM MovimentoCartao")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                ' The administrator code from the lookup ties the Azure movements to this local
                ' card.
                lSbSQL.Append("   AND [Codigo da ADM] = " & lQtdCartaoAzure.ToString)
                lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND Credito = " & gFuncoesDiversas.PreparaBooleano(lDebito, gFuncoesDiversas.bdEnumAzure))
                lQtdAzure = CLng(gConexaoAzure.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

                lSbSQL.Clear()
                lSbSQL.Append("SELECT Count(1)")
                lSbSQL.Append(" FROM Movimento_Cartao_Credito")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
                ' The local counts filter on the card code directly and use the same [Data de
                ' Emissao] range as Azure.
                lSbSQL.Append("   AND [Codigo do Cartao] = " & lDVCombustivel(lIntCartao).Item("Codigo do Cartao").ToString)
                lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
                ' Plain assignment resets the local figure for this card before the
                ' Baixa_Cartao_Credito count is added below.
                lQtdCliente = CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))

                lSbSQL.Clear()
                lSbSQL.Append("SELECT Count(1)")
                lSbSQL.Append(" FROM Baixa_Cartao_Credito")
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString)
                lSbSQL.Append("   AND [Codigo do Cartao] = " & lDVCombustivel(lIntCartao).Item("Codigo do Cartao").ToString)
                lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumSgp))
                ' The local figure is the Movimento_Cartao_Credito count plus the
                ' Baixa_Cartao_Credito count for the card. The Azure figure is the MovimentoCartao
                ' count for the matching administrator and credit flag.
                lQtdCliente += CLng(lConexaoBdCliente.MontaDsComApenas1Retorno(lSbSQL.ToString, 30))
                ' Each card line is labelled with the Nome from Cartao_Credito, appended to
                ' "CARTAO: ".
                Call GeraLinhaBdAzureXCliente("CARTAO: " & lDVCombustivel(lIntCartao).Item("Nome"), lQtdAzure, lQtdCliente)
            Next
            ' Releases the card list after the last card line.
            lDVCombustivel.Dispose()

            '------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            ' A failure anywhere in the comparison shows a message, logs it and stops. Lines
            ' already written stay in the output.
            MessageBox.Show("Erro ao fazer consistência BD Cliente x Azure." & Chr(13) & Chr(10) & _
                            "Erro:" & Err.Description, _
                            "Erro Desconhecido!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The log entry uses the same text as the one in the first Catch, so the two failures
            ' look alike in the log. Only the message box shown here tells them apart.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopImportaDoSgp Erro desconhecido.", Err.Description, "")
            ' The connection is closed before the early exit, since the final FechaConexao after
            ' the Try is skipped.
            lConexaoBdCliente.FechaConexao()
            Exit Sub
        End Try
        ' The local connection is closed here when both Try blocks finish; the second Catch
        ' closes it itself before leaving through Exit Sub.
        lConexaoBdCliente.FechaConexao()
    End Sub

End Class
