' Stand-in for the SMTP host that SpedGerador/SpedServidor mail the uploaded Sped files through
' (cIntegracaoAzure.EnviarEmail). A small SMTP receiver: listens on 127.0.0.1 (port = first argument,
' default 2525, as the SmtpPorta setting), accepts EHLO/HELO, AUTH LOGIN/PLAIN (any credentials),
' MAIL, RCPT, DATA, RSET, NOOP and QUIT, and writes each message it receives as a .eml file to a folder
' (second argument, default /tmp/smtp-recebidos). Run: dotnet run --project stubs/Smtp -- 2525 /tmp/smtp-recebidos
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Smtp

    Private mPasta As String

    Sub Main(args As String())
        Dim lPorta As Integer = If(args.Length > 0, CInt(args(0)), 2525)
        mPasta = If(args.Length > 1, args(1), "/tmp/smtp-recebidos")
        Directory.CreateDirectory(mPasta)
        Dim lOuvinte As New TcpListener(IPAddress.Loopback, lPorta)
        lOuvinte.Start()
        Console.WriteLine("SMTP stand-in on 127.0.0.1:" & lPorta & ", messages in " & mPasta)
        Do
            Dim lCliente As TcpClient = lOuvinte.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Atende(lCliente))
        Loop
    End Sub

    Private Sub Atende(pCliente As TcpClient)
        Try
            Using pCliente
                Dim lFluxo = pCliente.GetStream()
                Dim lLeitor As New StreamReader(lFluxo, Encoding.UTF8)
                Dim lEscritor As New StreamWriter(lFluxo, New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim lDe As String = "", lPara As New List(Of String)
                lEscritor.WriteLine("220 localhost SMTP stand-in")
                Do
                    Dim lLinha As String = lLeitor.ReadLine()
                    If lLinha Is Nothing Then Exit Do
                    Dim lComando As String = lLinha.ToUpperInvariant()
                    Console.WriteLine("< " & lComando.Split(" "c)(0))
                    If lComando.StartsWith("EHLO") Then
                        lEscritor.WriteLine("250-localhost")
                        lEscritor.WriteLine("250-AUTH LOGIN PLAIN")
                        lEscritor.WriteLine("250 8BITMIME")
                    ElseIf lComando.StartsWith("HELO") Then
                        lEscritor.WriteLine("250 localhost")
                    ElseIf lComando.StartsWith("AUTH LOGIN") Then
                        If lLinha.Trim().Split(" "c).Length < 3 Then
                            lEscritor.WriteLine("334 VXNlcm5hbWU6")
                            lLeitor.ReadLine()
                        End If
                        lEscritor.WriteLine("334 UGFzc3dvcmQ6")
                        lLeitor.ReadLine()
                        lEscritor.WriteLine("235 2.7.0 Authentication successful")
                    ElseIf lComando.StartsWith("AUTH PLAIN") Then
                        If lLinha.Trim().Split(" "c).Length < 3 Then
                            lEscritor.WriteLine("334 ")
                            lLeitor.ReadLine()
                        End If
                        lEscritor.WriteLine("235 2.7.0 Authentication successful")
                    ElseIf lComando.StartsWith("MAIL FROM:") Then
                        lDe = lLinha.Substring(10).Trim()
                        lPara.Clear()
                        lEscritor.WriteLine("250 OK")
                    ElseIf lComando.StartsWith("RCPT TO:") Then
                        ' The recipient is taken without checking that MAIL came first, where SMTP
                        ' servers answer 503 to commands out of sequence.
                        lPara.Add(lLinha.Substring(8).Trim())
                        lEscritor.WriteLine("250 OK")
                    ElseIf lComando = "DATA" Then
                        ' DATA is answered 354 even with no MAIL or RCPT before it, where SMTP
                        ' servers reply 503 or 554; such a message is still saved, with empty
                        ' envelope headers.
                        lEscritor.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim lMensagem As New StringBuilder
                        Do
                            Dim lDado As String = lLeitor.ReadLine()
                            If lDado Is Nothing OrElse lDado = "." Then Exit Do
                            If lDado.StartsWith("..") Then lDado = lDado.Substring(1)
                            lMensagem.Append(lDado).Append(vbCrLf)
                        Loop
                        Dim lArquivo As String = Path.Combine(mPasta, DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") & "_" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".eml")
                        File.WriteAllText(lArquivo, "X-Envelope-From: " & lDe & vbCrLf & "X-Envelope-To: " & String.Join(", ", lPara) & vbCrLf & lMensagem.ToString())
                        Console.WriteLine("Received " & lArquivo)
                        lEscritor.WriteLine("250 OK queued")
                    ElseIf lComando = "RSET" Then
                        lDe = "" : lPara.Clear()
                        lEscritor.WriteLine("250 OK")
                    ElseIf lComando = "NOOP" Then
                        lEscritor.WriteLine("250 OK")
                    ElseIf lComando = "QUIT" Then
                        lEscritor.WriteLine("221 Bye")
                        Exit Do
                    Else
                        ' STARTTLS, VRFY and every other command get 502, so a client that
                        ' requires TLS cannot send mail here.
                        lEscritor.WriteLine("502 Command not implemented")
                    End If
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("Connection error: " & ex.Message)
        End Try
    End Sub

End Module
