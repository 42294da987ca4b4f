' Wraps a second SQL Server database, named by the mobile configuration entry, with its connection
' in gBdFuncoesDiversas.gConnAzureMobile shared by all callers. Calls go open, then queries or
' commands, then close; between IniciaTransacao and ConfirmaTransacao or DesfazTransacao the
' stored transaction is attached to the commands built here. Failures are logged through CriaLog
' and reported as False, 0 or an empty DataSet.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Public Class cConexaoAzureMobile

    Private cmd As SqlCommand
    ''' <summary>
    ''' One transaction for every instance of this class, because the field is Shared.
    ''' </summary>
    Private Shared mTransacao As SqlTransaction
    Property ConnectionString As String

    Public Function AbreConexao() As Boolean
        AbreConexao = False

        Try
            'Inicia a conexão com o banco
            gBdFuncoesDiversas.gConnAzureMobile = New SqlConnection(ConnectionString)
            ' Open may throw on an unreachable server or a bad string; that is caught below and
            ' AbreConexao returns False.
            gBdFuncoesDiversas.gConnAzureMobile.Open()
            AbreConexao = True
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":AbreConexao - Erro inesperado", Err.Description, "ConnectionString: " + Regex.Replace(If(Me.ConnectionString, ""), "(password|pwd)\s*=[^;]*", "$1=***", RegexOptions.IgnoreCase))

        End Try

    End Function
    Public Function BuscaDecimal(pSQL As String, pNomeCampo As String) As Decimal
        BuscaDecimal = 0
        Try

            ' BuscaDecimal hands its SQL over through sbSQL; LocalizarRegistroAzureMobile receives
            ' only flags and a log prefix.
            sbSQL.Clear()
            sbSQL.Append(pSQL)

            'Se tiver registro retorna o mesmo
            If gBdFuncoesDiversas.LocalizarRegistroAzureMobile(0, True, False, False, Me.GetType().Name + ":BuscaDecimal:") = True Then
                If IsDBNull(gBdFuncoesDiversas.gDrTabelaAzureMobile(pNomeCampo)) = False Then
                    ' CDec runs only on a non-null field, so a NULL value or a missing row returns
                    ' 0, the same as a stored zero.
                    BuscaDecimal = CDec(gBdFuncoesDiversas.gDrTabelaAzureMobile(pNomeCampo))
                End If
            End If

            'Fecha o DataReader e o Command
            gBdFuncoesDiversas.FechaCmdDataReaderAzureMobile(True, True)


        Catch ex As Exception

            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":BuscaDecimal - Erro desconhecido.", Err.Description, sbSQL.ToString)
            ' The reader and command are closed on failure as well as on success.
            gBdFuncoesDiversas.FechaCmdDataReaderAzureMobile(True, True)
        End Try

    End Function

    Public Sub ConfirmaTransacao()
        'Confirma a transação com o banco
        mTransacao.Commit()
        mTransacao = Nothing
    End Sub

    Public Function ConexaoAberta() As Boolean
        ConexaoAberta = False
        If gBdFuncoesDiversas.gConnAzureMobile.State = ConnectionState.Open Then
            ConexaoAberta = True
        End If
    End Function

    ''' <summary>
    ''' Undoing without a started transaction throws on Nothing; afterwards mTransacao is cleared
    ''' for the next IniciaTransacao.
    ''' </summary>
    Public Sub DesfazTransacao()
        'Desfaz a transação com o banco
        mTransacao.Rollback()
        mTransacao = Nothing
    End Sub

    Public Function ExecutaComandoSQLSemRetorno(pSQL As String, pTempo As Short) As Integer
        ExecutaComandoSQLSemRetorno = 0

        Try

            cmd = New SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzureMobile)
            cmd.CommandTimeout = pTempo
            cmd.Transaction = mTransacao
            ' Returns rows affected; a logged failure also returns 0, which can't be told apart
            ' from an update that matched nothing.
            ExecutaComandoSQLSemRetorno = cmd.ExecuteNonQuery()

        Catch ex As Exception

            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":ExecutaComandoSQLSemRetorno - Erro inesperado", Err.Description, pSQL)

        Finally
            cmd.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Closes only an open connection; the global still holds the disposed object, so AbreConexao
    ''' must run again before reuse.
    ''' </summary>
    Public Function FechaConexao() As Boolean
        FechaConexao = False

        'Se estiver aberto fecha a conexão com o banco
        If gBdFuncoesDiversas.gConnAzureMobile.State = ConnectionState.Open Then

            Try
                gBdFuncoesDiversas.gConnAzureMobile.Close()
                gBdFuncoesDiversas.gConnAzureMobile.Dispose()
                FechaConexao = True
            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType().Name + ":FechaConexao - Erro inesperado", Err.Description, "State=" & gBdFuncoesDiversas.gConnAzureMobile.State)
            End Try

        End If


    End Function

    Public Sub IniciaTransacao()
        'Inicia uma transação com a conexão com o banco
        mTransacao = gBdFuncoesDiversas.gConnAzureMobile.BeginTransaction()
    End Sub

    Public Function MontaDS(pSQL As String, pNomeTabela As String) As DataSet

        Dim lObjRetorno As New DataSet

        Try

            Dim lDataAdapter As New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzureMobile)
            lDataAdapter.SelectCommand.Transaction = mTransacao
            ' The rows are stored under the pNomeTabela name inside the returned DataSet.
            lDataAdapter.Fill(lObjRetorno, pNomeTabela)

            Return lObjRetorno
        Catch ex As Exception

            'Cria Log
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDS - Erro inesperado", Err.Description, pSQL)
            ' Errors produce an empty DataSet rather than Nothing, so callers can still inspect
            ' its Tables.
            lObjRetorno = New DataSet

            Return lObjRetorno

        Finally


        End Try

    End Function

    'Monta DataSet com apenas um retorno em uma coluna
    Public Function MontaDsComApenas1Retorno(pSQL As String, pTempo As Short) As String


        ' When the query yields no row, ExecuteScalar returns Nothing, which replaces this
        ' empty-string default.
        MontaDsComApenas1Retorno = ""

        Try

            cmd = New SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzureMobile)
            cmd.CommandTimeout = pTempo
            cmd.Transaction = mTransacao
            MontaDsComApenas1Retorno = cmd.ExecuteScalar()

        Catch ex As Exception
            'Cria log
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDsComApenas1Retorno - Erro inesperado", Err.Description, pSQL)
        Finally
            cmd.Dispose()
        End Try


    End Function

    Public Sub New()
        ' Reads the mobile connection string and also copies it into gStringConexaoAzureMobile.
        ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("mobile").ConnectionString
        gBdFuncoesDiversas.gStringConexaoAzureMobile = ConnectionString

    End Sub

    ''' <summary>
    ''' Requires AbreConexao first, because gConnAzureMobile is only created there.
    ''' </summary>
    Public Function TimeOut() As Integer
        'Busca timeout atual da conexao
        Return gBdFuncoesDiversas.gConnAzureMobile.ConnectionTimeout
    End Function
End Class
