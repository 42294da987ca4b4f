''' <summary>
''' Reads and writes rows of the Produto table for one Empresa and Codigo key pair by building SQL
''' text in the sbSQL buffer, which every method clears and refills, so calls must not interleave.
''' The writes send the instance's public properties through the gBdFuncoesDiversas helpers and
''' ExecutaCmdAzure. The lookups fill sbSQL, directly or through PreparaSbSQL, and then call
''' Localizar. Localizar runs the query through LocalizarRegistroAzure and, when asked, copies the
''' current row of gDrTabelaAzure into the properties with AtribuiValor. Failures are logged through
''' CriaLog, and the caller gets False, an empty result or the default value.
''' </summary>
Public Class cProduto
    Public Property Empresa As Short
    Public Property Codigo As Short
    Public Property Nome As String
    Public Property CodigoBarra As String
    Public Property Unidade As String
    Public Property TipoProduto As Short
    Public Property CodigoNCM As String
    Public Property CodigoGenero As Short
    Public Property CodigoServico As Short
    Public Property CodigoAliquota As Short
    Public Property PercentualAliquota As Decimal
    Public Property TipoCombustivel As String
    Public Property DataAlteracao As Date
    Public Property CodigoGrupo As Short
    Public Property CodigoANP As String

    ''' <summary>
    ''' The SET list takes Empresa and Codigo from the properties, but the WHERE clause uses the
    ''' parameters, so a row can be moved to a new key. For example, with pCodigo 5 and Codigo 9,
    ''' row 5 becomes row 9. Mode 2 passes the column prefix before the value, while Incluir's mode
    ''' 1 passes the value before the separator.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Short, ByVal pCodigo As Short) As Boolean
        Alterar = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE Produto SET ")
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Codigo = ", Codigo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo de Barra] = ", CodigoBarra, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Unidade = ", Unidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Tipo de Produto] = ", TipoProduto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo NCM] = ", CodigoNCM, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Genero] = ", CodigoGenero.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Servico] = ", CodigoServico.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Aliquota] = ", CodigoAliquota.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Percentual da Aliquota] = ", PercentualAliquota.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", TipoCombustivel, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataHoraSB(2, ", [Data da Alteracao] = ", DataAlteracao, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Grupo] = ", CodigoGrupo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo ANP] = ", CodigoANP, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND Codigo = " & pCodigo)
            ' The result is whatever ExecutaCmdAzure reports. If an exception is raised, the
            ' function keeps False, and the log records the SQL text built so far.
            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Removes the single row matching the key parameters. The properties are neither read nor
    ''' changed.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Short, ByVal pCodigo As Short) As Boolean
        Excluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Produto")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND Codigo = " & pCodigo)
            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Passes pAtribuiValor as False, so the properties are left untouched and only the presence of
    ''' a row decides the result. Localizar's own close branch runs only when values are copied, so
    ''' pFecha here reaches only LocalizarRegistroAzure.
    ''' </summary>
    Public Function ExisteCodigo(ByVal pEmpresa As Short, ByVal pCodigo As Integer) As Boolean
        ExisteCodigo = False
        Dim xCondicao As String = " WHERE Empresa = " & pEmpresa
        xCondicao &= " AND Codigo = " & pCodigo
        PreparaSbSQL(xCondicao, "")
        ExisteCodigo = Localizar(1, True, False, True)
    End Function

    ''' <summary>
    ''' The column list and the fifteen value calls below must stay in the same order, because each
    ''' value is matched to its column by position.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO Produto ( Empresa, Codigo, Nome, [Codigo de Barra], Unidade, [Tipo de Produto], ")
            sbSQL.Append("[Codigo NCM], [Codigo do Genero], [Codigo do Servico], [Codigo da Aliquota], ")
            sbSQL.Append("[Percentual da Aliquota], [Tipo de Combustivel], [Data da Alteracao], [Codigo do Grupo], [Codigo ANP] ) VALUES ( ")
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoBarra, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Unidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, TipoProduto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoNCM, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoGenero.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoServico.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoAliquota.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, PercentualAliquota.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataHoraSB(1, DataAlteracao, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoGrupo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value passes " )" instead of ", ", which closes the VALUES list.
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoANP, " )", gBdFuncoesDiversas.bdEnumAzure)
            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' On success, every property holds the row's values and the reader is closed by Localizar.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Short, ByVal pCodigo As Short) As Boolean
        LocalizarCodigo = False
        Dim xCondicao As String = " WHERE Empresa = " & pEmpresa
        xCondicao &= " AND Codigo = " & pCodigo
        PreparaSbSQL(xCondicao, "")
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    Public Function LocalizarNome(ByVal pEmpresa As Short, ByVal pNome As String) As Boolean
        LocalizarNome = False
        Dim xCondicao As String = " WHERE Empresa = " & pEmpresa
        ' The name goes through PreparaTexto, while the numeric key is concatenated as it is.
        xCondicao &= " AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure)
        PreparaSbSQL(xCondicao, "")
        LocalizarNome = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Sorting by Codigo in descending order and taking one record loads the product with the
    ''' highest code for the company. For example, with codes 1, 2 and 7, product 7 is loaded.
    ''' </summary>
    Public Function LocalizarUltimo(ByVal pEmpresa As Short) As Boolean
        LocalizarUltimo = False
        Dim xCondicao As String = " WHERE Empresa = " & pEmpresa
        PreparaSbSQL(xCondicao, "ORDER BY Codigo DESC")
        LocalizarUltimo = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Errors are logged. On failure the caller gets an empty or partly filled DataSet.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim xDsTabela As New DataSet

        Try
            ' The SQL comes from the caller, not from sbSQL. Fill opens the connection if it is
            ' closed and restores its state afterwards.
            Dim xDaTabela As New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)

            xDaTabela.Fill(xDsTabela, "Produto")
            MontaDS = xDsTabela
        Catch
            MontaDS = xDsTabela
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
        End Try
    End Function

    ''' <summary>
    ''' Starts at 1, so a company with no products gets code 1. Otherwise, the first row of the
    ''' descending query holds the highest code. For example, with 1, 2 and 7, the result is 8.
    ''' </summary>
    Public Function ProximoCodigo(ByVal pEmpresa As Short) As Short
        ProximoCodigo = 1
        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo")
        sbSQL.Append(" FROM Produto")
        sbSQL.Append(" WHERE Empresa = ")
        sbSQL.Append(pEmpresa.ToString)
        sbSQL.Append(" ORDER BY Codigo DESC")
        ' Passes False for reading, copying and closing, so the Read call below moves to the first
        ' row itself, and the reader is closed here.
        If Localizar(1, False, False, False) Then
            If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                ProximoCodigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo") + 1
            End If
        End If
        gBdFuncoesDiversas.gDrTabelaAzure.Close()
    End Function

    ''' <summary>
    ''' Asks Localizar to read the row without copying or closing it, so the open reader still holds
    ''' the column read next. The reader is closed afterwards, whether or not a row was found, and
    ''' the result stays 0 when no row is found.
    ''' </summary>
    Public Function TrazCodigoGrupo(ByVal pEmpresa As Short, ByVal pCodigo As Short) As Short
        TrazCodigoGrupo = 0
        sbSQL.Clear()
        sbSQL.Append("SELECT [Codigo do Grupo] FROM Produto")
        sbSQL.Append(" WHERE Empresa = " & pEmpresa)
        sbSQL.Append(" AND Codigo = " & pCodigo)
        If Localizar(1, True, False, False) Then
            TrazCodigoGrupo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Grupo")
        End If
        gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
    End Function

    ''' <summary>
    ''' Follows the same open, read and close pattern as TrazCodigoGrupo, and returns an empty
    ''' string when no row is found.
    ''' </summary>
    Public Function TrazTipoCombustivel(ByVal pEmpresa As Short, ByVal pCodigo As Short) As String
        TrazTipoCombustivel = ""
        sbSQL.Clear()
        sbSQL.Append("SELECT [Tipo de Combustivel] FROM Produto")
        sbSQL.Append(" WHERE Empresa = " & pEmpresa)
        sbSQL.Append(" AND Codigo = " & pCodigo)
        If Localizar(1, True, False, False) Then
            TrazTipoCombustivel = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Combustivel")
        End If
        gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
    End Function

    ''' <summary>
    ''' xLocal records the column being read, so the log shows which one failed. A value that cannot
    ''' convert stops the copy at that column and is thrown again, so Localizar reports False. A
    ''' database NULL in Data da Alteracao reads as no date.
    ''' </summary>
    Private Sub AtribuiValor()
        ' A failure partway through leaves the earlier properties already overwritten and the
        ' later ones unchanged. For example, a failure logged as xLocal=7 means the first six
        ' properties already hold the new row.
        Dim xLocal As Short

        Try
            xLocal = 1
            Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            xLocal = 2
            Codigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo")
            xLocal = 3
            Nome = gBdFuncoesDiversas.gDrTabelaAzure("Nome")
            xLocal = 4
            CodigoBarra = gBdFuncoesDiversas.gDrTabelaAzure("Codigo de Barra")
            xLocal = 5
            Unidade = gBdFuncoesDiversas.gDrTabelaAzure("Unidade")
            xLocal = 6
            TipoProduto = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Produto")
            xLocal = 7
            CodigoNCM = gBdFuncoesDiversas.gDrTabelaAzure("Codigo NCM")
            xLocal = 8
            CodigoGenero = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Genero")
            xLocal = 9
            CodigoServico = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Servico")
            xLocal = 10
            CodigoAliquota = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da Aliquota")
            xLocal = 11
            PercentualAliquota = gBdFuncoesDiversas.gDrTabelaAzure("Percentual da Aliquota")
            xLocal = 12
            TipoCombustivel = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Combustivel")
            xLocal = 13
            ' A NULL date becomes Nothing, which is Date.MinValue for a Date property. Alterar and
            ' Incluir would then write that value back.
            DataAlteracao = If(IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure("Data da Alteracao")), Nothing, gBdFuncoesDiversas.gDrTabelaAzure("Data da Alteracao"))
            xLocal = 14
            CodigoGrupo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Grupo")
            xLocal = 15
            CodigoANP = gBdFuncoesDiversas.gDrTabelaAzure("Codigo ANP")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when LocalizarRegistroAzure finds a record, unless copying the values then
    ''' throws.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Localizar = False

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            ' The close call sits after the Try block, so the reader is closed even when
            ' AtribuiValor fails. When pAtribuiValor is False, Localizar closes nothing and leaves
            ' closing to LocalizarRegistroAzure or to the caller.
            If pAtribuiValor Then
                Try
                    AtribuiValor()
                Catch
                    Localizar = False
                End Try
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The column list must contain every column that AtribuiValor reads by name. If pTipoOrdem is
    ''' empty, the only effect is a trailing space.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Codigo, Nome, [Codigo de Barra], Unidade, [Tipo de Produto], [Codigo NCM], [Codigo do Genero], [Codigo do Servico], [Codigo da Aliquota], [Percentual da Aliquota], [Tipo de Combustivel], [Data da Alteracao], [Codigo do Grupo], [Codigo ANP] FROM Produto")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
