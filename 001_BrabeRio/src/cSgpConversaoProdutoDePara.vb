' Maps product codes between the Codigo Cerrado column and the previous system's codes in the
' ConversaoProdutoDePara table. Each lookup builds a WHERE on one integer column and writes the
' SELECT into the shared sbSQL via PreparaSbSQL. It then calls Localizar, which fetches one row,
' copies it into both properties through AtribuiValor and closes the reader. MontaDS returns the
' rows of any query as a DataSet.
Imports System.Data.OleDb

Public Class cSgpConversaoProdutoDePara

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Atributos e Propriedades"
    Public Property CodigoCerrado As Integer
    Public Property CodigoSistemaAnterior As Integer
#End Region

#Region "Metodos Acesso a Dados"
    Public Function LocalizarCodigoCerrado(ByVal pCodigoCerrado As Integer) As Boolean
        LocalizarCodigoCerrado = False
        Dim xWhere As String = " WHERE [Codigo Cerrado] = " & pCodigoCerrado.ToString
        PreparaSbSQL(xWhere, "")
        LocalizarCodigoCerrado = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Takes the old code as text and parses it first: "0042" queries 42, while "12a" or an empty
    ''' string returns False without any query, and the parsed value keeps the SQL numeric.
    ''' </summary>
    Public Function LocalizarCodigoSistemaAnterior(ByVal pCodigoSistemaAnterior As String) As Boolean
        LocalizarCodigoSistemaAnterior = False
        Dim xCodigoSistemaAnterior As Integer
        If Not Integer.TryParse(pCodigoSistemaAnterior, xCodigoSistemaAnterior) Then Exit Function
        Dim xWhere As String = " WHERE [Codigo Sistema Anterior] = " & xCodigoSistemaAnterior.ToString
        PreparaSbSQL(xWhere, "")
        LocalizarCodigoSistemaAnterior = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Fills a table named ConversaoProdutoDePara; a failure is logged together with the SQL, and
    ''' the empty or partial DataSet is returned.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim xDS As New DataSet
        Dim xDA As New OleDbDataAdapter
        Try
            xDA = New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgp)
            xDA.Fill(xDS, "ConversaoProdutoDePara")
            MontaDS = xDS
        Catch xEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = xDS
        End Try
    End Function
#End Region

#Region "Metodos Privados"
    ''' <summary>
    ''' Errors here are only logged, with vLocal naming the failing column (2 for the old code);
    ''' nothing reports them back to Localizar.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim vLocal As Int16
        Try
            vLocal = 1
            CodigoCerrado = gBdFuncoesDiversas.gDrTabelaSgp("Codigo Cerrado")
            vLocal = 2
            CodigoSistemaAnterior = gBdFuncoesDiversas.gDrTabelaSgp("Codigo Sistema Anterior")
        Catch xEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & vLocal)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True once the row is found, whatever AtribuiValor does; the reader is closed here
    ''' only when pAtribuiValor and pFecha are both True.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroSgp(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") = True Then
            Localizar = True
            If pAtribuiValor = True Then
                AtribuiValor()
                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Clears and rebuilds the shared sbSQL on every call; pCondicao supplies the whole WHERE
    ''' clause.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT [Codigo Cerrado], [Codigo Sistema Anterior]")
        sbSQL.Append(" FROM ConversaoProdutoDePara")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
