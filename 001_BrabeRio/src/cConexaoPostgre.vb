' Wraps a PostgreSQL connection through Npgsql, with the connection string given to the
' constructor and the live connection stored in gBdFuncoesDiversas.gConnPostgre. AbreConexao must
' succeed before queries, which log errors through CriaLog and return 0, an empty string or an
' empty DataSet. The transaction object is held per instance, and the commands built here are not
' given it.
Imports System.Data
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Npgsql
Imports Microsoft.VisualBasic
Public Class cConexaoPostgre

    Private cmd As NpgsqlCommand
    ''' <summary>
    ''' Held per instance and set only by IniciaTransacao.
    ''' </summary>
    Private transacao As NpgsqlTransaction
    Property StringDeConexao As String

    Public Function AbreConexao() As Boolean
        AbreConexao = False

        Try
            'Inicia a conexão com o banco
            gBdFuncoesDiversas.gConnPostgre = New NpgsqlConnection(StringDeConexao)
            gBdFuncoesDiversas.gConnPostgre.Open()
            AbreConexao = True

        Catch ex As Exception
            ' The logged string has password values replaced, e.g. "Host=h;Password=p" becomes
            ' "Host=h;Password=***".
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":AbreConexao - Erro inesperado", Err.Description, "StringDeConexao=" + Regex.Replace(If(StringDeConexao, ""), "(password|pwd)\s*=[^;]*", "$1=***", RegexOptions.IgnoreCase))
        End Try

    End Function


    ''' <summary>
    ''' IniciaTransacao must run first on this instance; otherwise transacao is Nothing and Commit
    ''' throws.
    ''' </summary>
    Public Sub ConfirmaTransacao()
        'Confirma a transação com o banco

        transacao.Commit()


    End Sub

    Public Sub DesfazTransacao()
        'Desfaz a transação com o banco

        transacao.Rollback()

    End Sub

    Public Function ExecutaComandoSQLSemRetorno(pSQL As String, pTempo As Short) As Integer
        ExecutaComandoSQLSemRetorno = 0


        Try


            cmd = New NpgsqlCommand(pSQL, gBdFuncoesDiversas.gConnPostgre)
            cmd.CommandTimeout = pTempo
            ' Returns the affected-row count, or 0 when the command fails and is logged.
            ExecutaComandoSQLSemRetorno = cmd.ExecuteNonQuery()

        Catch ex As Exception

            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":ExecutaComandoSQLSemRetorno - Erro inesperado", Err.Description, pSQL)

        Finally



            cmd.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns False without doing anything when the connection is not open.
    ''' </summary>
    Public Function FechaConexao() As Boolean
        FechaConexao = False

        'Se estiver aberto fecha a conexão com o banco
        If gBdFuncoesDiversas.gConnPostgre.State = ConnectionState.Open Then


            Try
                gBdFuncoesDiversas.gConnPostgre.Close()
                ' Close then Dispose; the global keeps the disposed reference until AbreConexao
                ' replaces it.
                gBdFuncoesDiversas.gConnPostgre.Dispose()
                FechaConexao = True

            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType().Name + ":FechaConexao - Erro inesperado", Err.Description, "State=" & gBdFuncoesDiversas.gConnPostgre.State)
            End Try
        End If
    End Function

    Public Sub IniciaTransacao()
        'Inicia uma transação com a conexão com o banco

        transacao = gBdFuncoesDiversas.gConnPostgre.BeginTransaction()

    End Sub


    ''' <summary>
    ''' Fill without a table name stores the rows in a table named Table.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet

        Dim lObjRetorno As New DataSet

        Try

            Dim lDataAdapter As New NpgsqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnPostgre)
            lDataAdapter.Fill(lObjRetorno)
            Return lObjRetorno
        Catch ex As Exception

            'Cria Log
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDS - Erro inesperado", Err.Description, pSQL)
            ' On error the returned DataSet has no tables.
            lObjRetorno = New DataSet

            Return lObjRetorno

        Finally


        End Try

    End Function

    Public Function MontaDsComApenas1Retorno(pSQL As String, pTempo As Short) As String
        'Monta DataSet com apenas um retorno em uma coluna


        MontaDsComApenas1Retorno = ""

        Try

            cmd = New NpgsqlCommand(pSQL, gBdFuncoesDiversas.gConnPostgre)
            cmd.CommandTimeout = pTempo
            ' Only the first column of the first row is returned; no rows gives Nothing.
            MontaDsComApenas1Retorno = cmd.ExecuteScalar()

        Catch ex As Exception


            'Cria Log
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDsComApenas1Retorno - Erro inesperado", Err.Description, pSQL)

        Finally
            cmd.Dispose()

        End Try


    End Function

    Public Sub New(pStringDeConexao As String)
        StringDeConexao = pStringDeConexao

        ' Each construction writes a log entry with empty detail fields.
        gFuncoesDiversas.CriaLog(Me.GetType().Name + ":New - Teste", "", "")

    End Sub

    ''' <summary>
    ''' Errors reading the value, for example when AbreConexao never ran, are swallowed and 0 is
    ''' returned.
    ''' </summary>
    Public Function TimeOut() As Integer
        'Busca timeout atual da conexao
        TimeOut = 0

        Try
            TimeOut = gBdFuncoesDiversas.gConnPostgre.ConnectionTimeout
        Catch ex As Exception

        End Try

    End Function

End Class
