' Reads and writes rows of the Movimento_Cupom_Fiscal_Item table, one fiscal-coupon item per row,
' using the program's global database helpers. Each statement is built as text in sbSQL and run
' through gBdFuncoesDiversas. The write, count and DataSet methods catch exceptions, log them with
' the SQL text through gFuncoesDiversas.CriaLog, and return False, zero or the DataSet object
' instead of rethrowing. Single rows are addressed by Empresa, Codigo da Ecf, Data, Numero do
' Cupom and Ordem. Lookups go through PreparaSbSQL, then Localizar, which on a hit can copy the
' reader's current row into the properties via AtribuiValor and close the reader.
Imports System.Data.OleDb

Public Class cSgpMovCupomFiscalItem
    ''' <summary>
    ''' Each property mirrors one column of the table. Empresa, CodigoEcf, Data, NumeroCupom and
    ''' Ordem are the five values that every single-row method receives as its filter.
    ''' </summary>
    Public Property Empresa As short
    Public Property NumeroCupom As integer
    Public Property Data As date
    Public Property Ordem As short
    Public Property CodigoProduto As integer
    Public Property ValorUnitario As decimal
    Public Property Quantidade As decimal
    Public Property ValorTotal As decimal
    Public Property ItemCancelado As boolean
    Public Property ValorDesconto As decimal
    Public Property ValorAcrescimo As decimal
    Public Property DescontoEmbutido As boolean
    Public Property Periodo As short
    Public Property TipoCombustivel As string
    Public Property CodigoEcf As short
    Public Property CodigoAliquota As short
    Public Property CodigoGrupo As short

    ''' <summary>
    ''' Alterar registro 
    ''' </summary>
    ''' <param name="pEmpresa">Empresa</param>
    ''' <param name="pCodigoEcf">Codigo da Ecf</param>
    ''' <param name="pData">Data</param>
    ''' <param name="pNumeroCupom">Numero do Cupom</param>
    ''' <param name="pOrdem">Ordem</param>
    public function Alterar(pEmpresa As short, pCodigoEcf As short, pData As date, pNumeroCupom As integer, pOrdem As short) As boolean
        ' Stays False unless ExecutaCmdSgp runs and reports success, so a caught exception also
        ' yields False.
        Dim xRetorno As boolean = false

        Try

            ' The builder is cleared first so text left by an earlier call on this object is not
            ' prefixed to the UPDATE.
            sbSQL.Clear()
            sbSQL.Append("UPDATE Movimento_Cupom_Fiscal_Item SET ")

            ' The first argument 2 puts the column label before each value. The first label has no
            ' leading comma and every later one starts with ", ", so the SET list stays valid only
            ' while Empresa remains first.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Cupom] = ", Me.NumeroCupom.ToString, gBdFuncoesDiversas.bdEnumSgp)
            ' Data is rewritten along with the other key columns. Because the WHERE uses the p
            ' parameters and not the properties, loading a row, changing Ordem from 2 to 3 and
            ' calling Alterar with the old key moves that row to the new key.
            gBdFuncoesDiversas.sqlDataSB( 2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Ordem = ", Me.Ordem.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Produto] = ", Me.CodigoProduto.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Unitario] = ", Me.ValorUnitario.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", Quantidade = ", Me.Quantidade.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Total] = ", Me.ValorTotal.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Item Cancelado] = ", Me.ItemCancelado.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Desconto] = ", Me.ValorDesconto.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Acrescimo] = ", Me.ValorAcrescimo.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Desconto Embutido] = ", Me.DescontoEmbutido.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Periodo = ", Me.Periodo.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", Me.TipoCombustivel, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Ecf] = ", Me.CodigoEcf.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Aliquota] = ", Me.CodigoAliquota.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Grupo] = ", Me.CodigoGrupo.ToString, gBdFuncoesDiversas.bdEnumSgp)

            ' Key values are appended as plain ToString text, and the date goes through
            ' PreparaData, so they are formatted the same way as in the other methods of this
            ' class.
            sbSQL.Append( " WHERE Empresa = " & pEmpresa.ToString )
            sbSQL.Append( " AND [Codigo da Ecf] = " & pCodigoEcf.ToString )
            sbSQL.Append( " AND Data = " & gFuncoesDiversas.PreparaData( pData, gBdFuncoesDiversas.bdEnumSgp ) )
            sbSQL.Append( " AND [Numero do Cupom] = " & pNumeroCupom.ToString )
            sbSQL.Append( " AND Ordem = " & pOrdem.ToString )

            xRetorno = gBdFuncoesDiversas.ExecutaCmdSgp( sbSQL.ToString, Me.GetType.Name & ":Alterar" )

        Catch bdEx As Exception
            ' The logged SQL is whatever sbSQL held when the exception occurred, which may be a
            ' partial statement.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno

    End function

    ''' <summary>
    ''' Alterar o Valor Total
    ''' </summary>
    ''' <param name="pEmpresa">Empresa</param>
    ''' <param name="pCodigoEcf">Codigo da ECF</param>
    ''' <param name="pData">Data do Cupom</param>
    ''' <param name="pNumeroCupom">Numero do Cupom</param>
    ''' <param name="pOrdem">Ordem do Item</param>
    ''' <param name="pValorTotal">Valor Total</param>
    public function AlterarValorTotal(pEmpresa As short, pCodigoEcf As short, pData As date, pNumeroCupom As integer, pOrdem As short, pValorTotal As decimal) As boolean
        ' Returns False on failure, just as Alterar does.
        Dim xRetorno As boolean = false

        Try

            sbSQL.Clear()
            sbSQL.Append("UPDATE Movimento_Cupom_Fiscal_Item SET ")

            ' Only [Valor Total] is changed. The object's properties are neither read nor updated,
            ' and the column is not recomputed from Valor Unitario and Quantidade.
            gBdFuncoesDiversas.sqlValorSB(2, "[Valor Total] = ", pValorTotal.ToString, gBdFuncoesDiversas.bdEnumSgp)

            sbSQL.Append( " WHERE Empresa = " & pEmpresa.ToString )
            sbSQL.Append( " AND [Codigo da Ecf] = " & pCodigoEcf.ToString )
            sbSQL.Append( " AND Data = " & gFuncoesDiversas.PreparaData( pData, gBdFuncoesDiversas.bdEnumSgp ) )
            sbSQL.Append( " AND [Numero do Cupom] = " & pNumeroCupom.ToString )
            sbSQL.Append( " AND Ordem = " & pOrdem.ToString )

            xRetorno = gBdFuncoesDiversas.ExecutaCmdSgp( sbSQL.ToString, Me.GetType.Name & ":AlterarValorTotal" )

        Catch bdEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AlterarValorTotal - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno

    End function

    ''' <summary>
    ''' Excluir
    ''' </summary>
    ''' <param name="pEmpresa">Empresa</param>
    ''' <param name="pCodigoEcf">Codigo da ECF</param>
    ''' <param name="pData">Data</param>
    ''' <param name="pNumeroCupom">Numero do Cupom</param>
    ''' <param name="pOrdem">Ordem</param>
    public function Excluir(pEmpresa As short, pCodigoEcf As short, pData As date, pNumeroCupom As integer, pOrdem As short) As boolean
        ' Returns False on failure, just as Alterar does.
        Dim xRetorno As boolean = false

        Try

            sbSQL.Clear()
            ' The WHERE clause matches all five key columns, so at most the one item identified by
            ' the key is removed.
            sbSQL.Append("DELETE FROM Movimento_Cupom_Fiscal_Item")
            sbSQL.Append( " WHERE Empresa = " & pEmpresa.ToString )
            sbSQL.Append( " AND [Codigo da Ecf] = " & pCodigoEcf.ToString )
            sbSQL.Append( " AND Data = " & gFuncoesDiversas.PreparaData( pData, gBdFuncoesDiversas.bdEnumSgp ) )
            sbSQL.Append( " AND [Numero do Cupom] = " & pNumeroCupom.ToString )
            sbSQL.Append( " AND Ordem = " & pOrdem.ToString )

            xRetorno = gBdFuncoesDiversas.ExecutaCmdSgp( sbSQL.ToString, Me.GetType.Name & ":Excluir" )

        Catch bdEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno

    End function

    ''' <summary>
    ''' Excluir Range de Datas
    ''' </summary>
    ''' <param name="pEmpresa">Empresa</param>
    ''' <param name="pCodigoECF">Codigo da ECF</param>
    ''' <param name="pDataInicial">Data Inicial</param>
    ''' <param name="pDataFinal">Data Final</param>
    public function ExcluirDatas(pEmpresa as short, pCodigoECF As short, pDataInicial As date, pDataFinal As date) As boolean
        ' Returns False on failure, just as Alterar does.
        Dim xRetorno As boolean = false

        Try

            sbSQL.Clear()
            ' Deletes every item of one company and ECF whose Data lies in the range. The range
            ' includes both ends, so passing the same date twice clears that single day. If
            ' pDataInicial is later than pDataFinal, no row matches.
            sbSQL.Append("DELETE FROM Movimento_Cupom_Fiscal_Item")
            sbSQL.Append( " WHERE Empresa = " & pEmpresa.ToString )
            sbSQL.Append( " AND [Codigo da ECF] = " & pCodigoECF.ToString )
            sbSQL.Append( " AND Data >= " & gFuncoesDiversas.PreparaData(pDataInicial, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append( " AND Data <= " & gFuncoesDiversas.PreparaData(pDataFinal, gBdFuncoesDiversas.bdEnumSgp))

            xRetorno = gBdFuncoesDiversas.ExecutaCmdSgp( sbSQL.ToString, Me.GetType.Name & ":ExcluirDatas" )

        Catch bdEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ExcluirDatas - Erro", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno

    End function

    ''' <summary>
    ''' Inserts the current property values as a new row. Whether the key already exists is not
    ''' checked here; any resulting failure is logged and returned as False.
    ''' </summary>
    public function Incluir As boolean
        Dim xRetorno As boolean = false

        Try
            sbSQL.Clear()

            ' The column list must stay in the same order as the value calls below. Adding a
            ' column means adding it here and adding a call before the last one, which closes the
            ' VALUES list with " )".
            sbSQL.Append("INSERT INTO Movimento_Cupom_Fiscal_Item ( Empresa, [Numero do Cupom], Data, Ordem, [Codigo do Produto], ")
            sbSQL.Append("[Valor Unitario], Quantidade, [Valor Total], [Item Cancelado], [Valor do Desconto], ")
            sbSQL.Append("[Valor do Acrescimo], [Desconto Embutido], Periodo, [Tipo de Combustivel], [Codigo da Ecf], ")
            sbSQL.Append("[Codigo da Aliquota], [Codigo do Grupo] ) VALUES ( " )

            ' Mode 1 puts each value before its separator, the reverse of Alterar, so every call
            ' but the last passes ", ".
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroCupom.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlDataSB(1, Me.Data.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Ordem.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoProduto.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorUnitario.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlValorSB(1, Me.Quantidade.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorTotal.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            ' Unlike Alterar, the boolean is passed directly rather than as text.
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.ItemCancelado, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorDesconto.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorAcrescimo.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.DescontoEmbutido, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Periodo.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoEcf.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoAliquota.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp )
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoGrupo.ToString, " )", gBdFuncoesDiversas.bdEnumSgp )

            xRetorno = gBdFuncoesDiversas.ExecutaCmdSgp( sbSQL.ToString, Me.GetType.Name & ":Incluir" )

        Catch bdEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno
    End function

    ''' <summary>
    ''' Localizar Codigo
    ''' </summary>
    ''' <param name="pEmpresa">Empresa</param>
    ''' <param name="pCodigoEcf">Codigo da Ecf</param>
    ''' <param name="pData">Data</param>
    ''' <param name="pNumeroCupom">Numero do Cupom</param>
    ''' <param name="pOrdem">Ordem do Item</param>
    ''' <returns>Registro</returns>
    public function LocalizarCodigo(pEmpresa As short, pCodigoEcf As short, pData As date, pNumeroCupom As integer, pOrdem As short) as boolean
        ' No Try block here, so exceptions from the helpers propagate to the caller.
        Dim xRetorno As boolean = false

        Dim xSQL As string = " WHERE Empresa = " & pEmpresa.ToString
        xSQL = xSQL & " AND [Codigo da Ecf] = " & pCodigoEcf.ToString
        xSQL = xSQL & " AND Data = " & gFuncoesDiversas.PreparaData( pData, gBdFuncoesDiversas.bdEnumSgp )
        xSQL = xSQL & " AND [Numero do Cupom] = " & pNumeroCupom.ToString
        xSQL = xSQL & " AND Ordem = " & pOrdem.ToString

        ' An empty ordering string is passed because the five-column key already limits the result
        ' to one row.
        Me.PreparaSbSQL(xSQL, "")

        ' Reads at most one row, copies it into the properties and closes the reader. On False,
        ' the properties keep their earlier values.
        xRetorno = Me.Localizar(1, true, true, true)

        Return xRetorno

    End Function

    ''' <summary>
    ''' Montar o Dataset
    ''' </summary>
    ''' <param name="pSQL">String com a Instrução SQL</param>
    ''' <returns>DataSet</returns>
    public function MontaDS(pSQL as string) as dataset

        ' On failure the same DataSet object is returned, so callers get an object even when the
        ' fill did not complete.
        Dim objDs As New DataSet()
        Dim objDa As New oleDbDataAdapter()

        Try

            ' Uses the shared Sgp connection, and pSQL is run exactly as given. The table name
            ' passed to Fill is only the DataTable's name inside the DataSet, whatever pSQL
            ' selects.
            objDa = New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgp)
            objDa.Fill(objDs, "Movimento_Cupom_Fiscal_Item")

            Return objDs

        Catch bdEx As Exception

            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return objDs

        End Try

    End function

    ''' <summary>
    ''' Verificar Quantidade de Cupons em um determinado período
    ''' </summary>
    ''' <param name="pEmpresa">Empresa</param>
    ''' <param name="pCodigoECF">Codigo da ECF</param>
    ''' <param name="pDataInicial">Data Inicial</param>
    ''' <param name="pDataFinal">Data Final</param>
    ''' <returns>Quantidade de Registros</returns>
    public function QtdCuponsData( pEmpresa as short, pCodigoECF As short, pDataInicial As date, pDataFinal As date ) as integer
        ' Stays 0 when the query fails, returns no row, or the count is DBNull.
        Dim xRetorno As integer = 0
        Try

            sbSQL.Clear()
            ' COUNT(1) counts item rows, not distinct coupons, so one coupon with three items adds
            ' 3 to the result.
            sbSQL.Append("SELECT COUNT(1) AS Qtd")
            sbSQL.Append("  FROM Movimento_Cupom_Fiscal_Item")
            sbSQL.Append( " WHERE Empresa = " & pEmpresa.ToString )
            sbSQL.Append( " AND [Codigo da ECF] = " & pCodigoECF.ToString )
            sbSQL.Append( " AND Data >= " & gFuncoesDiversas.PreparaData(pDataInicial, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append( " AND Data <= " & gFuncoesDiversas.PreparaData(pDataFinal, gBdFuncoesDiversas.bdEnumSgp))

            ' As in LocalizarCodigo, the query is left in sbSQL before Localizar runs. Passing
            ' False for pAtribuiValor and pFecha keeps the reader open, so Qtd can be read from
            ' gDrTabelaSgp.
            If Me.Localizar(0, true, false, false) Then
                If Not IsDBNull( gBdFuncoesDiversas.gDrTabelaSgp("Qtd") ) Then
                    xRetorno = gBdFuncoesDiversas.gDrTabelaSgp("Qtd")
                End If
            End If

            ' The reader is closed on both paths, because Localizar was told not to close it.
            gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)

        Catch bdEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":QtdCuponsData - Erro desconhecido.", Err.Description, sbSQL.ToString )
            gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)
        End Try

        Return xRetorno

    End function
    ''' <summary>
    ''' Turns DBNull into Nothing so the assignments in AtribuiValor can convert it to each
    ''' property's default.
    ''' </summary>
    Private Function ValorCampo(pCampo As String) As Object
        If IsDBNull(gBdFuncoesDiversas.gDrTabelaSgp(pCampo)) Then Return Nothing
        Return gBdFuncoesDiversas.gDrTabelaSgp(pCampo)
    End Function

    Private Sub AtribuiValor()

        ' Holds the number of the column being copied, so a logged "xLocal=5" points to Codigo do
        ' Produto.
        Dim xLocal As Int16

        ' A DBNull value becomes the property's default. An unconvertible value stops the copy at that column. Properties before it
        ' already hold the new row's values, and those after it keep their previous ones.
        Try
            xLocal = 1
            Me.Empresa = ValorCampo("Empresa")
            xLocal = 2
            Me.NumeroCupom = ValorCampo("Numero do Cupom")
            xLocal = 3
            Me.Data = ValorCampo("Data")
            xLocal = 4
            Me.Ordem = ValorCampo("Ordem")
            xLocal = 5
            Me.CodigoProduto = ValorCampo("Codigo do Produto")
            xLocal = 6
            Me.ValorUnitario = ValorCampo("Valor Unitario")
            xLocal = 7
            Me.Quantidade = ValorCampo("Quantidade")
            xLocal = 8
            Me.ValorTotal = ValorCampo("Valor Total")
            xLocal = 9
            Me.ItemCancelado = ValorCampo("Item Cancelado")
            xLocal = 10
            Me.ValorDesconto = ValorCampo("Valor do Desconto")
            xLocal = 11
            Me.ValorAcrescimo = ValorCampo("Valor do Acrescimo")
            xLocal = 12
            Me.DescontoEmbutido = ValorCampo("Desconto Embutido")
            xLocal = 13
            Me.Periodo = ValorCampo("Periodo")
            xLocal = 14
            ' The If operator turns a null text column into "" rather than Nothing, so
            ' TipoCombustivel is never Nothing after a load.
            Me.TipoCombustivel = If(ValorCampo("Tipo de Combustivel"), "")
            xLocal = 15
            Me.CodigoEcf = ValorCampo("Codigo da Ecf")
            xLocal = 16
            Me.CodigoAliquota = ValorCampo("Codigo da Aliquota")
            xLocal = 17
            Me.CodigoGrupo = ValorCampo("Codigo do Grupo")

        Catch ex As Exception
            ' The exception is not rethrown, so Localizar still returns True after a partial copy.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)

        End Try

    End Sub

    ''' <summary>
    ''' Localizar Registro
    ''' </summary>
    ''' <param name="pQtdRegistro">Quantidade de Registros</param>
    ''' <param name="pLeRegistro">Ler Registro</param>
    ''' <param name="pAtribuiValor">Atribuir os Valores</param>
    ''' <param name="pFecha">Fechar a Conexão</param>
    ''' <returns>Registro</returns>
    Private Function Localizar( pQtdRegistro As short, pLeRegistro As boolean, pAtribuiValor As boolean, pFecha As boolean ) As boolean
        ' True only when LocalizarRegistroSgp reports a record; a failure inside AtribuiValor does
        ' not change this.
        Dim xRetorno As Boolean = False

        ' Its flags are passed straight through, and the SQL is the one already in sbSQL. With
        ' pAtribuiValor False, the reader is left for the caller, and pFecha only decides the
        ' explicit close below.
        If gBdFuncoesDiversas.LocalizarRegistroSgp(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") then
            xRetorno = true
            If pAtribuiValor then
                Call AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderSgp(true, True)
                End If
            End If
        End If

        Return xRetorno

    End Function

    ''' <summary>
    ''' Preparar a String sbSQL
    ''' </summary>
    ''' <param name="pCondicao">Condição</param>
    ''' <param name="pTipoOrdem">Tipo da Ordenação</param>
    Private Sub PreparaSbSQL(pCondicao As string, pTipoOrdem As string)
        ' Clears the builder so the SELECT replaces any earlier statement that Localizar would
        ' otherwise run.
        sbSQL.Clear()

        ' The columns follow the same order as the INSERT in Incluir and the names AtribuiValor
        ' reads, all 17 properties.
        sbSQL.Append("SELECT Empresa, [Numero do Cupom], Data, Ordem, [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Item Cancelado], [Valor do Desconto], [Valor do Acrescimo], [Desconto Embutido], Periodo, [Tipo de Combustivel], [Codigo da Ecf], [Codigo da Aliquota], [Codigo do Grupo]")
        sbSQL.Append(" FROM Movimento_Cupom_Fiscal_Item")
        sbSQL.Append(" ")
        ' pCondicao must begin with its own WHERE, as LocalizarCodigo does. Empty condition and
        ' ordering strings leave only trailing spaces and select every row in table order.
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub

End Class
