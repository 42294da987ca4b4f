''' <summary>
''' Holds one product row as typed properties, loads it by code, bar code or name, and returns ad
''' hoc queries as a DataSet. Each finder first builds the SELECT text in sbSQL with PreparaSbSQL,
''' then calls Localizar. Localizar asks gBdFuncoesDiversas.LocalizarRegistroSgp for the record, and
''' AtribuiValor copies the current gDrTabelaSgp row into the properties. The class and those shared
''' gBdFuncoesDiversas members therefore have to be used in that order, one lookup at a time.
''' MontaDS stands apart and runs any SQL text it is given on gConnSgp.
''' </summary>
Public Class cSgpProduto

    Public Property CodigoGrupo() As Int16
    Public Property Codigo() As Int32
    Public Property Nome() As String
    Public Property Unidade() As String
    Public Property PrecoVenda() As Decimal
    Public Property PrecoCustoAnterior() As Decimal
    Public Property PrecoCusto() As Decimal
    Public Property PrecoCustoMedio() As Decimal
    Public Property EstoqueMinimo() As Decimal
    Public Property EstoqueMaximo() As Decimal
    Public Property EstoqueFisico() As Decimal
    ''' <summary>
    ''' When the column is DBNull, AtribuiValor converts the string "00:00:00" to a Date, which
    ''' gives midnight of 1 January of year 1 rather than Nothing. The same holds for DataAcerto and
    ''' DataAlteracao.
    ''' </summary>
    Public Property DataUltimaCompra() As Date
    Public Property DataAcerto() As Date
    Public Property Comissao() As Boolean
    Public Property Inativo() As Boolean
    Public Property CodigoAliquota() As Int16
    Public Property CodigoSubGrupo() As Int16
    Public Property MargemLucroDesejada() As Decimal
    Public Property ExclusivoPosto() As Boolean
    Public Property ExclusivoLoja() As Boolean
    Public Property TipoCombustivel() As String
    Public Property CodigoBarra() As String
    Public Property DescontoEspecial() As Decimal
    Public Property PercentualComissao() As Decimal
    Public Property ImprimeCupomFiscal() As Boolean
    Public Property ComissaoEmPercentual() As Boolean
    Public Property CSTICMS() As Int16
    Public Property CSTIPI() As Int16
    Public Property CSTCOFINS() As Int16
    Public Property CSTPIS() As Int16
    Public Property CodigoNCM() As String
    Public Property TipoProduto() As Int16
    Public Property CodigoServico() As Int16
    Public Property DataAlteracao() As Date

    ''' <summary>
    ''' The code is an Int32, so its ToString is joined into the WHERE clause as it stands. For 42,
    ''' sbSQL ends with "FROM Produto  WHERE Codigo = 42 ". The result is True only when a record
    ''' was found and every property loaded.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pCodigo As Int32) As Boolean
        Dim xRetorno As Boolean = False

        Dim xSQL As String = " WHERE Codigo = " & pCodigo.ToString
        PreparaSbSQL(xSQL)
        xRetorno = Localizar(1, True, True, True)

        Return xRetorno

    End Function

    Public Function LocalizarCodigoBarra(ByVal pCodigoBarra As String) As Boolean
        Dim xRetorno As Boolean = False

        ' Unlike the numeric code, the bar code goes through PreparaTexto with bdEnumSgp before it
        ' is joined into the WHERE clause. The lookup arguments match LocalizarCodigo, so the
        ' reader is closed after the values are copied.
        Dim xSQL As String = " WHERE [Codigo de Barra] = " & gFuncoesDiversas.PreparaTexto(pCodigoBarra, gBdFuncoesDiversas.bdEnumSgp)
        PreparaSbSQL(xSQL)
        xRetorno = Localizar(1, True, True, True)

        Return xRetorno

    End Function

    Public Function LocalizarNome(ByVal pNome As String) As Boolean
        Dim xRetorno As Boolean = False

        ' Matches on the whole name through PreparaTexto, just as the bar code lookup does. When
        ' several products share a name, the properties come from whichever row
        ' LocalizarRegistroSgp reads.
        Dim xSQL As String = " WHERE Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumSgp)
        PreparaSbSQL(xSQL)
        xRetorno = Localizar(1, True, True, True)

        Return xRetorno

    End Function

    ''' <summary>
    ''' Runs caller-supplied SQL and fills a table named "Produto" inside a new DataSet. The typed
    ''' properties are not touched.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim xDsRetorno As New DataSet
        Dim xDaRetorno As New OleDb.OleDbDataAdapter

        Try
            ' The adapter uses the shared gConnSgp connection, so that connection must already be
            ' set up when this runs.
            xDaRetorno = New OleDb.OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgp)
            xDaRetorno.Fill(xDsRetorno, "Produto")
            Return xDsRetorno
        Catch Ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            ' On failure the error and the SQL text are logged, and the DataSet is returned
            ' anyway. Callers can get an empty DataSet, or one with no "Produto" table, instead of
            ' an exception.
            Return xDsRetorno
        End Try
    End Function

