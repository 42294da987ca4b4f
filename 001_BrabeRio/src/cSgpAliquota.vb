' Reads rows of the Aliquota table for one fiscal printer series into this object's properties, or
' returns query results as a DataSet. Each lookup builds a WHERE clause and has PreparaSbSQL write
' the full SELECT into the shared sbSQL. It then calls Localizar, which fetches one row through
' gBdFuncoesDiversas, copies gDrTabelaSgp into the properties via AtribuiValor and closes the
' reader. The properties keep the last row found.
Imports System.Data.OleDb

Public Class cSgpAliquota

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Atributos e Propriedades"
    Public Property Codigo As Int16
    Public Property CodigoFiscal As String
    Public Property Nome As String
    Public Property AliquotaImposto As Decimal
    Public Property SerieECF As String

#End Region

#Region "Metodos Acesso a Dados"
    ''' <summary>
    ''' Matches on both series and numeric code, so the same Codigo may repeat under other series;
    ''' pCodigo 3 adds " AND Codigo = 3" unquoted, while the series text goes through PreparaTexto.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pSerieECF As String, ByVal pCodigo As Int16) As Boolean
        LocalizarCodigo = False
        Dim xWhere As String = " WHERE [Serie ECF] = " & gFuncoesDiversas.PreparaTexto(pSerieECF, gBdFuncoesDiversas.bdEnumSgp)
        xWhere = xWhere & " AND Codigo = " & pCodigo.ToString
        PreparaSbSQL(xWhere, "")
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function
    Public Function LocalizarCodigoFiscal(ByVal pSerieECF As String, ByVal pCodigoFiscal As String) As Boolean
        LocalizarCodigoFiscal = False
        Dim xWhere As String = " WHERE [Serie ECF] = " & gFuncoesDiversas.PreparaTexto(pSerieECF, gBdFuncoesDiversas.bdEnumSgp)
        xWhere = xWhere & " AND [Codigo Fiscal] = " & gFuncoesDiversas.PreparaTexto(pCodigoFiscal, gBdFuncoesDiversas.bdEnumSgp)
        PreparaSbSQL(xWhere, "")
        LocalizarCodigoFiscal = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Runs caller-supplied SQL on gConnSgp into a table named Aliquota; on error it logs the SQL
    ''' and returns the DataSet as filled so far, possibly empty, rather than throwing.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim xDS As New DataSet
        Dim xDA As New OleDbDataAdapter
        Try
            xDA = New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgp)
            xDA.Fill(xDS, "Aliquota")
            MontaDS = xDS
        Catch xEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = xDS
        End Try
    End Function
#End Region

#Region "Metodos Privados"
    Private mValorAtribuido As Boolean
    ''' <summary>
    ''' vLocal marks the column being read when an assignment fails, so a bad Nome logs "xLocal=3";
    ''' mValorAtribuido stays False unless all five assignments succeed.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim vLocal As Int16
        mValorAtribuido = False
        Try
            vLocal = 1
            Codigo = gBdFuncoesDiversas.gDrTabelaSgp("Codigo")
            vLocal = 2
            CodigoFiscal = gBdFuncoesDiversas.gDrTabelaSgp("Codigo Fiscal")
            vLocal = 3
            Nome = gBdFuncoesDiversas.gDrTabelaSgp("Nome")
            vLocal = 4
            AliquotaImposto = gBdFuncoesDiversas.gDrTabelaSgp("Aliquota do Imposto")
            vLocal = 5
            SerieECF = gBdFuncoesDiversas.gDrTabelaSgp("Serie ECF")
            mValorAtribuido = True
        Catch xEx As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & vLocal)
        End Try
    End Sub
    ''' <summary>
    ''' Requests one row, reads, copies and closes; the result is taken from mValorAtribuido, so a
    ''' row that is found but cannot be copied still returns False.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroSgp(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") = True Then
            Localizar = True
            If pAtribuiValor = True Then
                AtribuiValor()
                Localizar = mValorAtribuido
                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderSgp(True, True)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the shared sbSQL from scratch on every call; pCondicao must carry its own WHERE
    ''' keyword, and pTipoOrdem may be empty, as both callers pass it.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo, [Codigo Fiscal], Nome, [Aliquota do Imposto], [Serie ECF]")
        sbSQL.Append(" FROM Aliquota")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
