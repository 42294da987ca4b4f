''' <summary>
''' Keeps one UnidadeFederacao row, keyed by the text Codigo and carrying a name, an index and an
''' IBGE code, and inserts, updates, deletes or looks it up. Each operation rebuilds the shared
''' sbSQL from scratch. Lookups go through PreparaSbSQL, then Localizar, then AtribuiValor, which
''' copies the reader's current row into the properties. Text values pass through the helper's text
''' routines or PreparaTexto. Numeric values become decimal text appended through sqlNumeroSB or
''' plain concatenation. Failures are logged and reported as False.
''' </summary>
Public Class cUnidadeFederacao
#Region "Atributos"
    Public Property Codigo As String
    Public Property Nome As String
    Public Property Indice As Int16
    Public Property CodigoIBGE As Int16
#End Region

#Region "Rotinas"
#Region "Operacoes Basicas"
    ''' <summary>
    ''' pCodigo finds the row and the Codigo property becomes its new key, so one call can rename
    ''' the row and change the other three columns together.
    ''' </summary>
    Public Function Alterar(pCodigo As String) As Boolean
        Alterar = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE UnidadeFederacao SET ")
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._2_CAMPOS, "Codigo = ", Codigo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._2_CAMPOS, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            ' Int16 values are turned into text before the numeric helper; [Codigo IBGE] needs
            ' brackets because the column name has a space.
            gBdFuncoesDiversas.sqlNumeroSB(TIPO_CAMPO._2_CAMPOS, ", Indice = ", Indice.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(TIPO_CAMPO._2_CAMPOS, ", [Codigo IBGE] = ", CodigoIBGE.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure))
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function
    Public Function Excluir(pCodigo As String) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM UnidadeFederacao")
            sbSQL.Append(" WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure))
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO UnidadeFederacao ( Codigo, Nome, Indice, [Codigo IBGE] ) VALUES ( ")
            ' Value first, then its separator: the last value ends with " )" to close VALUES, so
            ' the order of these calls must match the column list above.
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._1_CAMPO, Codigo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._1_CAMPO, Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(TIPO_CAMPO._1_CAMPO, Indice.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(TIPO_CAMPO._1_CAMPO, CodigoIBGE.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function
#Region "Leituras"
    Public Function LocalizarCodigo(pCodigo As String) As Boolean
        LocalizarCodigo = False
        Dim Condicao As String
        Condicao = " WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure)
        PreparaSbSQL(Condicao)
        LocalizarCodigo = Me.Localizar
    End Function
    Public Function LocalizarNome(pNome As String) As Boolean
        LocalizarNome = False
        Dim Condicao As String
        Condicao = " WHERE Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure)
        PreparaSbSQL(Condicao)
        LocalizarNome = Me.Localizar
    End Function
    Public Function LocalizarIndice(pIndice As Int16) As Boolean
        LocalizarIndice = False
        Dim Condicao As String
        ' Numeric lookups concatenate the number directly, so 7 gives " WHERE Indice = 7".
        Condicao = " WHERE Indice = " & pIndice.ToString
        PreparaSbSQL(Condicao)
        LocalizarIndice = Me.Localizar
    End Function
    Public Function LocalizarIndice0(pIndice As Int16) As Boolean
        LocalizarIndice0 = False
        Dim Condicao As String
        ' Takes a one-based index and searches the stored value one lower, so pIndice 1 finds
        ' Indice 0. Subtracting the Integer literal widens to Integer, so -32768 yields -32769
        ' instead of overflowing.
        Condicao = " WHERE Indice = " & (pIndice - 1).ToString
        PreparaSbSQL(Condicao)
        LocalizarIndice0 = Me.Localizar
    End Function
    Public Function LocalizarCodigoIBGE(pCodigoIBGE As Int16) As Boolean
        LocalizarCodigoIBGE = False
        Dim Condicao As String
        Condicao = " WHERE [Codigo IBGE] = " & pCodigoIBGE.ToString
        PreparaSbSQL(Condicao)
        LocalizarCodigoIBGE = Me.Localizar
    End Function
#End Region

#End Region

#Region "Metodos Privados"
    ''' <summary>
    ''' Runs pSQL on its own adapter and leaves sbSQL untouched; on error it logs and returns the
    ''' same DataSet, never Nothing.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim lDs As New DataSet
        Dim lDa As New SqlClient.SqlDataAdapter

        Try
            lDa = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            lDa.Fill(lDs, "UnidadeFederacao")
            Return lDs
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return lDs
        End Try
    End Function
    Private Sub AtribuiValor()
        ' lLocal marks the column being read, 1 to 4, and is logged so a failed conversion, such
        ' as a database null in Indice or Codigo IBGE, can be traced; properties before that
        ' column are already updated.
        Dim lLocal As Int16 = Nothing
        Try
            lLocal = 1
            Codigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo")
            lLocal = 2
            Nome = gBdFuncoesDiversas.gDrTabelaAzure("Nome")
            lLocal = 3
            Indice = gBdFuncoesDiversas.gDrTabelaAzure("Indice")
            lLocal = 4
            CodigoIBGE = gBdFuncoesDiversas.gDrTabelaAzure("Codigo IBGE")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & lLocal)
        End Try
    End Sub
    ''' <summary>
    ''' With the defaults, one record is read, copied by AtribuiValor and the reader closed; only
    ''' the helper's result decides whether anything is copied.
    ''' </summary>
    Private Function Localizar(Optional pQtdRegistro As Int16 = 1, Optional pLeRegistro As Boolean = True,
                               Optional pAtribuiValor As Boolean = True, Optional pFecha As Boolean = True) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If
    End Function
    Private Sub PreparaSbSQL(pCondicao As String, Optional pTipoOrdem As String = "")
        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo, Nome, Indice, [Codigo IBGE]")
        sbSQL.Append(" FROM UnidadeFederacao")
        sbSQL.Append(" ")
        ' The caller's condition and ordering each follow a space, so conditions built above may
        ' start with or without one.
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region
#End Region
End Class