#Region "Metodos Privados"
    ''' <summary>
    ''' Set to True only after the last column has been copied. Localizar reads it to tell a full
    ''' load from one that stopped partway.
    ''' </summary>
    Private mValoresAtribuidos As Boolean

    Private Sub AtribuiValor()
        Dim xLocal As Int16
        ' Cleared first so that a failure in this call can never leave a True from an earlier
        ' load.
        mValoresAtribuidos = False
        Try
            ' xLocal records the step before each column is read, and the catch logs it. For
            ' example, "xLocal=16" points to Codigo da Aliquota.
            xLocal = 1
            ' Each column is converted implicitly to its property type. Only the three date
            ' columns are checked for DBNull, so a null in any other column ends up in the catch.
            CodigoGrupo = gBdFuncoesDiversas.gDrTabelaSgp.Item("Codigo do Grupo")
            xLocal = 2
            Codigo = gBdFuncoesDiversas.gDrTabelaSgp.Item("Codigo")
            xLocal = 3
            Nome = gBdFuncoesDiversas.gDrTabelaSgp.Item("Nome")
            xLocal = 4
            Unidade = gBdFuncoesDiversas.gDrTabelaSgp.Item("Unidade")
            xLocal = 5
            PrecoVenda = gBdFuncoesDiversas.gDrTabelaSgp.Item("Preco de Venda")
            xLocal = 6
            PrecoCustoAnterior = gBdFuncoesDiversas.gDrTabelaSgp.Item("Preco de Custo Anterior")
            xLocal = 7
            PrecoCusto = gBdFuncoesDiversas.gDrTabelaSgp.Item("Preco de Custo")
            xLocal = 8
            PrecoCustoMedio = gBdFuncoesDiversas.gDrTabelaSgp.Item("Preco de Custo Medio")
            xLocal = 9
            EstoqueMinimo = gBdFuncoesDiversas.gDrTabelaSgp.Item("Estoque Minimo")
            xLocal = 10
            EstoqueMaximo = gBdFuncoesDiversas.gDrTabelaSgp.Item("Estoque Maximo")
            xLocal = 11
            EstoqueFisico = gBdFuncoesDiversas.gDrTabelaSgp.Item("Estoque Fisico")
            xLocal = 12
            If IsDBNull(gBdFuncoesDiversas.gDrTabelaSgp.Item("Data da Ultima Compra")) Then
                DataUltimaCompra = "00:00:00"
            Else
                DataUltimaCompra = gBdFuncoesDiversas.gDrTabelaSgp.Item("Data da Ultima Compra")
            End If
            xLocal = 13
            If IsDBNull(gBdFuncoesDiversas.gDrTabelaSgp.Item("Data do Acerto")) Then
                DataAcerto = "00:00:00"
            Else
                DataAcerto = gBdFuncoesDiversas.gDrTabelaSgp.Item("Data do Acerto")
            End If
            xLocal = 14
            Comissao = gBdFuncoesDiversas.gDrTabelaSgp.Item("Comissao")
            xLocal = 15
            Inativo = gBdFuncoesDiversas.gDrTabelaSgp.Item("Inativo")
            xLocal = 16
            CodigoAliquota = gBdFuncoesDiversas.gDrTabelaSgp.Item("Codigo da Aliquota")
            xLocal = 17
            CodigoSubGrupo = gBdFuncoesDiversas.gDrTabelaSgp.Item("Codigo do SubGrupo")
            xLocal = 18
            MargemLucroDesejada = gBdFuncoesDiversas.gDrTabelaSgp.Item("Margem de Lucro Desejada")
            xLocal = 19
            ExclusivoPosto = gBdFuncoesDiversas.gDrTabelaSgp.Item("Exclusivo Posto")
            xLocal = 20
            ExclusivoLoja = gBdFuncoesDiversas.gDrTabelaSgp.Item("Exclusivo Loja")
            xLocal = 21
            TipoCombustivel = gBdFuncoesDiversas.gDrTabelaSgp.Item("Tipo de Combustivel")
            xLocal = 22
            CodigoBarra = gBdFuncoesDiversas.gDrTabelaSgp.Item("Codigo de Barra")
            xLocal = 23
            DescontoEspecial = gBdFuncoesDiversas.gDrTabelaSgp.Item("Desconto Especial")
            xLocal = 24
            PercentualComissao = gBdFuncoesDiversas.gDrTabelaSgp.Item("Percentual da Comissao")
            xLocal = 25
            ImprimeCupomFiscal = gBdFuncoesDiversas.gDrTabelaSgp.Item("Imprime Cupom Fiscal")
            xLocal = 26
            ComissaoEmPercentual = gBdFuncoesDiversas.gDrTabelaSgp.Item("Comissao Em Percentual")
            xLocal = 27
            CSTICMS = gBdFuncoesDiversas.gDrTabelaSgp.Item("CST ICMS")
            xLocal = 28
            CSTIPI = gBdFuncoesDiversas.gDrTabelaSgp.Item("CST IPI")
            xLocal = 29
            CSTCOFINS = gBdFuncoesDiversas.gDrTabelaSgp.Item("CST COFINS")
            xLocal = 30
            CSTPIS = gBdFuncoesDiversas.gDrTabelaSgp.Item("CST PIS")
            xLocal = 31
            CodigoNCM = gBdFuncoesDiversas.gDrTabelaSgp.Item("Codigo NCM")
            xLocal = 32
            TipoProduto = gBdFuncoesDiversas.gDrTabelaSgp.Item("Tipo de Produto")
            xLocal = 33
            CodigoServico = gBdFuncoesDiversas.gDrTabelaSgp.Item("Codigo do Servico")
            xLocal = 34
            If IsDBNull(gBdFuncoesDiversas.gDrTabelaSgp.Item("Data da Alteracao")) Then
                DataAlteracao = "00:00:00"
            Else
                DataAlteracao = gBdFuncoesDiversas.gDrTabelaSgp.Item("Data da Alteracao")
            End If
            mValoresAtribuidos = True

        Catch Ex As Exception
            ' The exception is logged, not raised; Localizar returns False for a row that loaded
            ' only in part.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when LocalizarRegistroSgp finds a record and, if pAtribuiValor is set, when
    ''' AtribuiValor also loaded every column. The reader is closed here only when both
    ''' pAtribuiValor and pFecha are True.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Dim xRetorno As Boolean = False

        If gBdFuncoesDiversas.LocalizarRegistroSgp(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            xRetorno = True
            If pAtribuiValor Then
                AtribuiValor()
                ' The lookup has already succeeded, so here the result depends on whether the copy
                ' into the properties completed.
                xRetorno = mValoresAtribuidos
                If pFecha Then
                    ' This still runs after a partial load, so the reader is closed whether
                    ' mValoresAtribuidos is True or False.
                    gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)
                End If
            End If
        End If
        Return xRetorno

    End Function

    ''' <summary>
    ''' The column list must keep the names that AtribuiValor reads by name. pTipoOrdem is joined
    ''' after the condition, so it has to be a full clause such as an ORDER BY.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, Optional ByVal pTipoOrdem As String = "")
        ' sbSQL is cleared before each build, so any text from the previous query is dropped.
        sbSQL.Clear()
        sbSQL.Append("SELECT [Codigo do Grupo], Codigo, Nome, Unidade, [Preco de Venda], [Preco de Custo Anterior], [Preco de Custo], [Preco de Custo Medio], [Estoque Minimo], [Estoque Maximo], [Estoque Fisico], [Data da Ultima Compra], [Data do Acerto], Comissao, Inativo, [Codigo da Aliquota], [Codigo do SubGrupo], [Margem de Lucro Desejada], [Exclusivo Posto], [Exclusivo Loja], [Tipo de Combustivel], [Codigo de Barra], [Desconto Especial], [Percentual da Comissao], [Imprime Cupom Fiscal], [Comissao Em Percentual], [CST ICMS], [CST IPI], [CST COFINS], [CST PIS], [Codigo NCM], [Tipo de Produto], [Codigo do Servico], [Data da Alteracao]")
        sbSQL.Append(" FROM Produto")
        ' The spaces keep the clauses apart even when the condition has no leading blank. With the
        ' default empty pTipoOrdem, the query ends with a single trailing space.
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
