''' <summary>
''' Reads one TipoEmailPadrao row by its numeric code into four properties, with no write methods.
''' LocalizarCodigo builds the SELECT in the shared sbSQL through PreparaSbSQL, Localizar has the
''' database helper run it and AtribuiValor copies the found row, so those steps must run in that
''' order.
''' </summary>
Public Class cTipoEmailPadrao
#Region "Atributos"
    Public Property Codigo As Int16
    Public Property Nome As String
    Public Property TipoDestinatario As String
    Public Property Acao As String
#End Region

#Region "Rotinas"
#Region "Operacoes Basicas"
#Region "Leituras"
    Public Function LocalizarCodigo(pCodigo As Int16) As Boolean
        LocalizarCodigo = False
        Dim Condicao As String
        ' The Int16 is concatenated as decimal text, so 5 gives " WHERE Codigo = 5", with no text
        ' preparation.
        Condicao = " WHERE Codigo = " & pCodigo
        PreparaSbSQL(Condicao)
        LocalizarCodigo = Me.Localizar
    End Function

#End Region

#End Region

#Region "Metodos Privados"
    Private Sub AtribuiValor()
        Dim lLocal As Int16 = Nothing
        Try
            lLocal = 1
            Codigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo")
            lLocal = 2
            Nome = gBdFuncoesDiversas.gDrTabelaAzure("Nome")
            lLocal = 3
            ' The column name contains a space; the SELECT brackets it, but the reader is indexed
            ' by the bare name.
            TipoDestinatario = gBdFuncoesDiversas.gDrTabelaAzure("Tipo Destinatario")
            lLocal = 4
            Acao = gBdFuncoesDiversas.gDrTabelaAzure("Acao")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & lLocal)
        End Try
    End Sub
    Private Function Localizar(Optional pQtdRegistro As Int16 = 1, Optional pLeRegistro As Boolean = True,
                               Optional pAtribuiValor As Boolean = True, Optional pFecha As Boolean = True) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                AtribuiValor()
                ' The reader is closed only when values were copied and closing was requested,
                ' both of which default to True for LocalizarCodigo.
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If
    End Function
    Private Sub PreparaSbSQL(pCondicao As String, Optional pTipoOrdem As String = "")
        sbSQL.Clear()
        sbSQL.Append("SELECT  Codigo, Nome, [Tipo Destinatario], Acao ")
        sbSQL.Append(" FROM TipoEmailPadrao")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region
#End Region
End Class
