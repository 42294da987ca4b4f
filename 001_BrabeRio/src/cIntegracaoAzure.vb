Imports Microsoft.WindowsAzure.Storage

''' <summary>
''' Uploads local files to Azure blob containers and sends template e-mails over SMTP. One storage
''' account, parsed from configuration, is shared by all instances.
''' </summary>
Public Class cIntegracaoAzure

    ''' <summary>
    ''' Parsed once, when the type is first used. A missing or malformed AzureStorage setting makes
    ''' that first use fail with a type initialization error.
    ''' </summary>
    Private Shared CONTA_AZURE As CloudStorageAccount = CloudStorageAccount.Parse(System.Configuration.ConfigurationManager.AppSettings("AzureStorage"))

    ''' <summary>
    ''' The file is opened before the Try. A missing file therefore throws straight to the caller,
    ''' and the Finally is never reached because no stream exists yet.
    ''' </summary>
    Private Function Upload(pPathArquivoLocal As String, pNomeContainer As String) As Boolean

        Upload = False

        Dim mSourceArquivo = New System.IO.FileStream(pPathArquivoLocal, IO.FileMode.Open)
        Dim mFileInfo As New System.IO.FileInfo(mSourceArquivo.Name)

        Try

            Dim storageAccount = CONTA_AZURE

            Dim blobClient = storageAccount.CreateCloudBlobClient()
            Dim blobContainerReference = blobClient.GetContainerReference(pNomeContainer)

            ' Create the container if it does not already exist.
            blobContainerReference.CreateIfNotExists(CType(Nothing, Blob.BlobRequestOptions), Nothing)

            Dim permissões = blobContainerReference.GetPermissions()
            permissões.PublicAccess = Blob.BlobContainerPublicAccessType.Blob
            blobContainerReference.SetPermissions(permissões)

            ' The blob takes only the file name, without its directory, so uploading a same-named
            ' file to the same container replaces the earlier blob.
            Dim ReferenciaDoArquivo As Blob.CloudBlockBlob = blobContainerReference.GetBlockBlobReference(mFileInfo.Name)
            ReferenciaDoArquivo.UploadFromStream(mSourceArquivo, CType(Nothing, AccessCondition), Nothing, Nothing)

            Upload = True

        Catch ex As Exception
            Throw ex
        Finally
            ' The stream is closed whether the upload succeeded or threw.
            mSourceArquivo.Close()
            mSourceArquivo.Dispose()
        End Try

        Exit Function

    End Function

    ''' <summary>
    ''' Any failure becomes a new Exception whose message adds a prefix to the original message.
    ''' Only that message is carried over.
    ''' </summary>
    Public Function ExecuteUpload(pPathArquivoLocal As String, pPathContainerAzure As String) As Boolean

        Try
            Return Upload(pPathArquivoLocal, pPathContainerAzure)
        Catch erro As Exception
            Throw New Exception("Erro na tentativa de realizar upload: " & erro.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads the template e-mails for the given competence and SPED type, then looks up the
    ''' company's accountant. Each template's type then picks the recipient: "G" selects the company
    ''' e-mail, and any other value selects the accountant's. Returns how many messages were
    ''' actually sent.
    ''' </summary>
    Public Function EnviarEmail(competencia As String, tipoSped As Short, Empresa As cEmpresa) As Integer

        Dim Emails As New List(Of cEmailPadrao)
        Dim EmailDestinatario As String = String.Empty
        Dim Contabilista As New cContabilista
        Dim EmailPadrao As New cEmailPadrao
        Dim TipoEmail As cTipoEmailPadrao
        Dim ConexaoAzure As New cConexaoAzure
        Dim Contador As Integer = 0

        Try

            ConexaoAzure.AbreConexao()
            Emails = EmailPadrao.ObtenhaEmailsPadrao(competencia, tipoSped, 0, "U")

            'Email da Empresa
            ConexaoAzure.FechaConexao()
            ' The connection is opened and closed around each lookup instead of being held across
            ' the loop.
            ConexaoAzure.AbreConexao()
            Contabilista.LocalizarCodigo(Empresa.CodigoContabilista)
            ConexaoAzure.FechaConexao()

            Dim SmtpMail As New System.Net.Mail.SmtpClient(System.Configuration.ConfigurationManager.AppSettings("SmtpHost"), CInt(System.Configuration.ConfigurationManager.AppSettings("SmtpPorta")))
            SmtpMail.Credentials = New System.Net.NetworkCredential(System.Configuration.ConfigurationManager.AppSettings("SmtpUsuario"), System.Configuration.ConfigurationManager.AppSettings("SmtpSenha"))

            For Each Email As cEmailPadrao In Emails

                TipoEmail = New cTipoEmailPadrao
                EmailDestinatario = String.Empty
                ConexaoAzure.AbreConexao()
                If TipoEmail.LocalizarCodigo(Email.CodigoTipoEmail) Then
                    ' If the template type is not found, the recipient stays empty, and
                    ' ValidaEmail decides whether anything is sent.
                    EmailDestinatario = IIf(TipoEmail.TipoDestinatario.Equals("G"), Empresa.Email, Contabilista.Email)
                End If
                ConexaoAzure.FechaConexao()

                If mRnFuncoesDiversas.ValidaEmail(EmailDestinatario) Then
                    Dim MyMail As New System.Net.Mail.MailMessage

                    MyMail.From = New System.Net.Mail.MailAddress(System.Configuration.ConfigurationManager.AppSettings("SmtpUsuario"))
                    MyMail.To.Add(EmailDestinatario)

                    ' The NOME_DA_EMPRESA placeholder in the subject and body is replaced by the
                    ' company's trimmed name.
                    MyMail.Subject = Email.Assunto.Replace("NOME_DA_EMPRESA", Empresa.RazaoSocial.Trim())
                    MyMail.Body = Email.TextoEmail.Replace("NOME_DA_EMPRESA", Empresa.RazaoSocial.Trim())

                    SmtpMail.Send(MyMail)

                    Contador += 1
                End If

            Next

            Return Contador

        Catch ex As Exception
            ' On any failure the connection is closed and the error is rethrown. Messages already
            ' sent stay sent, and their count is not returned.
            ConexaoAzure.FechaConexao()
            Throw ex
        End Try

    End Function

End Class
