' Stand-in for System.Data.OleDb on Mono (which has no OleDb: every OleDbConnection throws, even
' from its finalizer). The classes sit in the module Global.OleDb, which the code's
' "OleDb.OleDbConnection" and, under "Imports System.Data.OleDb", its plain "OleDbCommand" bind to.
' The SQLOLEDB connection string loses its PROVIDER and every call is handed on to
' System.Data.SqlClient, so it reaches the SQL Server stand-in (stubs/SqlServer). Only the members
' that the code calls.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient

Namespace Global

    Public Module OleDb

        Public Class OleDbConnection
            Implements IDisposable
            Public ReadOnly Conexao As SqlConnection

            Public Sub New(ByVal pStringDeConexao As String)
                Dim lBuilder As New DbConnectionStringBuilder With {.ConnectionString = pStringDeConexao}
                ' The Provider keyword is dropped and the rest of the string goes to
                ' SqlConnection, whereas OleDbConnection loads the OLE DB provider that the
                ' keyword names.
                lBuilder.Remove("Provider")
                Conexao = New SqlConnection(lBuilder.ConnectionString)
            End Sub

            Public Sub Open()
                Conexao.Open()
            End Sub

            Public Sub Close()
                Conexao.Close()
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Conexao.Dispose()
            End Sub

            Public ReadOnly Property State As ConnectionState
                Get
                    Return Conexao.State
                End Get
            End Property

            Public ReadOnly Property ConnectionTimeout As Integer
                Get
                    Return Conexao.ConnectionTimeout
                End Get
            End Property

            Public Function BeginTransaction() As OleDbTransaction
                Return New OleDbTransaction(Conexao.BeginTransaction())
            End Function
        End Class

        Public Class OleDbTransaction
            Friend ReadOnly Transacao As SqlTransaction

            Friend Sub New(ByVal pTransacao As SqlTransaction)
                Transacao = pTransacao
            End Sub

            Public Sub Commit()
                Transacao.Commit()
            End Sub

            Public Sub Rollback()
                Transacao.Rollback()
            End Sub
        End Class

        Public Class OleDbCommand
            Implements IDisposable
            Private ReadOnly lCmd As New SqlCommand
            Public ReadOnly Parameters As New OleDbParameterCollection

            Public Sub New()
            End Sub

            Public Sub New(ByVal pSQL As String, ByVal pConexao As OleDbConnection)
                lCmd = New SqlCommand(pSQL, pConexao.Conexao)
            End Sub

            Friend Sub New(ByVal pCmd As SqlCommand)
                lCmd = pCmd
            End Sub

            Public WriteOnly Property Transaction As OleDbTransaction
                Set(ByVal value As OleDbTransaction)
                    lCmd.Transaction = If(value Is Nothing, Nothing, value.Transacao)
                End Set
            End Property

            Public Property CommandTimeout As Integer
                Get
                    Return lCmd.CommandTimeout
                End Get
                Set(ByVal value As Integer)
                    lCmd.CommandTimeout = value
                End Set
            End Property

            Public Function ExecuteNonQuery() As Integer
                Return Comando.ExecuteNonQuery()
            End Function

            Public Function ExecuteReader() As OleDbDataReader
                Return New OleDbDataReader(Comando.ExecuteReader())
            End Function

            Public Function ExecuteScalar() As Object
                Return Comando.ExecuteScalar()
            End Function

            ' OLE DB binds the "?" markers by position: each one outside a quoted literal becomes @p1, @p2...
            Friend Function Comando() As SqlCommand
                ' Values are bound only on the first execution, so values added later are not
                ' sent, whereas OleDbCommand binds its current Parameters each time it runs.
                If Parameters.Valores.Count > 0 AndAlso lCmd.Parameters.Count = 0 Then
                    Dim lSQL As New System.Text.StringBuilder, lAspas As Boolean, lN As Integer
                    For Each lC As Char In lCmd.CommandText
                        If lC = "'"c Then lAspas = Not lAspas
                        If lC = "?"c AndAlso Not lAspas Then
                            lN += 1
                            lSQL.Append("@p" & lN)
                            lCmd.Parameters.AddWithValue("@p" & lN, If(Parameters.Valores(lN - 1), DBNull.Value))
                        Else
                            lSQL.Append(lC)
                        End If
                    Next
                    lCmd.CommandText = lSQL.ToString
                End If
                Return lCmd
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                lCmd.Dispose()
            End Sub
        End Class

        Public Class OleDbParameterCollection
            Friend ReadOnly Valores As New List(Of Object)

            ''' <summary>
            ''' The name is ignored and nothing is returned, where
            ''' OleDbParameterCollection.AddWithValue returns the OleDbParameter it adds.
            ''' </summary>
            Public Sub AddWithValue(ByVal pNome As String, ByVal pValor As Object)
                Valores.Add(pValor)
            End Sub
        End Class

        Public Class OleDbDataReader
            Private ReadOnly lDr As SqlDataReader

            Public Sub New(ByVal pDr As SqlDataReader)
                lDr = pDr
            End Sub

            Default Public ReadOnly Property Item(ByVal pNome As String) As Object
                Get
                    Return lDr(pNome)
                End Get
            End Property

            Public Function Read() As Boolean
                Return lDr.Read()
            End Function

            Public Sub Close()
                lDr.Close()
            End Sub
        End Class

        Public Class OleDbDataAdapter
            Private ReadOnly lDa As New SqlDataAdapter

            Public Sub New()
            End Sub

            Public Sub New(ByVal pSQL As String, ByVal pConexao As OleDbConnection)
                lDa = New SqlDataAdapter(pSQL, pConexao.Conexao)
            End Sub

            Public Sub New(ByVal pComando As OleDbCommand)
                lDa = New SqlDataAdapter(pComando.Comando())
            End Sub

            Public ReadOnly Property SelectCommand As OleDbCommand
                Get
                    ' Each read gives a new wrapper with an empty Parameters list, where
                    ' OleDbDataAdapter returns the same command every time.
                    Return New OleDbCommand(lDa.SelectCommand)
                End Get
            End Property

            Public Function Fill(ByVal pDs As DataSet) As Integer
                Return lDa.Fill(pDs)
            End Function

            Public Function Fill(ByVal pDs As DataSet, ByVal pTabela As String) As Integer
                Return lDa.Fill(pDs, pTabela)
            End Function
        End Class

    End Module

End Namespace
