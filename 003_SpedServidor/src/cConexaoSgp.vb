''' <summary>
''' Wraps one OLE DB connection and an optional transaction for running SQL. A caller builds it with
''' a connection string, calls AbreConexao, issues commands through ExecutaComandoSQLSemRetorno,
''' MontaDS or MontaDsComApenas1Retorno, and ends with FechaConexao. Every command is bound to
''' lTransacao, so statements run between IniciaTransacao and ConfirmaTransacao or DesfazTransacao
''' share that transaction. When lTransacao is Nothing, statements run without one. Failures reach
''' callers only as False, an empty DataSet or an empty string, after being logged, shown in a
''' message box, or both.
''' </summary>
Public Class cConexaoSgp

#Region "Atributos da Classe"
    Private lConnSgp As OleDb.OleDbConnection
    Private lTransacao As OleDb.OleDbTransaction
#End Region

#Region "Propriedades"
    Public Property StringDeConexao As String
#End Region

#Region "Core da Classe"
    Public Function AbreConexao() As Boolean
        Dim lResposta As Boolean = False

        Try
            lConnSgp = New OleDb.OleDbConnection(StringDeConexao)
            lConnSgp.Open()
            lResposta = True
        Catch
            ' The connection string passes through StringDeConexaoSemSenha first, so password
            ' entries are dropped from the logged text.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":" & "AbreConexao" & " - Erro inesperado", Err.Description, "StringDeConexao=" & StringDeConexaoSemSenha())
            MessageBox.Show("Erro ao abrir conexão com o banco de dados!" & Err.Description, "Erro com Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return lResposta
    End Function

    ''' <summary>
    ''' Rebuilds the connection string without password pairs. Each part split on ; is kept unless
    ''' its key, trimmed and lowercased, is password or pwd, or ends with database password. For
    ''' example, "Provider=P; User ID=u; Password=x" yields "Provider=P; User ID=u". Empty parts are
    ''' kept, so a trailing ; survives.
    ''' </summary>
    Private Function StringDeConexaoSemSenha() As String
        Dim lPartes As New List(Of String)
        For Each lParte As String In Split(Me.StringDeConexao, ";")
            Dim lChave As String = Trim(Split(lParte, "=")(0)).ToLower
            If lChave <> "password" AndAlso lChave <> "pwd" AndAlso Not lChave.EndsWith("database password") Then
                lPartes.Add(lParte)
            End If
        Next
        Return Join(lPartes.ToArray, ";")
    End Function

    ''' <summary>
    ''' Requires a prior IniciaTransacao, because Commit on a Nothing lTransacao raises an exception
    ''' that is not caught here. Clearing the field lets later commands run outside any transaction.
    ''' </summary>
    Public Sub ConfirmaTransacao()
        lTransacao.Commit()
        lTransacao = Nothing
    End Sub

    Public Sub DesfazTransacao()
        lTransacao.Rollback()
        lTransacao = Nothing
    End Sub

    Public Function ExecutaComandoSQLSemRetorno(ByVal pSQL As String, ByVal pTempo As Int16) As Boolean
        Dim lResposta As Boolean
        Dim lSqlCmd As New OleDb.OleDbCommand

        lResposta = False
        Try
            lSqlCmd = New OleDb.OleDbCommand(pSQL, lConnSgp)
            ' OLE DB refuses a command on a connection with a pending transaction unless the
            ' command carries that transaction.
            lSqlCmd.Transaction = lTransacao
            lSqlCmd.CommandTimeout = pTempo
            lSqlCmd.ExecuteNonQuery()
            lResposta = True
        Catch
            MessageBox.Show(Err.Description, "Erro: ExecutaComandoSemRetorno", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            lSqlCmd.Dispose()
        End Try

        Return lResposta
    End Function

    Public Function FechaConexao() As Boolean
        Dim lResposta As Boolean = False
        ' The State check is outside the Try, so calling this before AbreConexao raises here. A
        ' connection that is not Open returns False.
        If lConnSgp.State = ConnectionState.Open Then
            Try
                lConnSgp.Close()
                lConnSgp.Dispose()
                lResposta = True
            Catch
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ":" & "FechaConexao" & " - Erro inesperado", Err.Description, "State=" & CStr(lConnSgp.State))
                MessageBox.Show("Erro ao fechar conexão com o banco de dados!", "Erro com Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        Return lResposta
    End Function

    Public Sub IniciaTransacao()
        lTransacao = lConnSgp.BeginTransaction()
    End Sub

    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim new_ds As New DataSet
        Try
            Dim data_adapter As New OleDb.OleDbDataAdapter(pSQL, lConnSgp)
            data_adapter.SelectCommand.Transaction = lTransacao
            data_adapter.Fill(new_ds)
            Return new_ds
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":" & "MontaDS" & " - Erro inesperado", Err.Description, pSQL)
            ' A failure yields a DataSet with no tables, while a query that returns no rows still
            ' yields one table.
            new_ds = New DataSet
            Return new_ds
        Finally
        End Try
    End Function

    Public Function MontaDsComApenas1Retorno(ByVal pSQL As String, ByVal pTempo As Int16) As String
        Dim lResposta As String = ""
        Dim lSqlCmd As New OleDb.OleDbCommand

        Try
            lSqlCmd = New OleDb.OleDbCommand(pSQL, lConnSgp)
            lSqlCmd.Transaction = lTransacao
            lSqlCmd.CommandTimeout = pTempo
            ' ExecuteScalar gives the first column of the first row, converted implicitly to
            ' String. lResposta stays an empty string if the command fails.
            lResposta = lSqlCmd.ExecuteScalar
        Catch
            MessageBox.Show(Err.Description, "Erro: MontaDsComApenas1Retorno", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            lSqlCmd.Dispose()
        End Try

        Return lResposta
    End Function

    Public Sub New(ByVal pStringDeConexao As String)
        'Armazena os valores
        Me.StringDeConexao = pStringDeConexao
        gFuncoesDiversas.CriaLog(Me.GetType.Name & ":" & "New" & " - Teste", "", "")
    End Sub

    Public Function TimeOut() As Integer
        Dim lResposta As Integer = 0

        Try
            ' Before AbreConexao, lConnSgp is Nothing, so the exception is swallowed and 0 is
            ' returned.
            lResposta = lConnSgp.ConnectionTimeout
        Catch ex As Exception

        End Try
        Return lResposta
    End Function
#End Region

End Class
