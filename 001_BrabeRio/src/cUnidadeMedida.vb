Imports System.Data.SqlClient
''' <summary>
''' Reads one unit of measure row (UnidadeMedida) keyed by Codigo, on the open Azure connection.
''' </summary>
Public Class cUnidadeMedida
#Region "Atributos"
    Public Property Codigo As String
    Public Property Descricao As String
#End Region

#Region "Leituras"
    ''' <summary>
    ''' Runs on gConnAzure without opening it, so the caller must open it first. Returns True only
    ''' when a row is found. When no row is found, Codigo and Descricao keep whatever values they
    ''' held before.
    ''' </summary>
    Public Function LocalizarCodigo(pCodigo As String) As Boolean
        LocalizarCodigo = False
        Try
            Using lCmd As New SqlCommand("SELECT Codigo, Descricao FROM UnidadeMedida WHERE Codigo = @Codigo", gBdFuncoesDiversas.gConnAzure)
                lCmd.Parameters.AddWithValue("@Codigo", Trim(pCodigo))
                Using lDr As SqlDataReader = lCmd.ExecuteReader()
                    If lDr.Read() Then
                        ' Codigo is set before Descricao. If Descricao fails to convert, for
                        ' example because it is null, the exception is caught, Codigo is left
                        ' updated and the function returns False.
                        Codigo = lDr("Codigo")
                        Descricao = lDr("Descricao")
                        LocalizarCodigo = True
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Any failure, including a closed connection, is logged here with the untrimmed
            ' pCodigo, and the function returns False.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":LocalizarCodigo - Erro não identificado.", Err.Description, pCodigo)
        End Try
    End Function
#End Region
End Class
