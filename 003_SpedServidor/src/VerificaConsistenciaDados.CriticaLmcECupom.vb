' Runs two consistency checks on the client SQL Server database of the selected company for the
' period lDataInicial to lDataFinal. The first compares each pump's opening and closing meter
' readings with the volume it dispensed. The second compares fiscal receipt header rows with item
' rows by row count, quantity and total value. Both build an OLE DB connection string from
' lEmpresa, query through cConexaoSgp and pass each finding to a line-writing routine. They share
' the form-level builder lSbSQL and update lblMensagem with Application.DoEvents between slow
' steps.
Imports BrabeRio

Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

#Region "Propriedades"

#End Region

#Region "Procedimentos e Funcoes"

    ''' <summary>
    ''' Groups the pump movements by pump and fuel type, taking the lowest opening reading, the
    ''' highest closing reading and the summed output. A row is marked "*" when closing minus
    ''' opening differs from that sum. Each row is written through
    ''' GeraLinhaCriticaDemonstracaoEncerranteLMC after a single header line. Unlike ObtenhaConexao,
    ''' this method reads lEmpresa without first checking whether it is set.
    ''' </summary>
    Private Sub CriticaDemonstracaoEncerranteLmc()

        Dim lConexao As cConexaoSgp
        Dim lBuilderCliente As New Text.StringBuilder
        Dim lDs As DataView
        Dim lCodigoBomba As Short

        Dim lBuilderCritica As New System.Text.StringBuilder
        Dim lMarcaCritica As String

        Try

            ' Only the "SQLSERVER" type yields a connection string. Any other type shows an error
            ' message and leaves before a query is built.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lBuilderCliente.Clear()
                lBuilderCliente.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
                lBuilderCliente.Append(lEmpresa.IPBD)
                lBuilderCliente.Append(",")
                lBuilderCliente.Append(lEmpresa.PortaBD)
                lBuilderCliente.Append(";INITIAL CATALOG=")
                lBuilderCliente.Append(lEmpresa.NomeBD)
                lBuilderCliente.Append(";USER ID=")
                lBuilderCliente.Append(lEmpresa.UsuarioBD)
                lBuilderCliente.Append(";PASSWORD=")
                lBuilderCliente.Append(lEmpresa.SenhaBD)
                lBuilderCliente.Append(";")
            Else
                MessageBox.Show("O SGBD=" & lEmpresa.TipoBD & vbCrLf & "Da empresa=" & lEmpresa.Codigo & " - " & lEmpresa.NomeFantasia & vbCrLf & "Não é reconhecido pelo sistema.", "Tipo de Banco Não Identificado!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' CONEXAO CLIENTE
            lblMensagem.Text = "Aguarde... Abrindo Conexão com o BD Cliente..."
            ' Lets the form repaint the label before the connection is opened, since opening can
            ' block the UI thread.
            Application.DoEvents()

            lConexao = New cConexaoSgp(lBuilderCliente.ToString())
            ' If the connection cannot be opened the method returns without a message, so the
            ' query block below never runs on a closed connection.
            If Not (lConexao.AbreConexao) Then
                Exit Sub
            End If

        Catch ex As Exception
            ' A failure while preparing the connection is only logged, and the check ends without
            ' any output.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".CriticaDemonstracaoEncerranteLmc Erro desconhecido.", Err.Description, "")
            Exit Sub
        End Try

        Try

            lBuilderCritica.Clear()
            lblMensagem.Text = "Aguarde... Lendo Abertura/Encerrantes de Bombas..."
            Application.DoEvents()

            ' lSbSQL is shared with ObtenhaDadosCriticaCabecalhoItemCupom, so it must be cleared
            ' before each new statement.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo da Bomba], [Tipo de Combustivel], ")
            lSbSQL.Append("MIN(Abertura) AS Abertura, ")
            lSbSQL.Append("MAX(Encerrante) AS Encerrante, ")
            lSbSQL.Append("SUM([Quantidade da Saida]) AS Total")
            lSbSQL.Append(" FROM Movimento_Bomba_LMC")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD.ToString())
            ' Both date bounds are inclusive, and the dates are formatted by PreparaData for the
            ' database type given by bdEnumSgp.
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append(" GROUP BY [Codigo da Bomba], [Tipo de Combustivel]")
            lSbSQL.Append(" ORDER BY [Codigo da Bomba], [Tipo de Combustivel]")
            lDs = lConexao.MontaDS(lSbSQL.ToString()).Tables(0).DefaultView()
            ' The header line is written before the loop, so it appears even when the query
            ' returns no rows.
            GeraLinhaCriticaDemonstracaoEncerranteLMC("CABECALHO", 0, 0, 0, 0, "")

            ' lCodigoBomba holds the row position in the view, not a pump code. The pump code is
            ' read from the row's own column.
            For lCodigoBomba = 0 To lDs.Count - 1

                ' For example, an opening reading of 1000, a closing reading of 1500 and a total
                ' of 500 give a blank mark. A total of 480 gives "*".
                If (lDs.Item(lCodigoBomba).Item("Encerrante") - lDs.Item(lCodigoBomba).Item("Abertura") = lDs.Item(lCodigoBomba).Item("Total")) Then
                    lMarcaCritica = " "
                Else
                    lMarcaCritica = "*"
                End If

                ' The fuel type is trimmed and the pump code is converted to Short before the line
                ' is generated.
                GeraLinhaCriticaDemonstracaoEncerranteLMC(lDs.Item(lCodigoBomba).Item("Tipo de Combustivel").ToString.Trim(), CType(lDs.Item(lCodigoBomba).Item("Codigo da Bomba"), Short), lDs.Item(lCodigoBomba).Item("Abertura"), lDs.Item(lCodigoBomba).Item("Encerrante"), lDs.Item(lCodigoBomba).Item("Total"), lMarcaCritica)

            Next

            ' gravando no txt...
            If lBuilderCritica.ToString.Length > 0 Then
                lArquivoGravacao.WriteLine(lBuilderCritica.ToString & vbCrLf)
            End If

            lDs.Dispose()

        Catch ex As Exception
            MessageBox.Show("Erro ao fazer crítica do LMC (Cliente)." & vbCrLf & _
                            "Erro:" & Err.Description, "Erro Desconhecido!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".CriticaDemonstracaoEncerranteLmc Erro desconhecido.", Err.Description, "")

            ' The connection is closed on the error path here, and on the normal path after the
            ' Try block.
            lConexao.FechaConexao()
            Exit Sub
        End Try

        lConexao.FechaConexao()

    End Sub

    ''' <summary>
    ''' Loads header rows and item rows for the period with the same column list and the same
    ''' ordering. The rows are then paired purely by position i. If the two row counts differ, only
    ''' that count discrepancy is reported and the per-row comparison is skipped. Otherwise each
    ''' pair is compared first on quantity and then on total value. The "CABECALHO" line is written
    ''' once, before the first discrepancy of either kind.
    ''' </summary>
    Private Sub CriticaCabecalhoEItemCupom()

        'declaração de variaveis
        Dim lDsCabec, lDsItem As DataView
        Dim i As Integer
        Dim lStrDiferenca As String
        Dim lQtdeCabec As Integer = 0
        Dim lQtdeItem As Integer = 0
        Dim lQtdeCabecEItemDiferentes As Boolean = False
        Dim lVlCabecQtde As Decimal = 0
        Dim lVlItemQtde As Decimal = 0
        Dim lCupom As Integer = 0
        Dim lData As Date
        Dim lEcf As Integer = 0

        Try
            lblMensagem.Text = "Aguarde... Lendo Tabela Movimento_Cupom_Fiscal..."
            Application.DoEvents()

            lDsCabec = ObtenhaDadosCriticaCabecalhoItemCupom("Movimento_Cupom_Fiscal")

            lblMensagem.Text = "Aguarde... Lendo Tabela Movimento_Cupom_Fiscal_Item..."
            Application.DoEvents()

            lDsItem = ObtenhaDadosCriticaCabecalhoItemCupom("Movimento_Cupom_Fiscal_Item")

            'primeira critica se existe a mesma quantidade de linhas nas duas tabelas
            lQtdeCabec = lDsCabec.Count
            lQtdeItem = lDsItem.Count
            ' For example, 120 header rows against 118 item rows produce a single "QUANTIDADE DE
            ' REGISTROS" line with the difference 2 formatted to two decimals.
            If Not lQtdeCabec = lQtdeItem Then

                lStrDiferenca = RetornaValorPositivo(lQtdeCabec - lQtdeItem)
                GeraLinhaCriticaCabecalhoEItemCupom("CABECALHO", 0, 0, 0, 0, Nothing, 0)
                lQtdeCabecEItemDiferentes = True
                GeraLinhaCriticaCabecalhoEItemCupom("QUANTIDADE DE REGISTROS", lQtdeCabec, lQtdeItem, lStrDiferenca, 0, Nothing, 0)

                lDsCabec.Dispose()
                lDsItem.Dispose()

                Exit Sub
            End If

            For i = 0 To lQtdeCabec - 1

                'inicia variaveis para recuperar CUPOM, DATA E ECF (serve como chave composta)
                lCupom = 0
                ' The key of receipt number, date and ECF is reset for every pair. A zero or
                ' Nothing value means the key is not yet found, and later checks only fill in
                ' fields that are still empty.
                lData = Nothing
                lEcf = 0

                ' se existir quantidade calcula e joga na const. lVlCabecQtd
                If Not IsDBNull(lDsCabec(i).Item("Quantidade")) Then
                    lVlCabecQtde = Decimal.Parse(lDsCabec(i).Item("Quantidade").ToString)
                    lCupom = lDsCabec(i).Item("Numero do Cupom")
                    lData = lDsCabec(i).Item("Data")
                    lEcf = lDsCabec(i).Item("Codigo da Ecf")
                Else
                    lVlCabecQtde = 0
                End If

                ' se existir quantidade calcula e joga na const. lVlItemQtd
                If Not IsDBNull(lDsItem(i).Item("Quantidade")) Then
                    lVlItemQtde = Decimal.Parse(lDsItem(i).Item("Quantidade").ToString)

                    'continua recuperando CUPOM, DATA E ECF (serve como chave composta)
                    If lCupom = 0 Then lCupom = lDsItem(i).Item("Numero do Cupom")
                    If lData = Nothing Then lData = lDsItem(i).Item("Data")
                    If lEcf = 0 Then lEcf = lDsItem(i).Item("Codigo da Ecf")
                Else
                    lVlItemQtde = 0
                End If

                ' For example, a header quantity of 50.5 against an item quantity of 50 gives a
                ' difference of 0.5. That value is positive, so the pair is reported. Equal values
                ' return "0", which skips the report.
                lStrDiferenca = RetornaValorPositivo(lVlCabecQtde - lVlItemQtde)

                If CDbl(lStrDiferenca) > 0 Then
                    ' The same flag guards the quantity and value reports, so the header is
                    ' written only once per run.
                    If lQtdeCabecEItemDiferentes = False Then
                        GeraLinhaCriticaCabecalhoEItemCupom("CABECALHO", 0, 0, 0, 0, Nothing, 0)
                        lQtdeCabecEItemDiferentes = True
                    End If

                    GeraLinhaCriticaCabecalhoEItemCupom("QUANTIDADE EM LITROS", lVlCabecQtde, lVlItemQtde, lStrDiferenca, lCupom, lData, lEcf)
                End If

                'aqui redefine variaveis lVlCabecQtd e lVlItemQtd
                lVlCabecQtde = 0
                lVlItemQtde = 0

                'PROXIMAS SET DE LINHAS FAZEM A CRITICA DO VALOR TOTAL
                'define e calcula variavel lStrDiferenca e lVlCabec/lVlItem

                ' se existir valor total calcula e joga na const. lVlCabecQtd
                If Not IsDBNull(lDsCabec(i).Item("Valor Total")) Then
                    lVlCabecQtde = Decimal.Parse(lDsCabec(i).Item("Valor Total").ToString)

                    'continua recuperando CUPOM, DATA E ECF (serve como chave composta)
                    If lCupom = 0 Then lCupom = lDsCabec(i).Item("Numero do Cupom")
                    If lData = Nothing Then lData = lDsCabec(i).Item("Data")
                    If lEcf = 0 Then lEcf = lDsCabec(i).Item("Codigo da Ecf")
                Else
                    lVlCabecQtde = 0
                End If

                ' se existir valor total calcula e joga na const. lVlItemQtd
                If Not IsDBNull(lDsItem(i).Item("Valor Total")) Then
                    lVlItemQtde = Decimal.Parse(lDsItem(i).Item("Valor Total").ToString)

                    'continua recuperando CUPOM, DATA E ECF (serve como chave composta)
                    If lCupom = 0 Then lCupom = lDsItem(i).Item("Numero do Cupom")
                    If lData = Nothing Then lData = lDsItem(i).Item("Data")
                    If lEcf = 0 Then lEcf = lDsItem(i).Item("Codigo da Ecf")
                Else
                    lVlItemQtde = 0
                End If

                lStrDiferenca = RetornaValorPositivo(lVlCabecQtde - lVlItemQtde)

                If CDbl(lStrDiferenca) > 0 Then

                    If lQtdeCabecEItemDiferentes = False Then
                        GeraLinhaCriticaCabecalhoEItemCupom("CABECALHO", 0, 0, 0, 0, Nothing, 0)
                        lQtdeCabecEItemDiferentes = True
                    End If

                    GeraLinhaCriticaCabecalhoEItemCupom("VALOR TOTAL", lVlCabecQtde, lVlItemQtde, lStrDiferenca, lCupom, lData, lEcf)
                End If

            Next

            ' On an exception the views are not disposed here. The handler below only shows the
            ' error and logs it.
            lDsCabec.Dispose()
            lDsItem.Dispose()

        Catch ex As Exception
            MessageBox.Show("Erro ao fazer crítica dos cabeçalhos e itens dos cupons." & vbCrLf & _
                            "Erro:" & Err.Description, "Erro Desconhecido!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".CriticaCabecalhoEItemCupom Erro desconhecido.", Err.Description, "")
        End Try

    End Sub

    ''' <summary>
    ''' Builds a SELECT on the named table with the shared date range and company filter. The rows
    ''' are ordered by date, ECF, receipt number and Ordem, so header and item rows line up by
    ''' position. Errors are logged and rethrown with only the message, which the caller's handler
    ''' then reports. The Finally block closes the connection even after the Return.
    ''' </summary>
    Private Function ObtenhaDadosCriticaCabecalhoItemCupom(ByVal pNomeTabela As String) As DataView

        Dim lConexao As cConexaoSgp

        lConexao = ObtenhaConexao()

        Try

            lConexao.AbreConexao()

            lSbSQL.Clear()

            ' The table name is placed directly into the SQL text. It is only called with the two
            ' receipt table names from CriticaCabecalhoEItemCupom.
            lSbSQL.Append(String.Format("SELECT Empresa, [Numero do Cupom], Data, Quantidade, [Valor Total], [Codigo da Ecf] FROM {0}", pNomeTabela))

            lSbSQL.Append(String.Format(" WHERE Empresa = {0} AND Data >= {1} AND Data <= {2} ORDER BY Data, [Codigo da Ecf], [Numero do Cupom], Ordem", gFuncoesDiversas.gEmpresaBD.ToString, gFuncoesDiversas.PreparaData(lDataInicial, gFuncoesDiversas.bdEnumSgp), gFuncoesDiversas.PreparaData(lDataFinal, gFuncoesDiversas.bdEnumSgp)))

            Return lConexao.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".ObtenhaDadosCriticaCabecalhoItemCupom Erro Desconhecido.", ex.Message, "")
            Throw New Exception(ex.Message)
        Finally
            lConexao.FechaConexao()
        End Try

    End Function

    ''' <summary>
    ''' Returns a connection object that has been built but not opened. When lEmpresa is not set, it
    ''' is first defined from the company selected in cboEmpresa. An unsupported database type
    ''' raises an exception inside the Try block, which is logged, and Nothing is returned instead
    ''' of a connection.
    ''' </summary>
    Private Function ObtenhaConexao() As cConexaoSgp
        Dim lConexao As cConexaoSgp
        Dim lBuilderCliente As New Text.StringBuilder

        If IsNothing(lEmpresa) Then
            DefineEmpresa(cboEmpresa.SelectedValue)
        End If

        Try
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lBuilderCliente.Clear()
                lBuilderCliente.Append("PROVIDER=SQLOLEDB.1;DATA SOURCE=")
                lBuilderCliente.Append(lEmpresa.IPBD)
                lBuilderCliente.Append(",")
                lBuilderCliente.Append(lEmpresa.PortaBD)
                lBuilderCliente.Append(";INITIAL CATALOG=")
                lBuilderCliente.Append(lEmpresa.NomeBD)
                lBuilderCliente.Append(";USER ID=")
                lBuilderCliente.Append(lEmpresa.UsuarioBD)
                lBuilderCliente.Append(";PASSWORD=")
                lBuilderCliente.Append(lEmpresa.SenhaBD)
                lBuilderCliente.Append(";")
            Else
                Throw New Exception("O SGBD=" & lEmpresa.TipoBD & vbCrLf & "Da empresa=" & lEmpresa.Codigo & " - " & lEmpresa.NomeFantasia & vbCrLf & "Não é reconhecido pelo sistema.")
            End If

            ' CONEXAO CLIENTE
            lblMensagem.Text = "Aguarde... Abrindo Conexão com o BD Cliente..."
            Application.DoEvents()

            lConexao = New cConexaoSgp(lBuilderCliente.ToString())

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".ObtenhaConexao Erro desconhecido.", Err.Description, "")
            lConexao = Nothing
        End Try

        Return lConexao
    End Function

    ''' <summary>
    ''' Returns the absolute value as text formatted with thousands separators and two decimals,
    ''' using the current culture. For example, -1234.5 gives "1,234.50" under en-US formatting.
    ''' Zero returns the bare "0" rather than "0.00".
    ''' </summary>
    Private Function RetornaValorPositivo(ByVal pValor As Decimal) As String

        If pValor = 0 Then
            Return "0"
        ElseIf pValor < 0 Then
            Return Format((pValor * (-1)), "###,##0.00")
        Else
            Return Format(pValor, "###,##0.00")
        End If

    End Function

#End Region

End Class
