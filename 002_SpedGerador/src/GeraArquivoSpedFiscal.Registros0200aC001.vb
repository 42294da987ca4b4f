' Writes the Block 0 product, note-information and closing lines of a SPED Fiscal text file, opens
' Block C and drives the day-by-day generation of its records. Each generator builds one
' pipe-delimited line in the shared StringBuilder lLinha and writes it to lArquivoGravacao. It
' then increments both the block counter and the counter for its own record type. GeraRegistro0990
' must run after every other Block 0 line, because it writes lTotalBloco0 as the block's line
' count. Failures do not throw: they set lErroGerarArquivo and log the error, so generation
' carries on with the next record.
Imports BrabeRio

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    ''produto arquivo 0200 (Bloco 0)
    Private Sub GeraRegistro0200()

        ' Int32 holds the index, so product lists above 32767 rows are read whole.
        Dim liProduto As Int32
        Dim lDsProduto As New DataView

        'Definir Mensagem
        lblMensagem.Text = "Aguarde... Gerando Registro 0200"
        ' Lets the form repaint the progress label before the blocking database query starts.
        Application.DoEvents()

        Try

            'Montagem da Instrução Select para Obter os Produtos
            lSbSQL.Clear()
            ' Tipo de Combustivel is read here only so it can be passed on to GeraRegistro0206.
            lSbSQL.Append("SELECT Codigo, Nome, [Codigo de Barra], Unidade, [Tipo de Produto], [Codigo NCM], ")
            lSbSQL.Append("[Codigo do Genero], [Percentual da Aliquota], [Codigo do Servico], [Tipo de Combustivel], [Codigo do Grupo], [Codigo ANP]")
            lSbSQL.Append(" FROM Produto")
            ' For company 77 the filter takes its products with Codigo up to 3000 or above 6204,
            ' plus every product of company 78; any other company takes only its own rows.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then ' Senha Modificada
                lSbSQL.Append(" WHERE ( Empresa = 77 AND Codigo <= 3000 OR Empresa = 77 AND Codigo > 6204)")
                lSbSQL.Append("    OR (Empresa = 78 )") 'Senha Nova
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If

            'Carregar DataView Local para que possa ser filtrado
            lDsProduto = gConexaoAzure.MontaDS(lSbSQL.ToString(), "Produto").Tables(0).DefaultView

            'Executar Select
            If lDsProduto.Count > 0 Then

                'Fazer for com cada "CodigoProduto"
                For liProduto = 0 To (lDsProduto.Count - 1)

                    'Verificar se o produto entrou em movimento
                    If lListaProduto.Find(Function(p) p = lDsProduto.Item(liProduto).Item("Codigo")) <> 0 Then
                        ' A line is built only for products whose Codigo is found in
                        ' lListaProduto, so unused catalogue rows produce no 0200.
                        lLinha.Clear()
                        lLinha.Append("|0200|")
                        lLinha.Append(lDsProduto.Item(liProduto).Item("Codigo"))
                        lLinha.Append("|")
                        lLinha.Append(lDsProduto.Item(liProduto).Item("Nome").ToString.Trim)
                        lLinha.Append("|")
                        lLinha.Append(lDsProduto.Item(liProduto).Item("Codigo de Barra"))
                        ' The extra pipe leaves an empty field between the barcode and the unit.
                        lLinha.Append("|")
                        lLinha.Append("|")
                        lLinha.Append(lDsProduto.Item(liProduto).Item("Unidade").ToString.Trim)
                        lLinha.Append("|")
                        ' Pads the product type to two characters: a trimmed value of "4" is
                        ' written as "04". The padding test uses the trimmed value, but the
                        ' untrimmed value is what gets appended.
                        If lDsProduto.Item(liProduto).Item("Tipo de Produto").ToString.Trim.Length < 2 Then lLinha.Append("0")
                        lLinha.Append(lDsProduto.Item(liProduto).Item("Tipo de Produto"))
                        lLinha.Append("|")
                        lLinha.Append(lDsProduto.Item(liProduto).Item("Codigo NCM"))
                        lLinha.Append("|")
                        'Codigo especificador deixar em branco.
                        lLinha.Append("|")
                        ' Together with the pipe above, this writes two empty fields after the NCM
                        ' code.
                        lLinha.Append("|")
                        'Alterar porque dava erro de campos deltermino omitido.
                        If lDsProduto.Item(liProduto).Item("Codigo do Genero") > 0 Then
                            ' Genre codes 9 and 4, like zero, leave the field empty. For example,
                            ' genre 22 gives "22|" while genre 9 gives "|".
                            If lDsProduto.Item(liProduto).Item("Codigo do Genero") = 9 Or lDsProduto.Item(liProduto).Item("Codigo do Genero") = 4 Then
                                lLinha.Append("")
                            Else
                                lLinha.Append(lDsProduto.Item(liProduto).Item("Codigo do Genero"))
                            End If
                        End If
                        lLinha.Append("|")
                        If lDsProduto.Item(liProduto).Item("Codigo do Servico") > 0 Then
                            lLinha.Append(lDsProduto.Item(liProduto).Item("Codigo do Servico"))
                        End If
                        lLinha.Append("|")
                        ' Format follows the current culture's decimal separator, so 7.5 becomes
                        ' "7,50" under pt-BR. A zero rate leaves the field empty.
                        If lDsProduto.Item(liProduto).Item("Percentual da Aliquota") > 0 Then
                            lLinha.Append(Format(lDsProduto.Item(liProduto).Item("Percentual da Aliquota"), "####0.00"))
                        End If
                        lLinha.Append("|")

                        'Gravar Linha
                        lArquivoGravacao.WriteLine(lLinha.ToString)

                        'Total de Registros
                        lTotalBloco0 += 1
                        ' These counters feed the 0990 total, so every written line must be
                        ' counted exactly once.
                        lTotal0200 += 1

                        'Gerar registro 0206
                        If lDsProduto.Item(liProduto).Item("Codigo ANP").ToString.Length > 0 Then
                            GeraRegistro0206(lDsProduto.Item(liProduto).Item("Tipo de Combustivel"), lDsProduto.Item(liProduto).Item("Codigo ANP"))
                        End If

                    End If
                Next
            End If

            'Liberar Memoria - Dataviw
            lDsProduto.Dispose()


        Catch ex As Exception
            ' Lines already written before the failure stay in the file; only the flag tells the
            ' caller that the output is incomplete.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0200 Erro ao gerar registro 0200.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        Finally
        End Try

    End Sub

    Private Sub GeraRegistro0206(ByVal pTipoCombustivel As String, ByVal pCodigoANP As String)


        Try
            ' Clearing the shared lLinha is harmless here only because GeraRegistro0200 has
            ' already written its own line before calling this method.
            lLinha.Clear()
            lLinha.Append("|0206|")
            lLinha.Append(pCodigoANP)
            lLinha.Append("|")

            'Gravar Linha
            lArquivoGravacao.WriteLine(lLinha.ToString)
            'Total de Registros
            lTotalBloco0 += 1
            lTotal0206 += 1

        Catch ex As Exception
            lErroGerarArquivo = True
            ' lSbSQL still holds the product query from GeraRegistro0200, which is what gets
            ' logged.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0206 Erro ao gerar registro 0206.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        Finally
        End Try

    End Sub

    'NCM
    'http://www.fazenda.sp.gov.br/dieet/download/topico_ncm.asp


    ''Registro 0450
    Private Sub GeraRegistro0450()

        'Montagem da Instrução Select
        Dim liNota As Int16
        Dim lsSerie As String = ""

        'Definir Mensagem
        lblMensagem.Text = "Aguarde... Gerando Registro 0450"
        Application.DoEvents()


        Try

            'Montagem da Data Set para Obter as Cidades
            Dim lDsTemp As DataView = lDsMovNfItem.Tables(0).DefaultView
            ' lSbSQL is reused to hold a DataView row filter rather than SQL. Because DefaultView
            ' is the table's single shared view, the filter stays on lDsMovNfItem after this
            ' method returns.
            lSbSQL.Clear()

            'CFOPs 5929 e 6929 (NFe canceladas)
            lSbSQL.Append("[CFOP] IN ('5929', '6929')")

            'Carregar DataView Local para que possa ser filtrado
            lDsTemp.RowFilter = lSbSQL.ToString

            'Executar Select
            If lDsTemp.Count > 0 Then

                'Fazer for com cada "Código"
                For liNota = 0 To (lDsTemp.Count - 1)

                    'Só Grava 1 linha de cada nota
                    If lsSerie <> lDsTemp.Item(liNota).Item("Numero") Then
                        ' Duplicates are suppressed only against the previous row, so item rows of
                        ' the same note must be adjacent in view order to yield one line per note.
                        lsSerie = lDsTemp.Item(liNota).Item("Numero")
                        lLinha.Clear()
                        lLinha.Append("|0450|")
                        ' Numbers are zero-padded to five digits: 123 becomes "S00123". Longer
                        ' numbers are written in full.
                        lLinha.Append("S" & Format(CLng(lDsTemp.Item(liNota).Item("Numero")), "00000"))
                        lLinha.Append("|")
                        lLinha.Append("COO:")
                        lLinha.Append(MontaStringNFeCupom(CLng(lDsTemp.Item(liNota).Item("Numero"))))
                        lLinha.Append("|")
                        ' Caps the line at 255 characters. For example, a 300-character line keeps
                        ' its first 254 characters and is then closed with "|".
                        If lLinha.Length > 255 Then
                            Dim lsLinha As String = lLinha.ToString
                            lLinha.Clear()
                            lLinha.Append(lsLinha.Substring(0, 254))
                            lLinha.Append("|")
                        End If
                        'Gerar Linha
                        lArquivoGravacao.WriteLine(lLinha.ToString)

                        'Total de Registros
                        lTotalBloco0 += 1
                        lTotal0450 += 1
                    End If


                Next
            End If

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0450 Erro ao gerar registro 0450.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        Finally
        End Try

    End Sub


    ''Registro 0460
    Private Sub GeraRegistro0460()

        Try
            Dim lsString As String = ""

            'Definir Mensagem
            lblMensagem.Text = "Aguarde... Gerando Registro 0460"


            ' The content is fixed, giving the line "|0460|1|1|" on every call.
            lsString = "|0460|"
            lsString &= "1|" 'Aeroporto/Rodoviária
            lsString &= "1|" 'Lugares
            lArquivoGravacao.WriteLine(lsString)

            'Total de Registros
            lTotalBloco0 += 1
            lTotal0460 += 1

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0460 Erro ao gerar registro 0460.", Err.Description, "")
        Finally
        End Try

    End Sub

    Private Sub GeraRegistro0990()

        'Definir Mensagem
        lblMensagem.Text = "Aguarde... Gerando Registro 0990"
        Application.DoEvents()

        Try

            lLinha.Clear()
            lLinha.Append("|0990|")
            lTotalBloco0 += 1 'Adiciona 1(um) por causa desta 0990
            ' The count includes this line itself: after 41 earlier Block 0 lines, the output is
            ' "|0990|42|".
            lLinha.Append(lTotalBloco0)

            ' lTotal0990 is the only counter here without a matching block increment, because the
            ' block increment was already made above.
            lTotal0990 += 1
            lLinha.Append("|")

            'Gerar Linha
            lArquivoGravacao.WriteLine(lLinha.ToString)

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0990 Erro ao gerar registro 0990.", Err.Description, "")
        Finally
        End Try

    End Sub

    Private Sub GeraLoopNfCxxx()

        ' Block C data records are generated only when lExisteRegistroBlocoC is set, which matches
        ' the indicator written by GeraRegistroC001. GeraRegistroC990 runs in either case.
        If lExisteRegistroBlocoC = True Then

            ' CDate("01/01/0001") equals an unset Date, so the extemporaneous range is processed
            ' only when a start date has been assigned.
            If lDataExtemporaneaInicial <> CDate("01/01/0001") Then
                Dim ldDataTemp As Date
                ldDataTemp = lDataExtemporaneaInicial

                ' Walks one day at a time and includes the final date, calling C100 with True to
                ' mark the extemporaneous run.
                Do Until ldDataTemp > lDataExtemporaneaFinal
                    GeraRegistroC100(ldDataTemp, True)
                    ldDataTemp = ldDataTemp.AddDays(1)
                Loop

            End If

            Dim ldDataC100 As Date
            ' The dates come straight from the text boxes and are re-parsed on every loop test.
            ' There is no Try here, so a text that cannot be converted raises to the caller.
            ldDataC100 = CDate(txtDataInicial.Text)

            Do Until ldDataC100 > CDate(txtDataFinal.Text)
                GeraRegistroC100(ldDataC100, False)
                ldDataC100 = ldDataC100.AddDays(1)
            Loop

            ' C350 runs as a separate pass only after every C100 day has been written, so the
            ' record types appear in this order in the file.
            Dim ldDataC350 As Date
            ldDataC350 = CDate(txtDataInicial.Text)
            Do Until ldDataC350 > CDate(txtDataFinal.Text)
                GeraRegistroC350(ldDataC350)
                ldDataC350 = ldDataC350.AddDays(1)
            Loop

            ' C400 depends on the checkbox and is not given a date.
            If chkbGeraCupom.Checked = True Then
                GeraRegistroC400()
            End If

            Dim ldDataTempC500 As Date = CDate(txtDataInicial.Text)

            ' C500 is called once, with only the period's start date.
            GeraRegistroC500(ldDataTempC500)


        End If

        GeraRegistroC990()


    End Sub


    ''Abertura do Bloco C (Tabela C001 registro 0)
    Private Sub GeraRegistroC001()

        'Definir Mensagem
        lblMensagem.Text = "Aguarde... Gerando Registro C001"
        Application.DoEvents()

        ' The indicator is 0 when Block C has data and 1 when it is empty, so it must agree with
        ' the same flag that GeraLoopNfCxxx tests.
        Try
            lLinha.Clear()
            lLinha.Append("|C001|")
            If lExisteRegistroBlocoC = True Then
                lLinha.Append("0|")
            Else
                lLinha.Append("1|")
            End If

            'Gerar Linha
            lArquivoGravacao.WriteLine(lLinha.ToString)

            'Total de Registros
            lTotalBlocoC += 1
            lTotalC001 += 1

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC001 Erro ao gerar registro C001.", Err.Description, "")
        Finally
        End Try

    End Sub


End Class
