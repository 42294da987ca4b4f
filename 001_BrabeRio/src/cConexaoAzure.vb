' Gives the rest of the program one SQL Server connection, read from the banco_principal
' configuration entry and kept in the global gBdFuncoesDiversas.gConnAzure, so AbreConexao must
' run before the other calls. IniciaTransacao stores a transaction that the command methods attach
' until ConfirmaTransacao or DesfazTransacao clears it. Query failures are logged through CriaLog
' and returned as False, 0 or an empty DataSet instead of exceptions.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic
Public Class cConexaoAzure

    Private cmd As SqlCommand
    ''' <summary>
    ''' Shared by all instances of this class; Nothing means commands run outside any transaction.
    ''' </summary>
    Private Shared mTransacao As SqlTransaction
    Property ConnectionString As String

    Public Function AbreConexao() As Boolean
        AbreConexao = False

        Try
            'Inicia a conexão com o banco
            gBdFuncoesDiversas.gConnAzure = New SqlConnection(ConnectionString)
            gBdFuncoesDiversas.gConnAzure.Open()
            AbreConexao = True
        Catch ex As Exception
            ' Masks password values before logging, e.g. "Server=s;Pwd=x1" becomes
            ' "Server=s;Pwd=***"; a Nothing string is logged as empty.
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":AbreConexao - Erro inesperado", Err.Description, "ConnectionString: " + Regex.Replace(If(Me.ConnectionString, ""), "(password|pwd)\s*=[^;]*", "$1=***", RegexOptions.IgnoreCase))

        End Try

    End Function
    Public Function BuscaDecimal(pSQL As String, pNomeCampo As String) As Decimal
        BuscaDecimal = 0
        Try

            ' pSQL is copied into the shared sbSQL builder, not passed to LocalizarRegistroAzure;
            ' the same builder also feeds the error log.
            sbSQL.Clear()
            sbSQL.Append(pSQL)

            'Se tiver registro retorna o mesmo
            If gBdFuncoesDiversas.LocalizarRegistroAzure(0, True, False, False, Me.GetType().Name + ":BuscaDecimal:") = True Then
                ' No row or a DBNull field leaves the result at 0; a non-numeric value makes CDec
                ' throw, which is logged below and also gives 0.
                If IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure(pNomeCampo)) = False Then
                    BuscaDecimal = CDec(gBdFuncoesDiversas.gDrTabelaAzure(pNomeCampo))
                End If
            End If

            'Fecha o DataReader e o Command
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)


        Catch ex As Exception

            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":BuscaDecimal - Erro desconhecido.", Err.Description, sbSQL.ToString)
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try

    End Function

    ''' <summary>
    ''' Needs a prior IniciaTransacao, or Commit throws on Nothing; clearing the field sends later
    ''' commands outside the finished transaction.
    ''' </summary>
    Public Sub ConfirmaTransacao()
        'Confirma a transação com o banco
        mTransacao.Commit()
        mTransacao = Nothing
    End Sub

    Public Function ConexaoAberta() As Boolean
        ConexaoAberta = False
        If gBdFuncoesDiversas.gConnAzure.State = ConnectionState.Open Then
            ConexaoAberta = True
        End If
    End Function

    Public Sub DesfazTransacao()
        'Desfaz a transação com o banco
        mTransacao.Rollback()
        mTransacao = Nothing
    End Sub

    Public Function ExecutaComandoSQLSemRetorno(pSQL As String, pTempo As Short) As Integer
        ExecutaComandoSQLSemRetorno = 0

        Try

            cmd = New SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
            cmd.CommandTimeout = pTempo
            cmd.Transaction = mTransacao
            ' Affected-row count, or -1 for statements that report none; 0 means either no rows
            ' matched or a logged failure.
            ExecutaComandoSQLSemRetorno = cmd.ExecuteNonQuery()

        Catch ex As Exception

            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":ExecutaComandoSQLSemRetorno - Erro inesperado", Err.Description, pSQL)

        Finally
            cmd.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' True only when an open connection was closed and disposed; a connection in any other state
    ''' gives False untouched.
    ''' </summary>
    Public Function FechaConexao() As Boolean
        FechaConexao = False

        'Se estiver aberto fecha a conexão com o banco
        If gBdFuncoesDiversas.gConnAzure.State = ConnectionState.Open Then

            Try
                gBdFuncoesDiversas.gConnAzure.Close()
                gBdFuncoesDiversas.gConnAzure.Dispose()
                FechaConexao = True
            Catch ex As Exception
                gFuncoesDiversas.CriaLog(Me.GetType().Name + ":FechaConexao - Erro inesperado", Err.Description, "State=" & gBdFuncoesDiversas.gConnAzure.State)
            End Try

        End If


    End Function

    ''' <summary>
    ''' Fails unless the connection is open; the transaction then applies to
    ''' ExecutaComandoSQLSemRetorno, MontaDS and MontaDsComApenas1Retorno.
    ''' </summary>
    Public Sub IniciaTransacao()
        'Inicia uma transação com a conexão com o banco
        mTransacao = gBdFuncoesDiversas.gConnAzure.BeginTransaction()
    End Sub

    Public Function MontaDS(pSQL As String, pNomeTabela As String) As DataSet

        Dim lObjRetorno As New DataSet

        Try

            Dim lDataAdapter As New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            lDataAdapter.SelectCommand.Transaction = mTransacao
            lDataAdapter.Fill(lObjRetorno, pNomeTabela)

            Return lObjRetorno
        Catch ex As Exception

            'Cria Log
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ":MontaDS - Erro inesperado", Err.Description, pSQL)
            ' A failed query returns a DataSet with no tables, so callers should check for
            ' pNomeTabela before reading.
            lObjRetorno = New DataSet

            Return lObjRetorno

        Finally


        End Try

    End Function

    'Monta DataSet com apenas um retorno em uma coluna
    Public Function MontaDsComApenas1Retorno(pSQL As String, pTempo As Short) As String


        ' Keeps only the first column of the first row; with no rows ExecuteScalar gives Nothing,
        ' which overrides this empty default.
        MontaDsComApenas1Retorno = ""

        Try

            cmd = New SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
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
        ConnectionString = System.Configuration.ConfigurationManager.ConnectionStrings("banco_principal").ConnectionString
        gBdFuncoesDiversas.gStringConexaoAzure = ConnectionString

    End Sub

    ''' <summary>
    ''' This is the wait allowed for opening the connection, unrelated to the pTempo command
    ''' timeouts.
    ''' </summary>
    Public Function TimeOut() As Integer
        'Busca timeout atual da conexao
        Return gBdFuncoesDiversas.gConnAzure.ConnectionTimeout
    End Function
End Class
