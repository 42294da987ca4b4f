''' <summary>
''' Tests cUsuarioWeb's password check, its user listing and its access-level name lookup against
''' rows the class inserts itself. The constructor first calls Dispose to remove any rows left from
''' an earlier run, then inserts access level 111 and two users on it: 111 is active and 112 is not.
''' Dispose deletes the users before their level.
''' </summary>
Public Class LogonTests
    Implements IDisposable

    Public Sub New()
        Dispose()
        Insere("nivelacesso", "codigo", 111, "nome", "NIVEL TESTE 111")
        Insere("usuarioweb", "codigo", 111, "nome para login", "usuario111", "senha", "s3nha", "codigo do nivel de acesso", 111, "ativo", True)
        Insere("usuarioweb", "codigo", 112, "nome para login", "usuario112", "senha", "s3nha", "codigo do nivel de acesso", 111, "ativo", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Executa("DELETE FROM usuarioweb WHERE codigo IN (111, 112)")
        Executa("DELETE FROM nivelacesso WHERE codigo = 111")
    End Sub

    <Fact>
    Public Sub ValidarAcessoUsuarioConfereASenha()
        Assert.True(New cUsuarioWeb().ValidarAcessoUsuario(111, "s3nha"))
        ' The same user 111 with another password must be refused.
        Assert.False(New cUsuarioWeb().ValidarAcessoUsuario(111, "errada"))
    End Sub

    <Fact>
    Public Sub ObtenhaTodosUsuariosListaOsAtivos()
        ' Reads the "Nome para Login" column of the first table, so the inactive user 112 can be
        ' checked as absent.
        Dim lNomes = New cUsuarioWeb().ObtenhaTodosUsuarios(1).Tables(0).AsEnumerable.Select(Function(r) CStr(r("Nome para Login"))).ToList
        Assert.Contains("usuario111", lNomes)
        Assert.DoesNotContain("usuario112", lNomes)
    End Sub

    <Fact>
    Public Sub ObtenhaNomeNivelAcessoDoUsuario()
        Assert.Equal("NIVEL TESTE 111", New cUsuarioWeb().ObtenhaNomeNivelAcesso(111))
    End Sub
End Class
