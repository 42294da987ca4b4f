Imports Microsoft.WindowsAzure.Storage

''' <summary>Upload and e-mail of a generated EFD Contribuições file (Azurite on :10000, stubs/Smtp writing to /tmp/smtp-recebidos).</summary>
Public Class UploadTests
    Implements IDisposable

    ''' <summary>
    ''' Folder where the SMTP receiver stores each message as a .eml file, and where Emails reads
    ''' them back.
    ''' </summary>
    Private Const PASTA_EMAIL As String = "/tmp/smtp-recebidos"

    Public Sub New()
        ' Each test starts from CriaDados' data, with earlier generated files and this company's
        ' received mails deleted, so the Single and Count checks below see only what this test
        ' produces.
        CriaDados()
        Array.ForEach(ArquivosDaMatriz(), Sub(f) IO.File.Delete(f))
        Array.ForEach(Emails(), Sub(f) IO.File.Delete(f))
        Insere("tipoemailpadrao", "codigo", 111, "nome", "EMPRESA", "tipo destinatario", "G", "acao", "U")
        Insere("tipoemailpadrao", "codigo", 112, "nome", "CONTADOR", "tipo destinatario", "C", "acao", "U")
        ' One template per mail type for 01/2019 and Sped type 2; the test expects NOME_DA_EMPRESA
        ' in the subject to come out as the company's name, for example "Sped 112 EMPRESA TESTE
        ' 111".
        For Each lTipo In {111, 112}
            Insere("emailpadrao", "competencia", "01/2019", "tipo de sped", 2, "codigo do tipo de email", lTipo, "assunto", "Sped " & lTipo & " NOME_DA_EMPRESA", "texto do email", "Arquivo de NOME_DA_EMPRESA")
        Next
        ' An earlier upload with sequence 1 already exists for company 111, so the upload under
        ' test is expected to record sequence 2.
        Insere("movimentouploadsped", "empresa", 111, "data de competencia", #1/31/2019#, "arquivo original", True, "tipo de sped", 2, "sequencial do upload", 1)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Limpa()
    End Sub

    Private Shared Function Emails() As String()
        ' The folder is created first so that GetFiles does not throw before the receiver has made
        ' it; only messages naming EMPRESA TESTE 111 count, so other mail in the shared folder is
        ' ignored.
        IO.Directory.CreateDirectory(PASTA_EMAIL)
        Return IO.Directory.GetFiles(PASTA_EMAIL, "*.eml").Where(Function(f) IO.File.ReadAllText(f).Contains("EMPRESA TESTE 111")).ToArray
    End Function

    <Fact>
    Public Sub UploadGravaBlobMovimentoEEnviaEmails()
        Using lForm = AbreForm(111)
            Using New Dialogos("OK")
                lForm.btnOk.PerformClick()
            End Using
            ' Choosing the company again finds its file and enables Upload.
            lForm.cboEmpresa.SelectedValue = 112S
            lForm.cboEmpresa.SelectedValue = 111S
            Assert.True(lForm.btnUpload.Enabled)
            Using New Dialogos("OK", {"Sim"})
                lForm.btnUpload.PerformClick()
            End Using
        End Using
        Dim lArquivo = ArquivosDaMatriz().Single, lNome = IO.Path.GetFileName(lArquivo)
        Dim lBlob = CloudStorageAccount.Parse(Configuration.ConfigurationManager.AppSettings("AzureStorage")).CreateCloudBlobClient().GetContainerReference("sped").GetBlockBlobReference(lNome)
        Assert.Equal(IO.File.ReadAllText(lArquivo), lBlob.DownloadText())
        Assert.Equal(2, CInt(Executa("SELECT ""sequencial do upload"" FROM movimentouploadsped WHERE empresa = 111 AND ""nome do arquivo"" = @p0", lNome)))
        Dim lEmails = Emails().Select(AddressOf IO.File.ReadAllText).ToList
        ' The test expects one mail per template type: type 111 goes to the company's address and
        ' type 112 to its accountant's.
        Assert.Equal(2, lEmails.Count)
        Assert.Contains(lEmails, Function(t) t.Contains("To: empresa111@teste.com.br") AndAlso t.Contains("Subject: Sped 111 EMPRESA TESTE 111"))
        Assert.Contains(lEmails, Function(t) t.Contains("To: contador111@teste.com.br") AndAlso t.Contains("Subject: Sped 112 EMPRESA TESTE 111"))
    End Sub

    <Fact>
    Public Sub EnviarEmailNaoEnviaParaEnderecoInvalido()
        Executa("UPDATE contabilista SET email = 'sem-arroba' WHERE codigo = 111")
        Dim lEmpresa As New cEmpresa With {.Email = "invalido", .RazaoSocial = "EMPRESA TESTE 111", .CodigoContabilista = 111}
        ' Neither address contains an @, so the test expects 0 back and no message in the folder.
        Assert.Equal(0, New cIntegracaoAzure().EnviarEmail("01/2019", 2, lEmpresa))
        Assert.Empty(Emails())
    End Sub
End Class
