''' <summary>
''' Maps one SituacaoDocumentoFiscal row, keyed by the text Codigo, onto the Codigo and Nome
''' properties and writes it back. Every write and lookup first clears and refills the shared
''' builder sbSQL, so each statement must be built and run before another call reuses it. Lookups
''' build a SELECT with PreparaSbSQL, Localizar has the database helper run it, and AtribuiValor
''' copies the found row into the properties. Writes return the helper's result, or False after
''' logging an exception.
''' </summary>
Public Class cSituacaoDocumentoFiscal
#Region "Atributos"

    Public Property Codigo As String
    Public Property Nome As String

#End Region

#Region "Operacoes Basicas"
    ''' <summary>
    ''' pCodigo selects the existing row while the Codigo property is written as its new value, so
    ''' pCodigo "A1" with Codigo "B2" renames the row to B2; pass the same value to change only
    ''' Nome.
    ''' </summary>
    Public Function Alterar(pCodigo As String) As Boolean
        ' Set before Try so the exception path, which has no Return, yields False.
        Alterar = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE SituacaoDocumentoFiscal SET ")
            ' With _2_CAMPOS the column label comes before the value; the leading comma on the
            ' next label separates the SET items, so Codigo must stay first.
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._2_CAMPOS, "Codigo = ", Codigo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._2_CAMPOS, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Codigo = " + gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure))
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
    Public Function Excluir(pCodigo As String) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM SituacaoDocumentoFiscal")
            sbSQL.Append(" WHERE Codigo = " + gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure))
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO SituacaoDocumentoFiscal ( Codigo, Nome ) VALUES ( ")
            ' With _1_CAMPO the value comes first and the second argument is the text after it,
            ' with " )" closing the VALUES list after Nome.
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._1_CAMPO, Codigo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(TIPO_CAMPO._1_CAMPO, Nome, " )", gBdFuncoesDiversas.bdEnumAzure)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    Public Function LocalizarCodigo(pCodigo As String) As Boolean
        LocalizarCodigo = False
        Dim Condicao As String
        Condicao = " WHERE Codigo = " + gFuncoesDiversas.PreparaTexto(pCodigo, gBdFuncoesDiversas.bdEnumAzure)
        ' Only sbSQL carries the statement into Localizar, so PreparaSbSQL must run immediately
        ' before it.
        PreparaSbSQL(Condicao)
        LocalizarCodigo = Me.Localizar
    End Function
    Public Function LocalizarNome(pNome As String) As Boolean
        LocalizarNome = False
        Dim Condicao As String
        Condicao = "WHERE Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure)
        PreparaSbSQL(Condicao)
        LocalizarNome = Me.Localizar
    End Function

    ''' <summary>
    ''' Runs pSQL on its own adapter without touching sbSQL; on failure it logs and returns the same
    ''' DataSet, never Nothing.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim lDs As New DataSet
        Try
            Dim lDa As New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            lDa.Fill(lDs, "SituacaoDocumentoFiscal")
            Return lDs
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            Return lDs
        End Try
    End Function

    Private Sub AtribuiValor()
        ' Records which column was being read so the log shows where conversion failed; properties
        ' read before the failure keep their new values, later ones keep their old ones.
        Dim xLocal As Int16 = Nothing
        Try
            xLocal = 1
            Codigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo")
            xLocal = 2
            Nome = gBdFuncoesDiversas.gDrTabelaAzure("Nome")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub
    Private Function Localizar(Optional pQtdRegistro As Int16 = 1, Optional pLeRegistro As Boolean = True,
Optional pAtribuiValor As Boolean = True, Optional pFecha As Boolean = True) As Boolean
        Localizar = False
        ' No SQL text is passed here; the statement PreparaSbSQL just left in sbSQL is the one
        ' expected to run, and AtribuiValor then reads gDrTabelaAzure.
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
        sbSQL.Append("SELECT Codigo, Nome FROM SituacaoDocumentoFiscal")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region
End Class
