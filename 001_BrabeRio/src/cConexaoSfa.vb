' Wraps an OLE DB connection whose provider and source come from the connection string passed to
' the constructor; the open connection lives in gBdFuncoesDiversas.gConnSfa. A transaction started
' by IniciaTransacao is attached to every command and data adapter built here until
' ConfirmaTransacao or DesfazTransacao clears it. Errors are logged through CriaLog and reported
' as False, 0, an empty string or an empty DataSet.
Imports System.Data
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Public Class cConexaoSfa

    Private cmd As OleDbCommand
    Private trans As OleDbTransaction
    Property StringDeConexao As String

    
    Public Function AbreConexao() As Boolean
        AbreConexao = False

        Try
            'Inicia a conexão com o banco
            gBdFuncoesDiversas.gConnSfa = New OleDbConnection(StringDeConexao)
            gBdFuncoesDiversas.gConnSfa.Open()
            AbreConexao = True

        Catch ex As Exception
            ' Password values are masked in the log, e.g. "Pwd=q;" is logged as "Pwd=***;"; a
            ' Nothing string is logged as empty.
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":AbreConexao - Erro inesperado", Err.Description, "StringDeConexao=" + Regex.Replace(If(Me.StringDeConexao, ""), "(password|pwd)\s*=[^;]*", "$1=***", RegexOptions.IgnoreCase))
        End Try

    End Function

    ''' <summary>
    ''' Needs an earlier IniciaTransacao on this instance; clearing trans afterwards keeps later
    ''' commands out of the finished transaction.
    ''' </summary>
    Public Sub ConfirmaTransacao()
        'Confirma a transação com o banco
        trans.Commit()
        trans = Nothing
    End Sub

    Public Sub DesfazTransacao()
        'Desfaz a transação com o banco
        trans.Rollback()
        trans = Nothing
    End Sub

    Public Function ExecutaComandoSQLSemRetorno(pSQL As String, pTempo As Short) As Integer

        ExecutaComandoSQLSemRetorno = 0

        Try

            cmd = New OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSfa)
            cmd.CommandTimeout = pTempo
            ' OLE DB requires a command on a connection with a pending transaction to carry that
            ' transaction, so this assignment keeps commands inside it.
            cmd.Transaction = trans
            ' 0 is returned both when nothing changed and when the command failed and was logged.
            ExecutaComandoSQLSemRetorno = cmd.ExecuteNonQuery()

        Catch ex As Exception

            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":ExecutaComandoSQLSemRetorno - Erro inesperado", Err.Description, pSQL)

        Finally
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Only an open connection is closed and disposed; any other state returns False.
    ''' </summary>
    Public Function FechaConexao() As Boolean
        FechaConexao = False

        'Se estiver aberto fecha a conexão com o banco
        If gBdFuncoesDiversas.gConnSfa.State = ConnectionState.Open Then

            Try
                gBdFuncoesDiversas.gConnSfa.Close()
                gBdFuncoesDiversas.gConnSfa.Dispose()
                FechaConexao = True
            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType().Name + ":FechaConexao - Erro inesperado", Err.Description, "State=" & gBdFuncoesDiversas.gConnSfa.State)
            End Try

        End If

    End Function

    Public Sub IniciaTransacao()
        'Inicia uma transação com a conexão com o banco
        trans = gBdFuncoesDiversas.gConnSfa.BeginTransaction()
    End Sub

    Public Function MontaDS(pSQL As String) As DataSet

        Dim lObjRetorno As New DataSet

        Try

            Dim lDataAdapter As New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSfa)
            lDataAdapter.SelectCommand.Transaction = trans
            ' Without a table name, Fill puts the rows in a table called Table.
            lDataAdapter.Fill(lObjRetorno)
            Return lObjRetorno
        Catch ex As Exception

            'Cria Log
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDS - Erro inesperado", Err.Description, pSQL)
            ' A fresh empty DataSet is returned on error, never Nothing.
            lObjRetorno = New DataSet
            Return lObjRetorno

        Finally


        End Try


    End Function

    Public Function MontaDsComApenas1Retorno(pSQL As String, pTempo As Short) As String
        MontaDsComApenas1Retorno = ""

        Try

            cmd = New OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSfa)
            cmd.CommandTimeout = pTempo
            cmd.Transaction = trans
            ' The first column of the first row is converted to String; an empty result gives
            ' Nothing.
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

        ' Every construction writes a log entry.
        gFuncoesDiversas.CriaLog(Me.GetType().Name + ":New - Teste", "", "")

    End Sub

    Public Function TimeOut() As Integer
        'Busca timeout atual da conexao
        TimeOut = 0

        Try
            ' Any exception, such as gConnSfa not having been created, is ignored and 0 is
            ' returned.
            TimeOut = gBdFuncoesDiversas.gConnSfa.ConnectionTimeout
        Catch ex As Exception

        End Try

    End Function


End Class
