Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb

''' <summary>
''' Catalogue entry of a fiscal document model, keyed by the text Codigo.
''' </summary>
Public Class cModeloDocumentoFiscal
    Public Property Codigo As String
    Public Property Nome As String

    ''' <summary>
    ''' Altera no BD o modelo definido no parâmetro pCodigo
    ''' </summary>
    Public Function Alterar(pCodigo As String) As Boolean
        Dim xRegAfetado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE ModeloDocumentoFiscal SET ")
            ' Codigo in SET comes from the property, while the WHERE uses pCodigo, so one call can
            ' rename the code.
            gBdFuncoesDiversas.sqlTextoSB(2, "Codigo = ", Codigo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados)))
            xRegAfetado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try
        Return xRegAfetado
    End Function


    ''' <summary>
    ''' Exclui no BD o modelo definido no parâmetro pCodigo
    ''' </summary>
    Public Function Excluir(pCodigo As String) As Boolean
        Dim xRegAfetado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM ModeloDocumentoFiscal")
            sbSQL.Append(" WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados)))
            xRegAfetado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
        Return xRegAfetado
    End Function


    ''' <summary>
    ''' Insere o modelo no BD, utiliza as propriedades da Classe para obter os valores necessários
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim xRegAfetado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO ModeloDocumentoFiscal ( Codigo, Nome ) VALUES ( ")
            ' The values must follow the column order Codigo, Nome. The last call closes the
            ' parenthesis.
            gBdFuncoesDiversas.sqlTextoSB(1, Codigo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Nome, " )", gBdFuncoesDiversas.bdEnumAzure)
            xRegAfetado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try
        Return xRegAfetado
    End Function

    ''' <summary>
    ''' Pesquisa o modelo no BD pelo código e caso o encontre atribui seus valores as propriedades.
    ''' </summary>
    Public Function LocalizarCodigo(pCodigo As String) As Boolean
        Dim xOK As Boolean = False
        Dim xSQL As String
        xSQL = " WHERE Codigo = " & gFuncoesDiversas.PreparaTexto(pCodigo, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados))
        PreparaSbSQL(xSQL, "")
        ' This reads one record, copies it into the properties and closes the reader.
        xOK = Localizar(1, True, True, True)
        Return xOK
    End Function


    ''' <summary>
    ''' This finds a model by exact name. With no ORDER BY, SQL Server does not guarantee which row
    ''' is read if several models share a name.
    ''' </summary>
    Public Function LocalizarNome(pNome As String) As Boolean
        Dim xOK As Boolean = False
        Dim xSQL As String
        ' No leading space is needed because PreparaSbSQL inserts one before the condition.
        xSQL = "WHERE Nome = " & gFuncoesDiversas.PreparaTexto(pNome, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados))
        PreparaSbSQL(xSQL, "")
        xOK = Localizar(1, True, True, True)
        Return xOK
    End Function


    ''' <summary>
    ''' Monta DataSet com sql passado no parâmetro 
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        ' On error the failure is logged and the empty DataSet is returned.
        Dim xDs As New DataSet  ' objeto DataSet
        Try
            Dim xDa As SqlDataAdapter = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            xDa.Fill(xDs, "ModeloDocumentoFiscal")
            Return xDs
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            Return xDs
        End Try
    End Function

#Region "Métodos/Funções Auxiliares"

    ''' <summary>
    ''' Atribui valores as Propriedades da Classe.
    ''' </summary>
    Private Sub AtribuiValor()
        ' xLocal marks the column being read so the log shows which field failed.
        Dim xLocal As Short
        Try
            xLocal = 1
            Codigo = CStr(gBdFuncoesDiversas.gDrTabelaAzure("Codigo"))
            xLocal = 2
            Nome = CStr(gBdFuncoesDiversas.gDrTabelaAzure("Nome"))
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Localiza o registro com a sentença preparada em sbSQL.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        ' Found counts as success even if copying fails. The reader is closed only when both
        ' pAtribuiValor and pFecha are set.
        Dim xOK As Boolean = False

        ' Funcao Boolean para Fechar a Leitura do Registro.

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            xOK = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If
        Return xOK
    End Function

    ''' <summary>
    ''' Prepara sentença de pesquisa para banco de dados (sql).
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        ' pCondicao must start with WHERE. pTipoOrdem may be empty.
        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo, Nome FROM ModeloDocumentoFiscal")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
