' Reads and writes rows of the MovimentoApuracaoICMS table, keyed by Empresa and Data, to and from
' the four properties. Inserts, updates and deletes build SQL text in sbSQL through the
' gBdFuncoesDiversas helpers and run it with ExecutaCmdAzure. Lookups build a SELECT with
' PreparaSbSQL, then Localizar runs it and, on a hit, AtribuiValor copies the current row into the
' properties before the reader is closed. Each method clears sbSQL before building, so one
' statement must be finished before the next method runs.
Imports System.Data.SqlClient
Public Class cMovimentoApuracaoICMS

    Public Property Empresa As Int16
    Public Property Data As Date
    Public Property ValorTotalAjustesDebito As Decimal
    Public Property ValorSaldoCredorICMS As Decimal

    ''' <summary>
    ''' Sets all four columns from the properties, key columns included, and finds the row by
    ''' pEmpresa and pData. Changing Empresa or Data before the call therefore moves the row to a
    ''' new key. Returns False after logging if an exception occurs.
    ''' </summary>
    Public Function Alterar(pEmpresa As Int16, pData As Date) As Boolean
        Dim xRetorno As Boolean = False

        Try

            sbSQL.Clear()

            sbSQL.Append("UPDATE MovimentoApuracaoICMS SET ")
            ' Mode 2 passes the prefix text before the value, while Incluir uses mode 1 with the
            ' value first and the trailing separator after it.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Data.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Total Ajustes a Debito] = ", ValorTotalAjustesDebito.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Saldo Credor do ICMS] = ", ValorSaldoCredorICMS.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' The WHERE clause uses the parameters rather than the properties, so the old key
            ' still locates the row.
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND Data = " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))

            xRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Alterar")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno

    End Function

    ''' <summary>
    ''' Deletes the single row for the given key and returns the result of ExecutaCmdAzure, or False
    ''' after logging an exception.
    ''' </summary>
    Public Function Excluir(pEmpresa As Int16, pData As Date) As Boolean
        Dim xRetorno As Boolean = False

        Try

            sbSQL.Clear()

            sbSQL.Append("DELETE FROM MovimentoApuracaoICMS")
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND Data = " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))

            xRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Excluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno
    End Function

    Public Function Incluir() As Boolean
        Dim xRetorno As Boolean = False

        Try

            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MovimentoApuracaoICMS ( Empresa, Data, [Valor Total Ajustes a Debito], ")
            sbSQL.Append("[Valor do Saldo Credor do ICMS] ) VALUES ( ")
            ' Values are appended in the column order listed above. The last call closes the
            ' VALUES list with " )".
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString(), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Data.ToString(), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, ValorTotalAjustesDebito.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, ValorSaldoCredorICMS.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            xRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Incluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return xRetorno
    End Function

    ''' <summary>
    ''' Looks for an exact key match. Localizar(1, True, True, True) reads one record, loads the
    ''' properties from it and closes the reader.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Int16, pData As Date) As Boolean
        Dim xLocalizou As Boolean = False
        Dim xCondicao As String

        xCondicao = " WHERE Empresa = " + pEmpresa.ToString
        xCondicao += " AND Data = " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)

        PreparaSbSQL(xCondicao, "")

        xLocalizou = Localizar(1, True, True, True)

        Return xLocalizou
    End Function

    Public Function LocalizarAnteriorA(pEmpresa As Int16, pData As Date) As Boolean
        Dim xLocalizou As Boolean = False
        Dim xCondicao As String

        xCondicao = " WHERE Empresa = " + pEmpresa.ToString
        xCondicao += " AND Data < " + gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)

        ' Descending order makes the first row read the latest date before pData. For example,
        ' with rows for the ends of January and February and pData at the end of March, the
        ' February row is loaded.
        PreparaSbSQL(xCondicao, "ORDER BY DATA DESC")

        xLocalizou = Localizar(1, True, True, True)

        Return xLocalizou
    End Function

    ''' <summary>
    ''' Runs any pSQL on gConnAzure into a table named MovimentoApuracaoICMS. On error it logs and
    ''' returns whatever the DataSet holds, possibly nothing.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim xDS As New DataSet
        Dim xDadosAdapter As New SqlDataAdapter

        Try
            xDadosAdapter = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            xDadosAdapter.Fill(xDS, "MovimentoApuracaoICMS")
            Return xDS
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return xDS
        End Try

    End Function

    ''' <summary>
    ''' xLocal records which column was being converted, so the log shows the failing field.
    ''' Properties set before the failure keep their new values.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Int16
        Try
            xLocal = 1
            Me.Empresa = CShort(gBdFuncoesDiversas.gDrTabelaAzure("Empresa"))
            xLocal = 2
            Me.Data = CDate(gBdFuncoesDiversas.gDrTabelaAzure("Data"))
            xLocal = 3
            Me.ValorTotalAjustesDebito = CDec(gBdFuncoesDiversas.gDrTabelaAzure("Valor Total Ajustes a Debito"))
            xLocal = 4
            Me.ValorSaldoCredorICMS = CDec(gBdFuncoesDiversas.gDrTabelaAzure("Valor do Saldo Credor do ICMS"))

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & CInt(xLocal))
        End Try
    End Sub

    Private Function Localizar(pQtdRegistro As Int16, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Dim xLocalizou As Boolean = False

        ' The properties are loaded only when pAtribuiValor is set, and the reader is closed here
        ' only when pFecha is also set.
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name + ":Localizar:") = True Then
            xLocalizou = True
            If pAtribuiValor = True Then
                Call AtribuiValor()
                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If

        End If

        Return xLocalizou
    End Function

    ''' <summary>
    ''' The spaces keep the condition and ordering apart. An empty pTipoOrdem leaves the query
    ''' unordered.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Data, [Valor Total Ajustes a Debito], [Valor do Saldo Credor do ICMS]")
        sbSQL.Append(" FROM MovimentoApuracaoICMS")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
