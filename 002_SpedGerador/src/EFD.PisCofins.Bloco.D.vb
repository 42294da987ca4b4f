' Writes the block D records (D190, D500, D590, D990) of a pipe-delimited tax file, one line each,
' to the shared writer lArquivoGravacao. GeraRegistroD500 walks the preloaded lDvNotaFiscalEnergia
' view and, after each note line, calls GeraRegistroD590 to write that note's per-type summaries
' queried from MovimentoNotaFiscalCabecalho; GeraRegistroD190 builds a similar single summary from
' the same table. Each method reuses the class-wide builders lSbSQL and lLinha, increments
' lTotalBlocoD plus its own record counter, and on an exception sets lErroGerarArquivo and logs
' instead of rethrowing. GeraRegistroD990 has to run after all other block D lines, because it
' writes the running lTotalBlocoD as the block's line count. The D190 and D590 methods also add
' ICMS ST values into tally arrays indexed by lIndiceUfLocal or 0.
Imports System.Text
Imports System.IO

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Progress label that each method sets before its work starts.
    ''' </summary>
    Friend WithEvents lblMensagem As System.Windows.Forms.Label

    ''' <summary>
    ''' Set to True by every Catch here and never reset in these methods, so once a record fails the
    ''' flag stays set for the caller to check.
    ''' </summary>
    Dim lErroGerarArquivo As Boolean
    ''' <summary>
    ''' Each method writes its finished line with WriteLine, so the writer must be open before any
    ''' of them runs.
    ''' </summary>
    Dim lArquivoGravacao As StreamWriter

    ''' <summary>
    ''' Notes for D500, read by column name; it must be filled before GeraRegistroD500 runs, and
    ''' that method disposes it at the end.
    ''' </summary>
    Dim lDvNotaFiscalEnergia As DataView

    ''' <summary>
    ''' Sums the header values of one note, matched on date, model, series, number and participant,
    ''' and writes them as a D190 line with a fixed code.
    ''' </summary>
    Private Sub GeraRegistroD190(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)

        ' The Int16 index limits the loop to 32767 rows; the aggregate query here returns a single
        ' row anyway.
        Dim lIndice As Int16
        Dim lDvValores As New DataView
        Dim lcodigoItem As String = ""

        lblMensagem.Text = "Aguarde... Gerando Registro D190 (" & Format(pData, "dd/MM/yyyy") & ")"
        ' Lets pending UI messages run so the new label text is painted while the query works.
        Application.DoEvents()

        Try

            ' lSbSQL is shared across methods; clearing it drops the previous query, and the Catch
            ' logs whatever it holds at the moment of failure.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT ")
            ' VL_OPR adds the discount back onto the total, e.g. a total of 90.00 with a 10.00
            ' discount gives 100.00.
            lSbSQL.Append("SUM([Valor Total] + [Valor Desconto]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor BC ICMS ST]) AS VL_BC_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor ICMS ST]) AS VL_ICMS_ST, ")
            ' SUM(0) yields a constant zero column, so the reduction field is read and formatted
            ' like the other values.
            lSbSQL.Append("SUM(0) AS VL_RED_BC, ")
            lSbSQL.Append("SUM([Valor IPI]) AS VL_IPI")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' When the current company is 77, rows of company 78 are summed in as well.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            ' The key values go through gFuncoesDiversas Prepara helpers with bdEnumAzure before
            ' being concatenated into the SQL text; the participant code is numeric and appended
            ' as is.
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            ' Canceled notes are left out of every sum.
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))

            ' With no GROUP BY, the sums come back as one summary row for all matching notes.
            lDvValores = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView
            If lDvValores.Count > 0 Then
                For lIndice = 0 To lDvValores.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|D190|")
                    ' Line layout is |D190|000|code||VL_OPR|VL_BC_ICMS|VL_ICMS|VL_RED_BC||, where
                    ' the double pipes hold empty fields.
                    lLinha.Append("000")
                    lLinha.Append("|")

                    ' With the code fixed at 1353, the first digit is 1 and the code is outside
                    ' the return list, so of the tallies below only lVlOutCredST(lIndiceUfLocal)
                    ' receives the ST value.
                    lcodigoItem = "1353"

                    lLinha.Append(lcodigoItem)
                    lLinha.Append("|")
                    lLinha.Append("|")
                    ' The pattern gives two decimals with no thousands grouping, e.g. 1234.5
                    ' becomes 1234.50; the decimal mark follows the current culture.
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_OPR"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_RED_BC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|")

                    '----- total de devolucao
                    If lcodigoItem = "1410" Or lcodigoItem = "1411" Or lcodigoItem = "1414" Or lcodigoItem = "1415" Or lcodigoItem = "1600" Or lcodigoItem = "1661" Or lcodigoItem = "1662" Then
                        ' Codes starting with 1 add to index lIndiceUfLocal and codes starting
                        ' with 2 add to index 0; every tally below uses the same split.
                        lVlDevolST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    If lcodigoItem = "2410" Or lcodigoItem = "2411" Or lcodigoItem = "2414" Or lcodigoItem = "2415" Or lcodigoItem = "2660" Or lcodigoItem = "2661" Or lcodigoItem = "2662" Then
                        lVlDevolST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    '----- outros credito
                    If Mid(lcodigoItem, 1, 1) = "1" Then
                        If lcodigoItem <> "1410" And lcodigoItem <> "1411" And lcodigoItem <> "1414" And lcodigoItem <> "1415" And lcodigoItem <> "1600" And lcodigoItem <> "1661" And lcodigoItem <> "1662" Then
                            lVlOutCredST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                        End If
                    ElseIf Mid(lcodigoItem, 1, 1) = "2" Then
                        If lcodigoItem <> "2410" And lcodigoItem <> "2411" And lcodigoItem <> "2414" And lcodigoItem <> "2415" And lcodigoItem <> "2660" And lcodigoItem <> "2661" And lcodigoItem <> "2662" Then
                            lVlOutCredST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                        End If
                    End If

                    '----- ressarcimento
                    If lcodigoItem = "1603" Then
                        lVlRessarcST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    ElseIf lcodigoItem = "2603" Then
                        lVlRessarcST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    '----- retencao de ICMS ST
                    If Mid(lcodigoItem, 1, 1) = "5" Then
                        lVlRetencaoST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    ElseIf Mid(lcodigoItem, 1, 1) = "6" Then
                        lVlRetencaoST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    ' The counters rise only after WriteLine succeeds, so a failed line is not
                    ' counted.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoD += 1
                    lTotalD190 += 1

                Next
            End If
            ' Reached only when no exception occurs.
            lDvValores.Dispose()
        Catch ex As Exception
            ' Errors are recorded rather than rethrown, so later records are still attempted and
            ' the caller must check lErroGerarArquivo.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD190 Erro ao gerar registro D190.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one D500 line per row of lDvNotaFiscalEnergia, each followed at once by its D590
    ''' lines, so every note's summaries sit directly under it.
    ''' </summary>
    Private Sub GeraRegistroD500(ByVal pData As Date)

        Dim lIndice As Int16

        lblMensagem.Text = "Aguarde... Gerando Registro D500 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            If lDvNotaFiscalEnergia.Count > 0 Then
                For lIndice = 0 To lDvNotaFiscalEnergia.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|D500|")
                    ' Layout is
                    ' |D500|0|1|participant|model|00|series||number|emission|emission|total||products|
                    ' followed by nine empty fields, the consumption code and a closing pipe.
                    lLinha.Append("0")
                    lLinha.Append("|")
                    lLinha.Append("1")
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia.Item(lIndice)("Codigo do Participante"))
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia.Item(lIndice)("Codigo do Modelo"))
                    lLinha.Append("|")
                    lLinha.Append("00")
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia.Item(lIndice)("Serie"))
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia.Item(lIndice)("Numero"))
                    lLinha.Append("|")
                    ' The emission date fills both date fields, formatted ddMMyyyy with no
                    ' separators.
                    lLinha.Append(Format(lDvNotaFiscalEnergia.Item(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalEnergia.Item(lIndice)("Data da Emissao"), "ddMMyyyy"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalEnergia.Item(lIndice)("Valor Total"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvNotaFiscalEnergia.Item(lIndice)("Valor Produtos"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append("|")
                    lLinha.Append(lDvNotaFiscalEnergia.Item(lIndice)("Codigo de Consumo"))
                    lLinha.Append("|")
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoD += 1
                    lTotalD500 += 1

                    ' Passes this row's own keys, so D590 re-queries exactly this note; since D590
                    ' rebuilds lSbSQL, the SQL logged by D500's Catch is the last D590 query.
                    GeraRegistroD590(lDvNotaFiscalEnergia.Item(lIndice)("Data da Emissao"), lDvNotaFiscalEnergia.Item(lIndice)("Codigo do Modelo"), lDvNotaFiscalEnergia.Item(lIndice)("Serie"), lDvNotaFiscalEnergia.Item(lIndice)("Numero"), lDvNotaFiscalEnergia.Item(lIndice)("Codigo do Participante"))

                Next
            End If
            ' The shared view is disposed after its last row, so it has to be loaded again before
            ' another D500 pass.
            lDvNotaFiscalEnergia.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD500 Erro ao gerar registro D500.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the D190 query grouped by [Agua Energia Gas Telefone], giving one D590 line per service
    ''' type of the note, each with its own code.
    ''' </summary>
    Private Sub GeraRegistroD590(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)

        Dim lIndice As Int16
        Dim lDvValores As New DataView
        Dim lcodigoItem As String = ""

        lblMensagem.Text = "Aguarde... Gerando Registro D590 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Agua Energia Gas Telefone], ")
            lSbSQL.Append("SUM([Valor Total] + [Valor Desconto]) AS VL_OPR, ")
            lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
            lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
            lSbSQL.Append("SUM([Valor BC ICMS ST]) AS VL_BC_ICMS_ST, ")
            lSbSQL.Append("SUM([Valor ICMS ST]) AS VL_ICMS_ST, ")
            lSbSQL.Append("SUM(0) AS VL_RED_BC, ")
            lSbSQL.Append("SUM([Valor IPI]) AS VL_IPI")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Lines come out in type order, e.g. A before E before T.
            lSbSQL.Append(" GROUP BY [Agua Energia Gas Telefone]")
            lSbSQL.Append(" ORDER BY [Agua Energia Gas Telefone]")

            lDvValores = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView
            ' A note with no matching rows gets no D590 line and adds nothing to the tallies.
            If lDvValores.Count > 0 Then
                For lIndice = 0 To lDvValores.Count - 1

                    lLinha.Clear()
                    lLinha.Append("|D590|")
                    lLinha.Append("000")
                    lLinha.Append("|")

                    ' A type other than A, E or T gets an empty code and adds to no tally.
                    lcodigoItem = ""
                    If lDvValores.Item(lIndice)("Agua Energia Gas Telefone") = "A" Then
                        lcodigoItem = "1949"
                    ElseIf lDvValores.Item(lIndice)("Agua Energia Gas Telefone") = "E" Then
                        lcodigoItem = "1253"
                    ElseIf lDvValores.Item(lIndice)("Agua Energia Gas Telefone") = "T" Then
                        lcodigoItem = "1303"
                    End If

                    lLinha.Append(lcodigoItem)
                    lLinha.Append("|")
                    lLinha.Append("|")
                    ' Unlike D190, this line also carries the ST base and value:
                    ' |D590|000|code||VL_OPR|VL_BC_ICMS|VL_ICMS|VL_BC_ICMS_ST|VL_ICMS_ST|VL_RED_BC||.
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_OPR"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_BC_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_ICMS"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_BC_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_ICMS_ST"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append(Format(lDvValores.Item(lIndice)("VL_RED_BC"), "#########0.00"))
                    lLinha.Append("|")
                    lLinha.Append("|")

                    '----- total de devolucao
                    If lcodigoItem = "1410" Or lcodigoItem = "1411" Or lcodigoItem = "1414" Or lcodigoItem = "1415" Or lcodigoItem = "1600" Or lcodigoItem = "1661" Or lcodigoItem = "1662" Then
                        lVlDevolST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    If lcodigoItem = "2410" Or lcodigoItem = "2411" Or lcodigoItem = "2414" Or lcodigoItem = "2415" Or lcodigoItem = "2660" Or lcodigoItem = "2661" Or lcodigoItem = "2662" Then
                        lVlDevolST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    '----- outros credito
                    If Mid(lcodigoItem, 1, 1) = "1" Then
                        If lcodigoItem <> "1410" And lcodigoItem <> "1411" And lcodigoItem <> "1414" And lcodigoItem <> "1415" And lcodigoItem <> "1600" And lcodigoItem <> "1661" And lcodigoItem <> "1662" Then
                            lVlOutCredST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                        End If
                    ElseIf Mid(lcodigoItem, 1, 1) = "2" Then
                        If lcodigoItem <> "2410" And lcodigoItem <> "2411" And lcodigoItem <> "2414" And lcodigoItem <> "2415" And lcodigoItem <> "2660" And lcodigoItem <> "2661" And lcodigoItem <> "2662" Then
                            lVlOutCredST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                        End If
                    End If

                    '----- ressarcimento
                    If lcodigoItem = "1603" Then
                        lVlRessarcST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    ElseIf lcodigoItem = "2603" Then
                        lVlRessarcST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    '----- retencao de ICMS ST
                    If Mid(lcodigoItem, 1, 1) = "5" Then
                        lVlRetencaoST(lIndiceUfLocal) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    ElseIf Mid(lcodigoItem, 1, 1) = "6" Then
                        lVlRetencaoST(0) += lDvValores.Item(lIndice)("VL_ICMS_ST")
                    End If

                    ' Each D590 line is counted in the block total that D990 later writes.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBlocoD += 1
                    lTotalD590 += 1

                Next
            End If
            lDvValores.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD590 Erro ao gerar registro D590.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Closes block D with its line count and must be the last block D record written.
    ''' </summary>
    Private Sub GeraRegistroD990()
        lblMensagem.Text = "Aguarde... Gerando Registro D990"
        Application.DoEvents()
        Try
            lLinha.Clear()
            lLinha.Append("|D990|")
            ' Incremented before being appended so the count includes this D990 line, e.g. 12
            ' earlier block D lines give |D990|13|.
            lTotalBlocoD += 1
            lLinha.Append(lTotalBlocoD)
            lTotalD990 += 1
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            ' No SQL is built here, so the log gets an empty context.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroD990 Erro ao gerar registro D990.", Err.Description, "")
        End Try
    End Sub

End Class
