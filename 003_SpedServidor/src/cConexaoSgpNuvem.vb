''' <summary>
''' Runs SQL with the same open, command, transaction and close flow as cConexaoSgp, but keeps the
''' connection in the global gBdFuncoesDiversas.gConnSgpNuvem rather than in the instance. Because
''' both that connection and mTransacao are shared, every instance works on the same connection and
''' transaction. AbreConexao on any instance replaces the global connection. A transaction begun by
''' one instance is attached to commands from all instances until it is confirmed or undone.
''' </summary>
Public Class cConexaoSgpNuvem

#Region "Propriedades"
    Public Property StringDeConexao As String
    ''' <summary>
    ''' Shared, so one pending transaction spans all instances, and Nothing means commands run
    ''' without a transaction.
    ''' </summary>
    Private Shared mTransacao As OleDb.OleDbTransaction
#End Region

#Region "Core da Classe"
    Public Function AbreConexao() As Boolean
        Dim lResposta As Boolean = False

        Try
            ' The new connection replaces whatever gConnSgpNuvem held, for every user of that
            ' global.
            gBdFuncoesDiversas.gConnSgpNuvem = New OleDb.OleDbConnection(Me.StringDeConexao)
            gBdFuncoesDiversas.gConnSgpNuvem.Open()
            lResposta = True
        Catch
            ' Unlike cConexaoSgp, this failure is only shown, not logged.
            MessageBox.Show("Erro ao abrir conexão com o banco de dados!" & Err.Description, "Erro com Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return lResposta
    End Function

    ''' <summary>
    ''' Requires IniciaTransacao on some instance first, because Commit on a Nothing mTransacao
    ''' raises an uncaught exception.
    ''' </summary>
    Public Sub ConfirmaTransacao()
        mTransacao.Commit()
        mTransacao = Nothing
    End Sub

    Public Sub DesfazTransacao()
        mTransacao.Rollback()
        mTransacao = Nothing
    End Sub

    Public Function ExecutaComandoSQLSemRetorno(ByVal pSQL As String, ByVal pTempo As Int16) As Boolean
        Dim lResposta As Boolean
        Dim lSqlCmd As New OleDb.OleDbCommand

        lResposta = False
        Try
            lSqlCmd = New OleDb.OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)
            lSqlCmd.Transaction = mTransacao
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
        ' Requires gConnSgpNuvem to have been assigned, and closing it closes the connection for
        ' every instance.
        If gBdFuncoesDiversas.gConnSgpNuvem.State = ConnectionState.Open Then
            Try
                gBdFuncoesDiversas.gConnSgpNuvem.Close()
                gBdFuncoesDiversas.gConnSgpNuvem.Dispose()
                lResposta = True
            Catch
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ":" & "FechaConexao" & " - Erro inesperado", Err.Description, "State=" & CStr(gBdFuncoesDiversas.gConnSgpNuvem.State))
                MessageBox.Show("Erro ao fechar conexão com o banco de dados!", "Erro com Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        Return lResposta
    End Function

    Public Sub IniciaTransacao()
        mTransacao = gBdFuncoesDiversas.gConnSgpNuvem.BeginTransaction()
    End Sub

    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim new_ds As New DataSet
        Try
            Dim data_adapter As New OleDb.OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)
            data_adapter.SelectCommand.Transaction = mTransacao
            data_adapter.Fill(new_ds)
            Return new_ds
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":" & "MontaDS" & " - Erro inesperado", Err.Description, pSQL)
            new_ds = New DataSet
            Return new_ds
        Finally
        End Try
    End Function

    Public Function MontaDsComApenas1Retorno(ByVal pSQL As String, ByVal pTempo As Int16) As String
        Dim lResposta As String = ""
        Dim lSqlCmd As New OleDb.OleDbCommand

        Try
            lSqlCmd = New OleDb.OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)
            lSqlCmd.Transaction = mTransacao
            lSqlCmd.CommandTimeout = pTempo
            ' lResposta stays an empty string when the command fails.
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
    End Sub

    Public Function TimeOut() As Integer
        Dim lResposta As Integer = 0

        Try
            ' Returns 0 when gConnSgpNuvem was never assigned, since the exception is swallowed.
            lResposta = gBdFuncoesDiversas.gConnSgpNuvem.ConnectionTimeout
        Catch ex As Exception

        End Try
        Return lResposta
    End Function
#End Region

End Class
