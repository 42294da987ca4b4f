Imports System.Data.SqlClient

Public Class cProdutoInventario
    Public Property Empresa As Short
    Public Property Data As DateTime
    Public Property Codigo As Short
    Public Property Quantidade As Decimal
    Public Property PrecoCusto As Decimal
    Public Property PrecoVenda As Decimal
    Public Property Unidade As String

    ''' <summary>
    ''' Rewrites every column, including the key columns Empresa, Data and Codigo, from the current
    ''' properties, while the WHERE clause matches the row by the parameters. If pCodigo is 5 and
    ''' Codigo is 7, the row stored under code 5 moves to code 7. Returns the result of
    ''' ExecutaCmdAzure, or False if an exception is logged.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Short, ByVal pData As DateTime, ByVal pCodigo As Short) As Boolean
        Alterar = False
        Try

            ' sbSQL is cleared first so that text from an earlier statement built in the same
            ' builder does not end up in this one.
            sbSQL.Clear()
            sbSQL.Append("UPDATE ProdutoInventario SET ")
            ' Mode 2 with the label before the value adds "column = value" pairs. Incluir uses
            ' mode 1 with the value before the separator to add the VALUES list.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Codigo = ", Codigo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Quantidade = ", Quantidade.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Preco de Custo] = ", PrecoCusto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Preco de Venda] = ", PrecoVenda.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Unidade = ", Unidade, gBdFuncoesDiversas.bdEnumAzure)
            ' The key comes from the parameters, not the properties, so the caller picks the
            ' target row on its own.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Codigo = " & pCodigo.ToString)
            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes only the row matching all three key parts. It returns False when the command reports
    ''' failure or an exception is logged.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Short, ByVal pData As DateTime, ByVal pCodigo As Short) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM ProdutoInventario")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Codigo = " & pCodigo.ToString)
            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row from the current properties. The column list order must match the order of
    ''' the value calls that follow.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO ProdutoInventario ( Empresa, Data, Codigo, Quantidade, [Preco de Custo], ")
            sbSQL.Append("[Preco de Venda], Unidade ) VALUES ( ")
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Quantidade.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, PrecoCusto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, PrecoVenda.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The closing parenthesis arrives as the separator of the last value. Without it the
            ' VALUES list would stay open.
            gBdFuncoesDiversas.sqlTextoSB(1, Unidade, " )", gBdFuncoesDiversas.bdEnumAzure)
            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Looks up one row by its full key and, on a match, loads its columns into the properties. It
    ''' returns True only when a record was read.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Short,
                                    ByVal pData As DateTime,
                                    ByVal pCodigo As Short) As Boolean

        LocalizarCodigo = False
        Dim lCondicao As String = " WHERE Empresa = " & pEmpresa.ToString
        lCondicao &= " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND Codigo = " & pCodigo.ToString
        ' An empty ordering string is passed because the full key selects at most one row.
        PreparaSbSQL(lCondicao, "")
        ' Asks for one record, to read it, copy it into the properties and then close the reader.
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Runs any query given to it and fills a table named "ProdutoInventario" in a new DataSet. On
    ''' failure it still returns that DataSet, empty or partly filled, never Nothing.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim lDs As New DataSet
        Dim lDa As SqlDataAdapter = New SqlDataAdapter

        Try
            lDa = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            lDa.Fill(lDs, "ProdutoInventario")
            MontaDS = lDs
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = lDs
        End Try

    End Function

    ''' <summary>
    ''' Copies the current row of the shared gDrTabelaAzure reader into the properties. If a
    ''' conversion fails, the properties read before it keep their new values and the rest keep
    ''' their old ones.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Short
        Try
            ' xLocal marks the field being converted, so the log shows which column failed;
            ' xLocal=5 points to Preco de Custo.
            xLocal = 1
            Empresa = CShort(gBdFuncoesDiversas.gDrTabelaAzure("Empresa"))
            xLocal = 2
            Data = CDate(gBdFuncoesDiversas.gDrTabelaAzure("Data"))
            xLocal = 3
            Codigo = CShort(gBdFuncoesDiversas.gDrTabelaAzure("Codigo"))
            xLocal = 4
            Quantidade = CDec(gBdFuncoesDiversas.gDrTabelaAzure("Quantidade"))
            xLocal = 5
            PrecoCusto = CDec(gBdFuncoesDiversas.gDrTabelaAzure("Preco de Custo"))
            xLocal = 6
            PrecoVenda = CDec(gBdFuncoesDiversas.gDrTabelaAzure("Preco de Venda"))
            xLocal = 7
            Unidade = CStr(gBdFuncoesDiversas.gDrTabelaAzure("Unidade"))
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & CInt(xLocal))
        End Try
    End Sub

    Private Function Localizar(ByVal pQtdRegistro As Short,
                               ByVal pLeRegistro As Boolean,
                               ByVal pAtribuiValor As Boolean,
                               ByVal pFecha As Boolean) As Boolean

        Dim lLeu As Boolean

        Localizar = False
        lLeu = gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro,
                                                   pLeRegistro,
                                                   pAtribuiValor,
                                                   pFecha,
                                                   Me.GetType.Name & ":Localizar:")
        ' Values are assigned, and the reader closed, only when a record was read. Closing here
        ' also requires pAtribuiValor, so a call with pAtribuiValor False never closes the reader
        ' in this method.
        If lLeu Then
            Localizar = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Builds the SELECT of all seven columns. Spaces are added around the condition and the
    ''' ordering so either may be empty or start without a space.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String,
                             ByVal pTipoOrdem As String)

        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Data, Codigo, Quantidade, [Preco de Custo], [Preco de Venda], Unidade")
        sbSQL.Append(" FROM ProdutoInventario")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub
End Class
