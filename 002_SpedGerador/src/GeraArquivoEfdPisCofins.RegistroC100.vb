' Writes the C100 document-header lines of the EFD PIS/COFINS file for one company and one day,
' reading note headers from MovimentoNotaFiscalHeader data through gConexaoAzure and writing each
' line to the form-level lArquivoGravacao. For each header row it asks NFeSaidaPorCupom and
' lMovimentoNotaFiscalItem whether and how the note is reported, builds the pipe-delimited line in
' the shared lLinha buffer, and then calls GeraRegistroC170 so that the item lines follow their
' own header in the file. The form-level counters lTotalBlocoC and lTotalC100 rise once per line
' written. Any failure sets lErroGerarArquivo and logs the query text instead of raising.
Imports BrabeRio
Imports System.Text
Imports System.IO

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles only the notes whose entry or exit date equals pData, so a caller covering a period
    ''' has to call it once per day, and the lines come out in date then number order.
    ''' </summary>
    Private Sub GeraRegistroC100(ByVal pEmpresa As Int16, ByVal pData As Date)

        Dim lCont As Int16
        Dim lDataView1 As DataView = New DataView()
        Dim lPercentualCFOPs As Decimal
        lPercentualCFOPs = 0

        ' Each CFOP is passed through PreparaTexto and the two are joined with a comma, giving the
        ' same list form the IN clause of the query uses; this list is handed to TotalCFOPs below.
        Dim lCFOPsNaoGerarC170 As String = gFuncoesDiversas.PreparaTexto("1949", gFuncoesDiversas.bdEnumAzure) & ", " & gFuncoesDiversas.PreparaTexto("2949", gFuncoesDiversas.bdEnumAzure)
        Dim lCFOPsCalculoPercentual As String = gFuncoesDiversas.PreparaTexto("1556", gFuncoesDiversas.bdEnumAzure) & ", " & gFuncoesDiversas.PreparaTexto("2556", gFuncoesDiversas.bdEnumAzure)
        Dim lValorCFOPs As Decimal
        lValorCFOPs = 0
        Dim lTotalDescontoCabecalho As Decimal
        lTotalDescontoCabecalho = 0
        Dim lNFeCupom As Boolean
        lNFeCupom = False

        ' DoEvents lets the label repaint while the loop runs on the UI thread; the same is done
        ' per row with a counter.
        lblMensagem.Text = "Aguarde... Gerando Registro C100 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Empresa, Entrada, Saida, [Emissao Propria], [Codigo do Participante], [Codigo do Modelo], [Codigo da Situacao], ")
            lSbSQL.Append("Serie, Numero, [Chave da NFe], [Data da Emissao], [Data da Entrada ou Saida], [Valor Total], ")
            lSbSQL.Append("[Forma de Pagamento], [Valor Desconto], [Valor Abatimento Nao Tributado], [Valor Produtos], ")
            lSbSQL.Append("[Tipo de Frete], [Valor Frete], [Valor Seguro], [Valor Outras Despesas], [Valor BC ICMS], ")
            lSbSQL.Append("[Valor ICMS], [Valor BC ICMS ST], [Valor ICMS ST], [Valor IPI], [Valor PIS], [Valor COFINS], ")
            lSbSQL.Append("[Valor PIS ST], [Valor COFINS ST], Combustivel, Cancelada, Inutilizada")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' When gEmpresaAzure is 77, rows of company 78 are read as well as those of pEmpresa.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            End If
            lSbSQL.Append("   AND [Data da Entrada ou Saida] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            ' Only model codes 01, 1B, 04 and 55 are read, so other document models never produce
            ' a C100 line here.
            lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("01", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("1B", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("04", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("55", gFuncoesDiversas.bdEnumAzure) & " )")
            ' When the company flag EntradaCombustivelSpedContribuicao is False, incoming notes
            ' marked Combustivel are dropped by the query.
            If lEmpresa.EntradaCombustivelSpedContribuicao = False Then
                lSbSQL.Append("   AND NOT ( Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("             AND Combustivel = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure) & " )")
            End If
            ' Incoming notes of own issue are always excluded, whatever the company.
            lSbSQL.Append("   AND NOT ( Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("             AND [Emissao Propria] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("           )")
            ' For pEmpresa 99 every incoming note is excluded, so only outgoing notes remain.
            If pEmpresa = 99 Then
                lSbSQL.Append("   AND NOT Entrada = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            End If
            lSbSQL.Append(" ORDER BY [Data da Entrada ou Saida], Numero")
            ' MontaDS returns a DataSet and only its first table's default view is walked; an
            ' empty result writes nothing and leaves the counters unchanged.
            lDataView1 = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            If lDataView1.Count > 0 Then
                For lCont = 0 To lDataView1.Count - 1

                    ' The note is identified by model, series, number and participant together
                    ' with the company and the day; this first result only decides the skip below.
                    lNFeCupom = NFeSaidaPorCupom(pEmpresa, _
                    pData, _
                    lDataView1.Item(lCont).Item("Codigo do Modelo"), _
                    lDataView1.Item(lCont).Item("Serie"), _
                    lDataView1.Item(lCont).Item("Numero"), _
                    lDataView1.Item(lCont).Item("Codigo do Participante"))

                    ' For gEmpresaAzure 33 or 38 a note for which NFeSaidaPorCupom is True is left
                    ' out entirely, with no C100 and no C170 lines.
                    If ((gFuncoesDiversas.gEmpresaAzure = 33) Or (gFuncoesDiversas.gEmpresaAzure = 38)) And lNFeCupom = True Then
                        Continue For
                    End If

                    lblMensagem.Text = "Aguarde... Gerando Registro C100 (" & Format(pData, "dd/MM/yyyy") & ") " & lCont + 1 & "/" & lDataView1.Count
                    Application.DoEvents()

                    ' The header total is compared with what TotalCFOPs returns for the CFOP list
                    ' above; for example a total of 100.00 against 100.00 skips the note, while
                    ' 100.00 against 40.00 writes it.
                    lValorCFOPs = lMovimentoNotaFiscalItem.TotalCFOPs(pEmpresa, _
                    pData, _
                    lDataView1.Item(lCont).Item("Codigo do Modelo"), _
                    lDataView1.Item(lCont).Item("Serie"), _
                    lDataView1.Item(lCont).Item("Numero"), _
                    lDataView1.Item(lCont).Item("Codigo do Participante"), _
                    lCFOPsNaoGerarC170)

                    ' The flag is cleared so that, for companies other than 33 and 38, only the
                    ' second check further down decides whether values are zeroed.
                    lNFeCupom = False

                    If lDataView1.Item(lCont).Item("Valor Total") > lValorCFOPs Then

                        ' lLinha is a shared buffer, so it is cleared before each note is built.
                        lLinha.Clear()

                        ' For gEmpresaAzure 83 only the six listed participant codes are written;
                        ' for every other company any participant passes.
                        If (gFuncoesDiversas.gEmpresaAzure <> 83) Or ((gFuncoesDiversas.gEmpresaAzure = 83) And _
                           ((lDataView1.Item(lCont).Item("Codigo do Participante") = 10003) Or _
                            (lDataView1.Item(lCont).Item("Codigo do Participante") = 100003) Or _
                            (lDataView1.Item(lCont).Item("Codigo do Participante") = 10048) Or _
                            (lDataView1.Item(lCont).Item("Codigo do Participante") = 100089) Or _
                            (lDataView1.Item(lCont).Item("Codigo do Participante") = 10089) Or _
                            (lDataView1.Item(lCont).Item("Codigo do Participante") = 100092))) Then

                            lLinha.Append("|C100|")

                            ' A True Entrada flag writes 0 and anything else 1; the own-issue flag
                            ' below follows the same 0/1 rule.
                            If lDataView1.Item(lCont).Item("Entrada") Then
                                lLinha.Append("0")
                            Else
                                lLinha.Append("1")
                            End If
                            lLinha.Append("|")

                            If lDataView1.Item(lCont).Item("Emissao Propria") Then
                                lLinha.Append("0")
                            Else
                                lLinha.Append("1")
                            End If
                            lLinha.Append("|")

                            ' The participant code is left empty for cancelled or unused-number
                            ' notes, keeping only the separator.
                            If (Not lDataView1.Item(lCont).Item("Cancelada")) And _
                               (Not lDataView1.Item(lCont).Item("Inutilizada")) Then

                                lLinha.Append(lDataView1.Item(lCont).Item("Codigo do Participante"))
                            End If
                            lLinha.Append("|")

                            lLinha.Append(lDataView1.Item(lCont).Item("Codigo do Modelo"))
                            lLinha.Append("|")

                            ' Cancelada is tested first, so a row marked both cancelled and unused
                            ' is written with 02; otherwise 05 for unused and 00 for a regular
                            ' note.
                            If lDataView1.Item(lCont).Item("Cancelada") Then

                                lLinha.Append("02")

                            ElseIf lDataView1.Item(lCont).Item("Inutilizada") Then

                                lLinha.Append("05")

                            Else

                                lLinha.Append("00")

                            End If
                            lLinha.Append("|")

                            lLinha.Append(lDataView1.Item(lCont).Item("Serie"))
                            lLinha.Append("|")

                            lLinha.Append(lDataView1.Item(lCont).Item("Numero"))
                            lLinha.Append("|")

                            lLinha.Append(lDataView1.Item(lCont).Item("Chave da NFe"))
                            lLinha.Append("|")

                            ' Cancelled and unused notes get the twenty remaining fields empty:
                            ' these twenty separators match the twenty value and date fields
                            ' written in the other branch, and no C170 lines follow for them.
                            If lDataView1.Item(lCont).Item("Cancelada") _
                            Or lDataView1.Item(lCont).Item("Inutilizada") Then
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

                                ' The line is written as soon as it is complete, so a later
                                ' failure in the loop still leaves earlier lines in the file.
                                lArquivoGravacao.WriteLine(lLinha.ToString)

                                lTotalBlocoC += 1
                                lTotalC100 += 1
                            Else
                                ' Dates use ddMMyyyy with no separators, for example 5 March 2024
                                ' becomes 05032024.
                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Data da Emissao"), "ddMMyyyy"))
                                lLinha.Append("|")

                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Data da Entrada ou Saida"), "ddMMyyyy"))
                                lLinha.Append("|")

                                lPercentualCFOPs = lMovimentoNotaFiscalItem.PercentualCFOPs(pEmpresa, _
                                pData, _
                                lDataView1.Item(lCont).Item("Codigo do Modelo"), _
                                lDataView1.Item(lCont).Item("Serie"), _
                                lDataView1.Item(lCont).Item("Numero"), _
                                lDataView1.Item(lCont).Item("Codigo do Participante"), _
                                lCFOPsCalculoPercentual)

                                ' Only outgoing model-55 notes are checked against cupons here;
                                ' for all other notes the flag stays False and every value is
                                ' written from the row.
                                If (lDataView1.Item(lCont).Item("Saida") = True) And (lDataView1.Item(lCont).Item("Codigo do Modelo") = "55") Then
                                    lNFeCupom = NFeSaidaPorCupom(pEmpresa, _
                                    pData, _
                                    lDataView1.Item(lCont).Item("Codigo do Modelo"), _
                                    lDataView1.Item(lCont).Item("Serie"), _
                                    lDataView1.Item(lCont).Item("Numero"), _
                                    lDataView1.Item(lCont).Item("Codigo do Participante"))
                                End If

                                ' When the note is tied to a cupom the document value is the
                                ' literal 0,00; otherwise total plus discount plus freight, for
                                ' example 100.00 + 10.00 + 5.00 gives 115.00.
                                If lNFeCupom = True Then
                                    lLinha.Append("0,00")
                                Else
                                    lLinha.Append(Format( _
                                    lDataView1.Item(lCont).Item("Valor Total") + _
                                    lDataView1.Item(lCont).Item("Valor Desconto") + _
                                    lDataView1.Item(lCont).Item("Valor Frete"), _
                                    "#########0.00")) 'a base de cálculo do pis e cofins deve deduzir o valor do desconto. O valor do desconto será adicionado e deduzido da BC gerando assim a dedução da mesma
                                End If
                                lLinha.Append("|")

                                ' The payment form is copied from the row unchanged.
                                lLinha.Append(lDataView1.Item(lCont).Item("Forma de Pagamento"))
                                lLinha.Append("|")

                                If lNFeCupom = True Then
                                    lLinha.Append("0,00")
                                Else
                                    ' A zero or negative discount is written as 0,00 rather than
                                    ' formatted from the row.
                                    If lDataView1.Item(lCont).Item("Valor Desconto") > 0 Then
                                        lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Desconto"), "#########0.00"))
                                    Else
                                        lLinha.Append("0,00")
                                    End If
                                End If
                                lLinha.Append("|")

                                ' The non-taxed abatement is always formatted from the row, even
                                ' for cupom-linked notes.
                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Abatimento Nao Tributado"), "#########0.00"))
                                lLinha.Append("|")

                                ' For companies 33 and 38 the goods value is the plain product
                                ' value; for others a positive other-expenses amount is added to
                                ' it, for example 80.00 + 5.00 gives 85.00.
                                If (gFuncoesDiversas.gEmpresaAzure = 33) Or (gFuncoesDiversas.gEmpresaAzure = 38) Then
                                    lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Produtos"), "#########0.00"))
                                Else
                                    If lNFeCupom = True Then
                                        lLinha.Append("0,00")
                                    Else
                                        If lDataView1.Item(lCont).Item("Valor Outras Despesas") > 0 Then
                                            lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Produtos") + lDataView1.Item(lCont).Item("Valor Outras Despesas"), "#########0.00"))
                                        Else
                                            lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Produtos"), "#########0.00"))
                                        End If
                                    End If
                                End If
                                lLinha.Append("|")

                                ' The freight type is copied from the row unchanged.
                                lLinha.Append(lDataView1.Item(lCont).Item("Tipo de Frete"))
                                lLinha.Append("|")

                                ' Freight and insurance are zeroed only for cupom-linked notes and
                                ' otherwise written as stored.
                                If lNFeCupom = True Then
                                    lLinha.Append("0,00")
                                Else
                                    lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Frete"), "#########0.00"))
                                End If
                                lLinha.Append("|")

                                If lNFeCupom = True Then
                                    lLinha.Append("0,00")
                                Else
                                    lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Seguro"), "#########0.00"))
                                End If
                                lLinha.Append("|")

                                If lNFeCupom = True Then
                                    lLinha.Append("0,00")
                                Else
                                    ' Except for companies 33 and 38, a positive amount was already
                                    ' added to goods above, so writing it here would count it twice.
                                    ' Otherwise the amount is written as it is.
                                    If lDataView1.Item(lCont).Item("Valor Outras Despesas") > 0 And _
                                       Not ((gFuncoesDiversas.gEmpresaAzure = 33) Or (gFuncoesDiversas.gEmpresaAzure = 38)) Then
                                        lLinha.Append("0,00")
                                    Else
                                        lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor Outras Despesas"), "#########0.00"))
                                    End If
                                End If
                                lLinha.Append("|")

                                ' The ICMS, ICMS ST and IPI bases and values are never zeroed, not
                                ' even for cupom-linked notes.
                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor BC ICMS"), "#########0.00"))
                                lLinha.Append("|")

                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor ICMS"), "#########0.00"))
                                lLinha.Append("|")

                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor BC ICMS ST"), "#########0.00"))
                                lLinha.Append("|")

                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor ICMS ST"), "#########0.00"))
                                lLinha.Append("|")

                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor IPI"), "#########0.00"))
                                lLinha.Append("|")

                                ' For companies 33 and 38 PIS and COFINS are always written from
                                ' the row; for others they are zeroed when the note is tied to a
                                ' cupom.
                                If (gFuncoesDiversas.gEmpresaAzure = 33) Or (gFuncoesDiversas.gEmpresaAzure = 38) Then
                                    lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor PIS"), "#########0.00"))
                                Else
                                    If lNFeCupom = True Then
                                        lLinha.Append("0,00")
                                    Else
                                        lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor PIS"), "#########0.00"))
                                    End If
                                End If
                                lLinha.Append("|")

                                If (gFuncoesDiversas.gEmpresaAzure = 33) Or (gFuncoesDiversas.gEmpresaAzure = 38) Then
                                    lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor COFINS"), "#########0.00"))
                                Else
                                    If lNFeCupom = True Then
                                        lLinha.Append("0,00")
                                    Else
                                        lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor COFINS"), "#########0.00"))
                                    End If
                                End If
                                lLinha.Append("|")

                                ' PIS ST and COFINS ST are always written as stored.
                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor PIS ST"), "#########0.00"))
                                lLinha.Append("|")

                                lLinha.Append(Format(lDataView1.Item(lCont).Item("Valor COFINS ST"), "#########0.00"))
                                lLinha.Append("|")

                                ' The C100 line has to be written before GeraRegistroC170 runs, so
                                ' that the item lines come after their header in the file.
                                lArquivoGravacao.WriteLine(lLinha.ToString)

                                ' The block and C100 counters are raised once per written line, in
                                ' both the cancelled branch and the regular branch.
                                lTotalBlocoC += 1
                                lTotalC100 += 1

                                ' The same key fields are passed on, along with the fuel and
                                ' own-issue flags, so the item lines match this header.
                                GeraRegistroC170(pEmpresa, _
                                pData, _
                                lDataView1.Item(lCont).Item("Codigo do Modelo"), _
                                lDataView1.Item(lCont).Item("Serie"), _
                                lDataView1.Item(lCont).Item("Numero"), _
                                lDataView1.Item(lCont).Item("Codigo do Participante"), _
                                lDataView1.Item(lCont).Item("Combustivel"), _
                                lDataView1.Item(lCont).Item("Emissao Propria"))

                            End If
                        End If

                    End If
                Next
            End If
            lDataView1.Dispose()

        Catch ex As Exception
            ' Any exception ends the whole loop at the failing row; the routine sets the
            ' form-level error flag and logs Err.Description with the query text, and nothing is
            ' rethrown.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC100 Erro ao gerar registro C100.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

End Class
