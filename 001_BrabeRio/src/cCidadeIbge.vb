''' <summary>
''' Keeps one CidadeIBGE row in the Codigo, Nome and UF properties and moves it to and from the
''' database by building SQL text in the shared sbSQL buffer. Alterar, Excluir and Incluir assemble
''' a full statement there and hand it to ExecutaCmdAzure, returning its result, or False after
''' logging the error with the SQL built so far. The two lookups put a WHERE clause into
''' PreparaSbSQL, then call Localizar, which fills the properties from the shared reader through
''' AtribuiValor before closing it. Since sbSQL is shared, each method clears it first and must
''' finish its statement before any other builder runs.
''' </summary>
Public Class cCidadeIbge
#Region "Propriedades"
    Public Property Codigo As String
    Public Property Nome As String
    Public Property UF As String
#End Region
#Region "Rotinas"
    ''' <summary>
    ''' pCodigo picks the row and the Codigo property is its new value, so the key can change:
    ''' pCodigo "123" with Codigo "456" moves that row to key 456.
    ''' </summary>
    Public Function Alterar(pCodigo As String) As Boolean
        Dim xRet As Boolean = False
        Try
            ' ** Inicializa a String do SQL.
            sbSQL.Clear()
            sbSQL.Append("UPDATE CidadeIBGE SET ")

            ' ** SET.
            gBdFuncoesDiversas.sqlTextoSB(2, "Codigo = ", Codigo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", UF = ", UF, gBdFuncoesDiversas.bdEnumAzure)

            ' ** WHERE.
            sbSQL.Append(" WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure))

            ' ** Grava no banco de dados.
            xRet = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch
            ' ** Grava o erro generalizado.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try

        Alterar = xRet
    End Function

    Public Function Excluir(pCodigo As String) As Boolean
        Dim xRet As Boolean = False

        Try
            ' ** Inicializa a SQL.
            sbSQL.Clear()
            ' No other filter is added, so every row whose Codigo matches is removed.
            sbSQL.Append("DELETE FROM CidadeIBGE")

            ' ** WHERE.
            sbSQL.Append(" WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure))

            ' ** Grava no banco de dados.
            xRet = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            ' ** Grava o erro generalizado.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try

        Excluir = xRet
    End Function

    Public Function Incluir() As Boolean
        Dim xRet As Boolean = False

        Try
            ' ** Inicializa a SQL.
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO CidadeIBGE ( Codigo, Nome, UF ) VALUES ( ")

            ' ** Enviar todos, mesmo vazio.
            gBdFuncoesDiversas.sqlTextoSB(1, Codigo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, UF, " )", gBdFuncoesDiversas.bdEnumAzure)

            ' ** Grava no banco de dados.
            xRet = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch
            ' ** Grava o erro generalizado.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try

        Incluir = xRet
    End Function

    Public Function LocalizarCodigo(pCodigo As String) As Boolean
        Dim xRet As Boolean = False
        Dim xCondicao As String

        xCondicao = " WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure)

        ' No ordering is passed, so the text is "SELECT Codigo, Nome, UF FROM CidadeIBGE  WHERE
        ' Codigo = ..." with a trailing space.
        Call PreparaSbSQL(xCondicao, "")
        xRet = Localizar(1, True, True, True)

        LocalizarCodigo = xRet
    End Function

    Public Function LocalizarNome(pUF As String, pNome As String) As Boolean
        Dim xRet As Boolean = False

        Dim xCondicao As String
        ' No leading space is needed here because PreparaSbSQL puts one between the table name and
        ' the condition.
        xCondicao = "WHERE UF = " & gFuncoesDiversas.PreparaTexto(pUF, gBdFuncoesDiversas.bdEnumAzure)
        xCondicao = xCondicao & " AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure)

        Call PreparaSbSQL(xCondicao, "")
        xRet = Localizar(1, True, True, True)

        LocalizarNome = xRet
    End Function

    Public Function MontaDS(pSQL As String) As DataSet
        Dim xDs As New DataSet

        Try
            ' Fill opens the connection if it is closed and closes it again afterwards.
            Dim da As New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            da.Fill(xDs, "CidadeIBGE")

            MontaDS = xDs
        Catch
            ' ** Grava o erro generalizado.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            ' On failure the caller still gets a DataSet, holding whatever was filled before the
            ' error, never Nothing.
            MontaDS = xDs
        End Try
    End Function

    Private Sub AtribuiValor()
        Dim xLocal As Short

        Try
            ' ******************************************************************
            ' ** Preenche os 3 campos - Codigo/Nome/UF.
            ' ******************************************************************
            xLocal = 1
            Codigo = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo")
            xLocal = 2
            Nome = gBdFuncoesDiversas.gDrTabelaAzure.Item("Nome")
            xLocal = 3
            UF = gBdFuncoesDiversas.gDrTabelaAzure.Item("UF")
        Catch ex As Exception
            ' ** Grava o erro generalizado.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    Private Function Localizar(pQtdRegistro As Short, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Dim xRet As Boolean = False

        ' The properties are filled only when LocalizarRegistroAzure reports a row.
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            xRet = True

            If pAtribuiValor = True Then
                ' AtribuiValor reads the open reader, so it has to run before the reader is closed
                ' below.
                Call AtribuiValor()

                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If

        Localizar = xRet
    End Function

    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo, Nome, UF FROM CidadeIBGE")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region
End Class
