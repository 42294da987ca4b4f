Option Strict Off

Public Class cFuncoesDiversas

    ''' <summary>
    ''' Each value picks the literal syntax in the Prepara* methods below. MySql (4) and Oracle (5)
    ''' match no branch there, so those methods return "" for them.
    ''' </summary>
    Public Enum lBancoDados As Byte
        Access = 1
        SqlServer = 2
        PostgreSQL = 3
        MySql = 4
        Oracle = 5
        SqlAzure = 6
    End Enum

    ''' <summary>
    ''' These are public fields, not properties. They start as SqlAzure and SqlServer, and any
    ''' caller can reassign them.
    ''' </summary>
    Public bdEnumAzure As lBancoDados = lBancoDados.SqlAzure
    Public bdEnumSgp As lBancoDados = lBancoDados.SqlServer
    Public Property gDiretorioSpedFiscal() As String = "c:\Bradeza.Net\SpedFiscal\"
    ''' <summary>
    ''' The initializer reads gDiretorioSpedFiscal once, at construction. If the directory is
    ''' changed later, this path does not follow it.
    ''' </summary>
    Public Property gNomeArquivoINI() As String = gDiretorioSpedFiscal + "SpedFiscal.ini"
    Public Property gEmpresaAzure() As Short
    Public Property gEmpresaBD() As Short
    Public Property gEmpresaRazaoSocial() As String

    Public Property gVersaoSped() As String = " V-6.07.22-a"

    Public Property gCodigoUsuarioWeb() As Short = 0

    ''' <summary>
    ''' Maps the trimmed fuel code A→1, D→2, G→3. Any other code, including lowercase "a", gives 0.
    ''' A Nothing argument throws on Trim.
    ''' </summary>
    Public Function ConverteCombustivelEmProduto(pTipoCombustivel As String) As Short
        ConverteCombustivelEmProduto = 0
        If pTipoCombustivel.Trim = "A" Then
            ConverteCombustivelEmProduto = 1
        ElseIf pTipoCombustivel.Trim = "D" Then
            ConverteCombustivelEmProduto = 2
        ElseIf pTipoCombustivel.Trim = "G" Then
            ConverteCombustivelEmProduto = 3
        End If
    End Function

    ''' <summary>
    ''' Single-digit models are padded to two digits, so " 7" becomes "07". "1A" is compared
    ''' untrimmed, so " 1A" is returned unchanged. Unmatched values come back exactly as given,
    ''' untrimmed.
    ''' </summary>
    Public Function ConverteModeloNF(pModelo As String) As String
        ConverteModeloNF = pModelo
        If pModelo.Trim = "1" Or pModelo = "1A" Then
            ConverteModeloNF = "01"
        ElseIf pModelo.Trim = "2" Then
            ConverteModeloNF = "02"
        ElseIf pModelo.Trim = "4" Then
            ConverteModeloNF = "04"
        ElseIf pModelo.Trim = "6" Then
            ConverteModeloNF = "06"
        ElseIf pModelo.Trim = "7" Then
            ConverteModeloNF = "07"
        ElseIf pModelo.Trim = "8" Then
            ConverteModeloNF = "08"
        ElseIf pModelo.Trim = "9" Then
            ConverteModeloNF = "09"
        End If
    End Function

    ''' <summary>
    ''' Writes to one file per day, Log\SpedFiscal_dd_MM_yyyy.LOG under gDiretorioSpedFiscal. Each
    ''' line starts with the time as HH:mm:ss. Every exception is swallowed, so when the Log folder
    ''' is missing or the file is locked the entry is lost silently and the caller carries on.
    ''' </summary>
    Public Sub CriaLog(pLinhaDeLog As String, Optional pMensagemErro As String = "", Optional pDetalhe As String = "")
        Try
            Dim qNomeArquivoLog As String = gDiretorioSpedFiscal + "Log\" + "SpedFiscal_" + Format(Now, "dd") + "_" + Format(Now, "MM") + "_" + Format(Now, "yyyy") + ".LOG"

            Dim qFileLog As System.IO.FileStream
            If System.IO.File.Exists(qNomeArquivoLog) Then
                qFileLog = New System.IO.FileStream(qNomeArquivoLog, IO.FileMode.Append, IO.FileAccess.Write)
            Else
                qFileLog = New System.IO.FileStream(qNomeArquivoLog, IO.FileMode.Create, IO.FileAccess.Write)
            End If

            Dim qStreamWriter As New System.IO.StreamWriter(qFileLog)
            Dim qHoraAtual As String = Format(Now, "HH") & ":" + Format(Now, "mm") & ":" + Format(Now, "ss") + " - "
            qStreamWriter.WriteLine(qHoraAtual + pLinhaDeLog)
            ' The error and detail lines are written only when those optional arguments are
            ' non-empty, and they share the first line's timestamp.
            If pMensagemErro <> "" Then qStreamWriter.WriteLine(qHoraAtual + "Mensagem de Erro:" + pMensagemErro)
            If pDetalhe <> "" Then qStreamWriter.WriteLine(qHoraAtual + "Detalhe:" + pDetalhe)
            qStreamWriter.Flush()
            qStreamWriter.Close()
            qFileLog.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only a 10-character input is unmasked. Characters 1-2, 4-5 and 7-10 are kept, so dd/MM/yyyy
    ''' becomes ddMMyyyy whatever the separator is. Any other length is returned untouched.
    ''' </summary>
    Public Function DesmascaraData(pData As String) As String
        Dim qTamanho As Integer = Len(pData)
        If qTamanho = 10 Then
            DesmascaraData = Mid(pData, 1, 2) + Mid(pData, 4, 2) + Mid(pData, 7, 4)
        Else
            DesmascaraData = pData
        End If
    End Function

    ''' <summary>
    ''' Keeps only the characters that IsNumeric accepts one at a time, which are the digits, so
    ''' "(12) 345-6" becomes "123456". An empty input gives "".
    ''' </summary>
    Public Function DesmascaraTelefone(pTelefone As String) As String
        Dim qCont As Integer
        DesmascaraTelefone = ""
        For qCont = 1 To Len(pTelefone)
            If IsNumeric(Mid(pTelefone, qCont, 1)) Then
                DesmascaraTelefone += Mid(pTelefone, qCont, 1)
            End If
        Next
    End Function

    ''' <summary>
    ''' If the input contains any "/", it is parsed with CDate, which depends on the current culture
    ''' and throws on an invalid date, and then reformatted as dd/MM/yyyy. Otherwise the length
    ''' picks the mask below, and unknown lengths are returned unchanged.
    ''' </summary>
    Public Function MascaraData(pData As String) As String
        Dim qTamanho As Integer = Len(pData)

        Dim qCont As Integer = 1
        While qCont <= qTamanho
            If Mid(pData, qCont, 1) = "/" Then
                Return Format(CDate(pData), "dd/MM/yyyy")
            End If
            qCont = qCont + 1
        End While

        qTamanho = Len(pData)
        If qTamanho = 8 Then
            MascaraData = Mid(pData, 1, 2) + "/" + Mid(pData, 3, 2) + "/" + Mid(pData, 5, 4)
        ElseIf qTamanho = 7 Then
            ' A 7-digit dMMyyyy input lacks the leading zero of the day, so "0" is prepended and
            ' the first character alone is taken as the day.
            MascaraData = "0" + Mid(pData, 1, 1) + "/" + Mid(pData, 2, 2) + "/" + Mid(pData, 4, 4)
        ElseIf qTamanho = 6 Then
            ' With 6 characters, Mid(pData, 5, 4) yields only the two year digits, and "20"
            ' supplies the century: ddMMyy becomes dd/MM/20yy. The 5-character case pads both the
            ' day and the century.
            MascaraData = Mid(pData, 1, 2) + "/" + Mid(pData, 3, 2) + "/20" + Mid(pData, 5, 4)
        ElseIf qTamanho = 5 Then
            MascaraData = "0" + Mid(pData, 1, 1) + "/" + Mid(pData, 2, 2) + "/20" + Mid(pData, 4, 4)
        Else
            MascaraData = pData
        End If
    End Function

    ''' <summary>
    ''' pTexto trimmed, with each character that a file name cannot hold replaced by "_".
    ''' </summary>
    Public Function NomeDeArquivo(pTexto As String) As String
        ' Each invalid character becomes its own "_", so "a<>b" gives "a__b".
        Return String.Join("_", pTexto.Trim.Split(System.IO.Path.GetInvalidFileNameChars()))
    End Function

    ''' <summary>
    ''' Access gets -1/0, SqlServer and SqlAzure get 1/0, and PostgreSQL gets True/False. Any other
    ''' kind returns "".
    ''' </summary>
    Public Function PreparaBooleano(pBooleano As Boolean, pTipoBD As lBancoDados) As String
        PreparaBooleano = ""
        If pTipoBD = lBancoDados.Access Then
            If pBooleano = True Then
                PreparaBooleano = "-1"
            Else
                PreparaBooleano = "0"
            End If

        ElseIf pTipoBD = lBancoDados.SqlServer Then
            If pBooleano = True Then
                PreparaBooleano = "1"
            Else
                PreparaBooleano = "0"
            End If

        ElseIf pTipoBD = lBancoDados.PostgreSQL Then
            If pBooleano = True Then
                PreparaBooleano = "True"
            Else
                PreparaBooleano = "False"
            End If

        ElseIf pTipoBD = lBancoDados.SqlAzure Then
            If pBooleano = True Then
                PreparaBooleano = "1"
            Else
                PreparaBooleano = "0"
            End If
        End If
    End Function

    ''' <summary>
    ''' Wraps the text in single quotes. Embedded apostrophes pass through as they are;
    ''' VerificaCaracterEspecial is the method that doubles them.
    ''' </summary>
    Public Function PreparaTexto(pTexto As String, pTipoBD As lBancoDados) As String
        PreparaTexto = ""

        If pTipoBD = lBancoDados.Access Then
            PreparaTexto = "'" + pTexto + "'"

        ElseIf pTipoBD = lBancoDados.SqlServer Then
            PreparaTexto = "'" + pTexto + "'"

        ElseIf pTipoBD = lBancoDados.PostgreSQL Then
            PreparaTexto = "'" + pTexto + "'"

        ElseIf pTipoBD = lBancoDados.SqlAzure Then
            PreparaTexto = "'" + pTexto + "'"

        End If
    End Function

    ''' <summary>
    ''' Access gets #MM/dd/yyyy#, SqlServer and PostgreSQL get 'dd/MM/yyyy', and SqlAzure gets
    ''' 'yyyy/MM/dd'. The "/" in these format strings is the current culture's date separator, so
    ''' the output depends on the machine's regional settings.
    ''' </summary>
    Public Function PreparaData(pData As Date, pTipoBD As cFuncoesDiversas.lBancoDados) As String
        PreparaData = ""

        If pTipoBD = lBancoDados.Access Then
            PreparaData = "#" + Format(pData, "MM/dd/yyyy") + "#"
        ElseIf pTipoBD = lBancoDados.SqlServer Then
            PreparaData = "'" + Format(pData, "dd/MM/yyyy") + "'"
        ElseIf pTipoBD = lBancoDados.PostgreSQL Then
            PreparaData = "'" + Format(pData, "dd/MM/yyyy") + "'"
        ElseIf pTipoBD = lBancoDados.SqlAzure Then
            PreparaData = "'" + Format(pData, "yyyy/MM/dd") + "'"
        End If
    End Function

    ''' <summary>
    ''' Uses the same date layouts as PreparaData, followed by a space and a 24-hour HH:mm:ss time
    ''' inside the same delimiters.
    ''' </summary>
    Public Function PreparaDataHora(pDataHora As Date, pTipoBD As lBancoDados) As String
        PreparaDataHora = ""

        If pTipoBD = lBancoDados.Access Then
            PreparaDataHora = "#" + Format(pDataHora, "MM/dd/yyyy") + " " + Format(pDataHora, "HH:mm:ss") + "#"
        ElseIf pTipoBD = lBancoDados.SqlServer Then
            PreparaDataHora = "'" + Format(pDataHora, "dd/MM/yyyy") + " " + Format(pDataHora, "HH:mm:ss") + "'"
        ElseIf pTipoBD = lBancoDados.PostgreSQL Then
            PreparaDataHora = "'" + Format(pDataHora, "dd/MM/yyyy") + " " + Format(pDataHora, "HH:mm:ss") + "'"
        ElseIf pTipoBD = lBancoDados.SqlAzure Then
            PreparaDataHora = "'" + Format(pDataHora, "yyyy/MM/dd") + " " + Format(pDataHora, "HH:mm:ss") + "'"
        End If
    End Function

    ''' <summary>
    ''' Only the 24-hour time part of pHora is used. Access wraps it in #, and the other supported
    ''' kinds wrap it in single quotes.
    ''' </summary>
    Public Function PreparaHora(pHora As Date, pTipoBD As lBancoDados) As String
        PreparaHora = ""

        If pTipoBD = lBancoDados.Access Then
            PreparaHora = "#" + Format(pHora, "HH:mm:ss") + "#"
        ElseIf pTipoBD = lBancoDados.SqlServer Then
            PreparaHora = "'" + Format(pHora, "HH:mm:ss") + "'"
        ElseIf pTipoBD = lBancoDados.PostgreSQL Then
            PreparaHora = "'" + Format(pHora, "HH:mm:ss") + "'"
        ElseIf pTipoBD = lBancoDados.SqlAzure Then
            PreparaHora = "'" + Format(pHora, "HH:mm:ss") + "'"
        End If
    End Function

    ''' <summary>
    ''' Uses the same digit filter as DesmascaraTelefone but walks with 0-based Substring. The Short
    ''' counter overflows on inputs longer than 32767 characters.
    ''' </summary>
    Public Function RetiraCacacter(pInscricao As String) As String
        RetiraCacacter = ""
        Dim qContador As Short

        For qContador = 0 To pInscricao.Length - 1
            If IsNumeric(pInscricao.Substring(qContador, 1)) Then
                RetiraCacacter += pInscricao.Substring(qContador, 1)
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns field number pNumero, counting from 1, of a string separated by "|@|". For example,
    ''' pNumero 2 of "a|@|bb|@|" is "bb". A field is returned only when a delimiter follows it. A
    ''' trailing field without one, a pNumero of zero or less, or a pNumero past the last field all
    ''' give "".
    ''' </summary>
    Public Function RetiraString(pNumero As Short, pString As String) As String

        Dim qInicioDaString As Short = 1
        Dim qI As Short = 0
        Dim qContadorCaracter As Short = 1
        Dim qContador As Short = 1

        RetiraString = ""

        If pString.Length > 0 Then
            While qI <= pString.Length
                qI = qI + 1
                If Mid(pString, qI, 3) = "|@|" Then

                    If qContador = pNumero Then
                        RetiraString = Mid(pString, qInicioDaString, qI - qInicioDaString)
                        Exit While
                    Else
                        ' Skips the other two delimiter characters so that the next field starts
                        ' right after "|@|".
                        qI = qI + 2
                        qContador = qContador + 1
                        qInicioDaString = qI + 1
                    End If
                End If

            End While
        End If

    End Function

    ''' <summary>
    ''' Leaves digit keys and backspace as they are, and sets every other key code to 0 through the
    ''' ByRef argument.
    ''' </summary>
    Public Sub ValidaInteiro(ByRef pTecla As Short)
        Dim qTecla As String = Chr(pTecla)
        If qTecla < "0" Or qTecla > "9" Then
            If pTecla <> vbKeyBack Then
                pTecla = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the string and doubles every apostrophe, so "d'a" becomes "d''a". This lets the
    ''' result sit inside the quotes that PreparaTexto adds.
    ''' </summary>
    Public Function VerificaCaracterEspecial(xString As String) As String
        VerificaCaracterEspecial = ""
        Dim vX As Short
        For vX = 1 To Len(xString)
            VerificaCaracterEspecial += Mid(xString, vX, 1)
            If Mid(xString, vX, 1) = Chr(39) Then VerificaCaracterEspecial += Chr(39)
        Next
    End Function

End Class
