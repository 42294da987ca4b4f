Imports System.Data.OleDb

''' <summary>
''' Every instance works on the shared gBdFuncoesDiversas.gConnSgp rather than a connection of its
''' own, so opening through one instance replaces the connection seen by all code using that field.
''' </summary>
Public Class cConexaoSgp

    Private cmd As OleDbCommand
    Private trans As OleDbTransaction
    Public Property StringDeConexao As String

    ''' <summary>
    ''' Estabelece conexao e abre a mesma
    ''' </summary>
    ''' <returns>true se conectou ou false se nao conseguiu conectar</returns>

    Public Function AbreConexao() As Boolean

        AbreConexao = False

        Try
            ' A new connection object is assigned on every call. Callers must check the returned
            ' Boolean because failures are logged, not raised.
            gBdFuncoesDiversas.gConnSgp = New OleDbConnection(Me.StringDeConexao)
            gBdFuncoesDiversas.gConnSgp.Open()
            AbreConexao = True
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":AbreConexao - Erro inesperado", Err.Description, "StringDeConexao=" + System.Text.RegularExpressions.Regex.Replace(If(Me.StringDeConexao, ""), "(password|pwd)\s*=[^;]*", "$1=***", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
        End Try

    End Function

    ''' <summary>
    ''' Confirma a transacao iniciada com IniciaTransacao
    ''' </summary>

    Public Sub ConfirmaTransacao()
        trans.Commit()
        trans = Nothing
    End Sub

    ''' <summary>
    ''' Desfaz a transacao iniciada com IniciaTransacao
    ''' </summary>
    Public Sub DesfazTransacao()
        trans.Rollback()
        trans = Nothing
    End Sub

    ''' <summary>
    ''' Executa um comando SQL passado no parametro
    ''' </summary>
    ''' <param name="pSQL">
    ''' String em formato SQL - Formato : UPDATE/DELETE/INSERT INTO ...
    ''' </param>
    ''' <returns>Integer - Quantidade de registros afetados</returns>
    Public Function ExecutaComandoSQLSemRetorno(ByVal pSQL As String, ByVal pTempo As Short) As Integer
        ' On error the result stays 0, which looks the same as a statement that matched no rows.
        ExecutaComandoSQLSemRetorno = 0

        Try
            cmd = New OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgp)
            cmd.Transaction = trans
            ' pTempo is in seconds and 0 means no limit. A negative value fails here and is logged
            ' like any other error.
            cmd.CommandTimeout = pTempo
            ExecutaComandoSQLSemRetorno = cmd.ExecuteNonQuery()
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":ExecutaComandoSQLSemRetorno - Erro inesperado", Err.Description, pSQL)

        Finally
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fecha a conexão com o banco de dados
    ''' </summary>
    ''' <returns>true se fechou ou false se nao conseguiu fechar</returns>

    Public Function FechaConexao() As Boolean

        FechaConexao = False

        ' This must only run after AbreConexao, because the State check is outside the Try. Any
        ' state other than Open returns False without a log entry.
        If gBdFuncoesDiversas.gConnSgp.State = ConnectionState.Open Then
            Try
                gBdFuncoesDiversas.gConnSgp.Close()
                gBdFuncoesDiversas.gConnSgp.Dispose()
                FechaConexao = True
            Catch
                gFuncoesDiversas.CriaLog(Me.GetType().Name + ":FechaConexao - Erro inesperado", Err.Description, "State=" & gBdFuncoesDiversas.gConnSgp.State)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Inicia uma transacao para manter todos os pontos
    ''' interligados gerados pela classe. O final da transacao
    ''' eh definido pelas classes ConfirmaTransacao ou DesfazTransacao
    ''' </summary>

    Public Sub IniciaTransacao()
        trans = gBdFuncoesDiversas.gConnSgp.BeginTransaction()
    End Sub

    ''' <summary>
    ''' Le dados de uma tabela e retorna em um dataset para ser lido
    ''' </summary>
    ''' <param name="pSQL">String em formato SQL (SELECT * FROM TABELA WHERE ... </param>
    ''' <returns>Dataset com os dados pesquisados</returns>

    Function MontaDS(ByVal pSQL As String) As DataSet

        Dim ds As New DataSet

        Try

            ' Fill opens and closes the connection itself when it is closed.
            Dim da As OleDbDataAdapter = New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgp)
            da.SelectCommand.Transaction = trans
            da.Fill(ds)
            MontaDS = ds

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":MontaDS - Erro inesperado", Err.Description, pSQL)
            ' A fresh DataSet drops any tables Fill loaded before the error, so callers get an
            ' empty result and never Nothing.
            ds = New DataSet
            MontaDS = ds
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Carrega uma SQL para o banco de dados, porem pressupoe-se 
    ''' que esta SQL so retornara um campo após a execucao.
    ''' </summary>
    ''' <param name="pSQL">String em formato SQL - A SQL devera ter somente 1 comando de SELECT</param>

    Public Function MontaDsComApenas1Retorno(ByVal pSQL As String, ByVal pTempo As Short) As String
        MontaDsComApenas1Retorno = ""

        Try
            cmd = New OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgp)
            cmd.Transaction = trans
            cmd.CommandTimeout = pTempo
            ' Only the first column of the first row is used. With no row the result is Nothing,
            ' not the empty string.
            MontaDsComApenas1Retorno = cmd.ExecuteScalar()
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDsComApenas1Retorno - Erro inesperado", Err.Description, pSQL)
        Finally
            cmd.Dispose()
        End Try
    End Function
    Public Sub New(ByVal pStringDeConexao As String)
        Me.StringDeConexao = pStringDeConexao
        ' A log line is written every time an instance is created.
        gFuncoesDiversas.CriaLog(Me.GetType().Name & ":New - Teste", "", "")
    End Sub

    ''' <summary>
    ''' Retorna o TimeOut da conexao com o banco de dados
    ''' </summary>
    ''' <returns>Integer</returns>

    Public Function TimeOut() As Integer
        TimeOut = 0

        Try
            ' This is the wait allowed while opening the connection, not the command timeout. It
            ' returns 0 when the shared connection is not set.
            TimeOut = gBdFuncoesDiversas.gConnSgp.ConnectionTimeout
        Catch ex As Exception

        End Try
    End Function

End Class
