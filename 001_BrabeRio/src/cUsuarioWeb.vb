Imports System.Data.SqlClient
''' <summary>
''' The users that may log on (UsuarioWeb) and their access levels (NivelAcesso). Each method opens
''' and closes its own Azure connection, because Logon runs before anything else opens it.
''' </summary>
Public Class cUsuarioWeb
#Region "Atributos"
    Public Property Codigo As Short
#End Region

#Region "Leituras"
    ''' <summary>
    ''' Codigo and [Nome para Login] of the users whose Ativo flag is pAtivo (1 = active).
    ''' Tables(0) exists even when the query fails.
    ''' </summary>
    Public Function ObtenhaTodosUsuarios(pAtivo As Short) As DataSet
        Dim lDs As New DataSet
        lDs.Tables.Add("UsuarioWeb")
        Dim lConexao As New cConexaoAzure
        Try
            lConexao.AbreConexao()
            Using lCmd As New SqlCommand("SELECT Codigo, [Nome para Login] FROM UsuarioWeb WHERE Ativo = @Ativo ORDER BY [Nome para Login]", gBdFuncoesDiversas.gConnAzure)
                lCmd.Parameters.AddWithValue("@Ativo", pAtivo = 1)
                Dim lDa As New SqlDataAdapter(lCmd)
                lDa.Fill(lDs, "UsuarioWeb")
            End Using
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ObtenhaTodosUsuarios - Erro não identificado.", Err.Description)
        Finally
            lConexao.FechaConexao()
        End Try
        If Not lDs.Tables(0).Columns.Contains("Codigo") Then
            lDs.Tables(0).Columns.Add("Codigo", GetType(Short))
            lDs.Tables(0).Columns.Add("Nome para Login", GetType(String))
        End If
        Return lDs
    End Function

    ''' <summary>
    ''' True only when the stored password of user pCodigo equals pSenha. A user found sets Codigo.
    ''' </summary>
    Public Function ValidarAcessoUsuario(pCodigo As Short, pSenha As String) As Boolean
        ValidarAcessoUsuario = False
        Dim lConexao As New cConexaoAzure
        Try
            lConexao.AbreConexao()
            Using lCmd As New SqlCommand("SELECT Senha FROM UsuarioWeb WHERE Codigo = @Codigo", gBdFuncoesDiversas.gConnAzure)
                lCmd.Parameters.AddWithValue("@Codigo", pCodigo)
                Dim lSenha As Object = lCmd.ExecuteScalar()
                If lSenha IsNot Nothing AndAlso Not IsDBNull(lSenha) Then
                    Codigo = pCodigo
                    ValidarAcessoUsuario = (CStr(lSenha) = pSenha)
                End If
            End Using
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ValidarAcessoUsuario - Erro não identificado.", Err.Description)
        Finally
            lConexao.FechaConexao()
        End Try
    End Function

    ''' <summary>
    ''' The name of user pCodigo's access level, or "" when there is none. A user found sets Codigo.
    ''' </summary>
    Public Function ObtenhaNomeNivelAcesso(pCodigo As Short) As String
        ObtenhaNomeNivelAcesso = ""
        Dim lConexao As New cConexaoAzure
        Try
            lConexao.AbreConexao()
            Using lCmd As New SqlCommand("SELECT NivelAcesso.Nome FROM UsuarioWeb, NivelAcesso WHERE NivelAcesso.Codigo = UsuarioWeb.[Codigo do Nivel de Acesso] AND UsuarioWeb.Codigo = @Codigo", gBdFuncoesDiversas.gConnAzure)
                lCmd.Parameters.AddWithValue("@Codigo", pCodigo)
                Dim lNome As Object = lCmd.ExecuteScalar()
                If lNome IsNot Nothing AndAlso Not IsDBNull(lNome) Then
                    Codigo = pCodigo
                    ObtenhaNomeNivelAcesso = CStr(lNome)
                End If
            End Using
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ObtenhaNomeNivelAcesso - Erro não identificado.", Err.Description)
        Finally
            lConexao.FechaConexao()
        End Try
    End Function
#End Region
End Class
