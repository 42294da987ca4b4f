' Writes the summary lines that close the generated pipe-delimited file: one 9900 line per record
' code whose counter is positive, then a 9990 line and a 9999 line carrying line totals. Each
' writer reuses the shared lLinha builder and writes one line through lArquivoGravacao. The
' per-code counters and block totals must be final before GeraRegistro9900Loop runs, and the calls
' must go loop, then 9990, then 9999, because each later total depends on increments made by the
' earlier ones. Failures are logged and set lErroGerarArquivo instead of being thrown.
Imports BrabeRio
Imports SpedGerador.mGeradorFuncoesDiversas
Imports System.Text

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

#Region "Variaveis Totalizadoras"

#End Region

    ''' <summary>
    ''' Emits the 9900 lines in a fixed code order; codes with a zero count produce no line because
    ''' GeraRegistro9900 filters them.
    ''' </summary>
    Private Sub GeraRegistro9900Loop()
        Try

            ' DoEvents lets the label repaint while the form's thread is busy writing.
            lblMensagem.Text = "Aguarde... Gerando Registro 9900"
            Application.DoEvents()

            ' Each call catches its own errors, so one failing code still lets the rest of the
            ' list be written.
            Call GeraRegistro9900("0000", lTotal0000)
            Call GeraRegistro9900("0001", lTotal0001)
            Call GeraRegistro9900("0005", lTotal0005)
            Call GeraRegistro9900("0100", lTotal0100)
            Call GeraRegistro9900("0110", lTotal0110) 'Não tem
            Call GeraRegistro9900("0140", lTotal0140)
            Call GeraRegistro9900("0150", lTotal0150)
            Call GeraRegistro9900("0190", lTotal0190)
            Call GeraRegistro9900("0200", lTotal0200)
            Call GeraRegistro9900("0990", lTotal0990)

            Call GeraRegistro9900("A001", lTotalA001)
            Call GeraRegistro9900("A990", lTotalA990)

            Call GeraRegistro9900("C001", lTotalC001)
            Call GeraRegistro9900("C010", lTotalC010)
            Call GeraRegistro9900("C100", lTotalC100)
            Call GeraRegistro9900("C170", lTotalC170)
            Call GeraRegistro9900("C171", lTotalC171)
            Call GeraRegistro9900("C180", lTotalC180)
            Call GeraRegistro9900("C181", lTotalC181)
            Call GeraRegistro9900("C185", lTotalC185)
            Call GeraRegistro9900("C190", lTotalC190)
            Call GeraRegistro9900("C300", lTotalC300)
            Call GeraRegistro9900("C310", lTotalC310)    'Não tem
            Call GeraRegistro9900("C320", lTotalC320)    'Não tem
            Call GeraRegistro9900("C321", lTotalC321)    'Não tem
            Call GeraRegistro9900("C350", lTotalC350)
            Call GeraRegistro9900("C370", lTotalC370)    'Não tem
            Call GeraRegistro9900("C390", lTotalC390)
            Call GeraRegistro9900("C400", lTotalC400)    'Não tem
            Call GeraRegistro9900("C405", lTotalC405)    'Não tem
            Call GeraRegistro9900("C410", lTotalC410)    'Não tem
            Call GeraRegistro9900("C420", lTotalC420)    'Não tem
            Call GeraRegistro9900("C425", lTotalC425)    'Não tem
            Call GeraRegistro9900("C460", lTotalC460)
            Call GeraRegistro9900("C470", lTotalC470)
            Call GeraRegistro9900("C481", lTotalC481)
            Call GeraRegistro9900("C485", lTotalC485)
            Call GeraRegistro9900("C500", lTotalC500)
            Call GeraRegistro9900("C501", lTotalC501)
            Call GeraRegistro9900("C505", lTotalC505)
            Call GeraRegistro9900("C590", lTotalC590)
            Call GeraRegistro9900("C990", lTotalC990)

            Call GeraRegistro9900("D001", lTotalD001)
            Call GeraRegistro9900("D100", lTotalD100)
            Call GeraRegistro9900("D190", lTotalD190)
            Call GeraRegistro9900("D500", lTotalD500)
            Call GeraRegistro9900("D590", lTotalD590)
            Call GeraRegistro9900("D990", lTotalD990)

            Call GeraRegistro9900("F001", lTotalF001)
            Call GeraRegistro9900("F990", lTotalF990)

            Call GeraRegistro9900("M001", lTotalM001)
            Call GeraRegistro9900("M100", lTotalM100)
            Call GeraRegistro9900("M105", lTotalM105)
            Call GeraRegistro9900("M116", lTotalM116)
            Call GeraRegistro9900("M200", lTotalM200)
            Call GeraRegistro9900("M205", lTotalM205)
            Call GeraRegistro9900("M210", lTotalM210)
            Call GeraRegistro9900("M400", lTotalM400)
            Call GeraRegistro9900("M410", lTotalM410)
            Call GeraRegistro9900("M500", lTotalM500)     'Não tem
            Call GeraRegistro9900("M505", lTotalM505)     'Não tem
            Call GeraRegistro9900("M600", lTotalM600)
            Call GeraRegistro9900("M605", lTotalM605)
            Call GeraRegistro9900("M610", lTotalM610)
            Call GeraRegistro9900("M800", lTotalM800)     'Não tem
            Call GeraRegistro9900("M810", lTotalM810)     'Não tem
            Call GeraRegistro9900("M990", lTotalM990)

            Call GeraRegistro9900("1001", lTotal1001)
            Call GeraRegistro9900("1300", lTotal1300)     'Não tem
            Call GeraRegistro9900("1310", lTotal1310)     'Não tem
            Call GeraRegistro9900("1320", lTotal1320)     'Não tem
            Call GeraRegistro9900("1350", lTotal1350)     'Não tem
            Call GeraRegistro9900("1360", lTotal1360)     'Não tem
            Call GeraRegistro9900("1370", lTotal1370)     'Não tem
            Call GeraRegistro9900("1600", lTotal1600)     'Não tem
            Call GeraRegistro9900("1990", lTotal1990)

            Call GeraRegistro9900("9001", lTotal9001)
            ' lTotal9900 counts only the 9900 lines already written, so 3 is added for the lines
            ' not yet written: this 9900 line itself plus the 9990 and 9999 lines. For example, 60
            ' earlier lines give |9900|9900|63|.
            Call GeraRegistro9900("9900", lTotal9900 + 3)
            ' 9990 and 9999 each occur once, so their counts are fixed at 1.
            Call GeraRegistro9900("9990", 1)
            Call GeraRegistro9900("9999", 1)

        Catch ex As Exception
            ' Reached only by errors outside GeraRegistro9900, which traps its own.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro9900Loop Erro ao gerar registro 9900Loop.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Builds and writes |9900|code|quantity|, for example ("C100", 12) gives |9900|C100|12|, and
    ''' counts the line in both lTotalBloco9 and lTotal9900.
    ''' </summary>
    Private Sub GeraRegistro9900(ByVal pCodigoRegistro As String, ByVal pQuantidadeRegistro As Integer)
        Try
            ' Zero or negative quantities write nothing and leave both counters unchanged.
            If pQuantidadeRegistro > 0 Then
                ' lLinha is shared by every writer, so it must be cleared before each line.
                lLinha.Clear()
                lLinha.Append("|9900|")
                lLinha.Append(pCodigoRegistro)
                lLinha.Append("|")
                lLinha.Append(pQuantidadeRegistro)
                lLinha.Append("|")

                lArquivoGravacao.WriteLine(lLinha.ToString)
                ' Both counters are bumped only after WriteLine succeeds, so a failed write is not
                ' counted.
                lTotalBloco9 += 1
                lTotal9900 += 1
            End If
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro9900 Erro ao gerar registro 9900.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the 9990 line from lTotalBloco9, so it must run after GeraRegistro9900Loop has
    ''' counted its 9900 lines.
    ''' </summary>
    Private Sub GeraRegistro9990()
        lblMensagem.Text = "Aguarde... Gerando Registro 9990"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|9990|")
            ' Counts this 9990 line into lTotalBloco9 before it is reported, and GeraRegistro9999
            ' later reads the updated value.
            lTotalBloco9 += 1
            ' Reports one more than the updated count. For example, a value of 70 becomes 71 and
            ' the line reads |9990|72|.
            lLinha.Append(lTotalBloco9 + 1)
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro9990 Erro ao gerar registro 9990.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' The label update sits outside the Try, so an error there reaches the caller instead of being
    ''' logged.
    ''' </summary>
    Private Sub GeraRegistro9999()
        lblMensagem.Text = "Aguarde... Gerando Registro 9999"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|9999|")
            ' The eight block totals are summed, and lTotalBloco9 already includes the 9990 line
            ' because GeraRegistro9990 ran first.
            Dim lTotal As Integer = lTotalBloco0 + lTotalBlocoA + lTotalBlocoC + lTotalBlocoD + lTotalBlocoF + lTotalBlocoM + lTotalBloco1 + lTotalBloco9
            ' Adds one to the sum without changing any counter. For example, block totals summing
            ' to 500 produce |9999|501|.
            lLinha.Append(lTotal + 1)
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            ' Sets the same error flag as the other writers so the caller can tell the file is
            ' incomplete.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro9990 Erro ao gerar registro 9990.", Err.Description, "")
        End Try
    End Sub

End Class
