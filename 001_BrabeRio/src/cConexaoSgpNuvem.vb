Imports System.Data.OleDb

''' <summary>
''' Same behaviour as cConexaoSgp, but on the shared gBdFuncoesDiversas.gConnSgpNuvem. A change to
''' one class usually needs the same change in the other.
''' </summary>
Public Class cConexaoSgpNuvem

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
            ' Every call replaces the shared connection object. Failures are logged and show up
            ' only as False.
            gBdFuncoesDiversas.gConnSgpNuvem = New OleDbConnection(Me.StringDeConexao)
            gBdFuncoesDiversas.gConnSgpNuvem.Open()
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
        ' On error the result stays 0, the same value as a statement that changed no rows.
        ExecutaComandoSQLSemRetorno = 0

        Try
            cmd = New OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)
            ' pTempo is in seconds and 0 means no limit. A negative value fails here and is
            ' logged.
            cmd.CommandTimeout = pTempo
            cmd.Transaction = trans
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

        ' AbreConexao must have run first, because this check is outside the Try. Any state other
        ' than Open returns False without logging.
        If gBdFuncoesDiversas.gConnSgpNuvem.State = ConnectionState.Open Then
            Try
                gBdFuncoesDiversas.gConnSgpNuvem.Close()
                gBdFuncoesDiversas.gConnSgpNuvem.Dispose()
                FechaConexao = True
            Catch
                gFuncoesDiversas.CriaLog(Me.GetType().Name + ":FechaConexao - Erro inesperado", Err.Description, "State=" & gBdFuncoesDiversas.gConnSgpNuvem.State)
            End Try

        End If
    End Function

    ''' <summary>
    ''' Inicia uma transacao para manter todos os pontos
    ''' interligados gerados pela classe. O final da transacao
    ''' eh definido pelas classes ConfirmaTransacao ou DesfazTransacao
    ''' </summary>

    Public Sub IniciaTransacao()
        trans = gBdFuncoesDiversas.gConnSgpNuvem.BeginTransaction()
    End Sub

    ''' <summary>
    ''' Le dados de uma tabela e retorna em um dataset para ser lido
    ''' </summary>
    ''' <param name="pSQL">String em formato SQL (SELECT * FROM TABELA WHERE ... </param>
    ''' <returns>Dataset com os dados pesquisados</returns>

    Function MontaDS(ByVal pSQL As String) As DataSet

        Dim ds As New DataSet

        Try

            Dim da As OleDbDataAdapter = New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)
            da.SelectCommand.Transaction = trans
            da.Fill(ds)
            MontaDS = ds

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":MontaDS - Erro inesperado", Err.Description, pSQL)
            ' Discards any tables loaded before the error, so the caller gets an empty DataSet and
            ' never Nothing.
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
            cmd = New OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)
            cmd.CommandTimeout = pTempo
            cmd.Transaction = trans
            ' Only the first column of the first row is used. With no row the result is Nothing
            ' rather than "".
            MontaDsComApenas1Retorno = cmd.ExecuteScalar()
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDsComApenas1Retorno - Erro inesperado", Err.Description, pSQL)
        Finally
            cmd.Dispose()
        End Try
    End Function
    Public Sub New(ByVal pStringDeConexao As String)
        Me.StringDeConexao = pStringDeConexao
        ' Each construction writes a log line.
        gFuncoesDiversas.CriaLog(Me.GetType().Name & ":New - Teste", "", "")
    End Sub

    ''' <summary>
    ''' Retorna o TimeOut da conexao com o banco de dados
    ''' </summary>
    ''' <returns>Integer</returns>

    Public Function TimeOut() As Integer
        TimeOut = 0

        Try
            ' This is the timeout for opening the connection, in seconds. It returns 0 if the
            ' shared connection is not set.
            TimeOut = gBdFuncoesDiversas.gConnSgpNuvem.ConnectionTimeout
        Catch ex As Exception

        End Try
    End Function

End Class
