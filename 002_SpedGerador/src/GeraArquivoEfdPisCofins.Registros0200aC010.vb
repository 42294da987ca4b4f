' Writes the block 0, A and C header, item and closing records of a pipe-delimited tax file, one
' line per record, through the shared writer lArquivoGravacao, building each line in the shared
' buffer lLinha. Each record method adds one to a per-block counter and a per-record counter. The
' closing records (0990, A990) count themselves and then write their block total, so they must run
' after every other record of their block. Any exception sets lErroGerarArquivo and is logged
' without being rethrown, so generation goes on. GeraLoopNfCxxx drives the block C detail records
' over the date range typed on the form.
Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one 0200 line per product row whose code is present in lListaProduto. Products not
    ''' used elsewhere in the file are skipped.
    ''' </summary>
    Private Sub GeraRegistro0200(ByVal pEmpresa As Int16)
        Dim vDV As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro 0200"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, Nome, [Codigo de Barra], Unidade, [Tipo de Produto], [Codigo NCM], ")
            lSbSQL.Append("[Codigo do Genero], [Percentual da Aliquota], [Codigo do Servico]")
            lSbSQL.Append(" FROM Produto")
            ' For Azure company 77, pEmpresa is ignored. AND binds tighter than OR, so the query
            ' takes company 77 codes up to 3000 or above 6204, plus every product of company 78.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = 77 AND Codigo <= 3000 OR Empresa = 77 AND Codigo > 6204)")
                lSbSQL.Append("    OR (Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString)
            End If

            vDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "Produto").Tables(0).DefaultView

            If vDV.Count > 0 Then

                For vCont As Integer = 0 To vDV.Count - 1
                    ' Only products already collected in lListaProduto produce a line.
                    If lListaProduto.Find(Function(p) p = vDV(vCont).Item("Codigo")) Then
                        lLinha.Clear()
                        lLinha.Append("|0200|")
                        lLinha.Append(vDV(vCont).Item("Codigo"))
                        lLinha.Append("|")
                        lLinha.Append(vDV(vCont).Item("Nome").ToString.Trim)
                        lLinha.Append("|")
                        lLinha.Append(vDV(vCont).Item("Codigo de Barra"))
                        lLinha.Append("|")
                        ' The second pipe leaves an empty field after the barcode.
                        lLinha.Append("|")
                        lLinha.Append(vDV(vCont).Item("Unidade").ToString.Trim)
                        lLinha.Append("|")
                        ' The "00" format left-pads to two digits, so a product type of 4 is
                        ' written as 04.
                        lLinha.Append(Format(vDV(vCont).Item("Tipo de Produto"), "00"))
                        lLinha.Append("|")
                        lLinha.Append(vDV(vCont).Item("Codigo NCM"))
                        lLinha.Append("|")
                        ' The second pipe leaves an empty field between the NCM code and the genre
                        ' code.
                        lLinha.Append("|")
                        ' A zero genre, service code or rate leaves its field empty rather than
                        ' writing 0.
                        If vDV(vCont).Item("Codigo do Genero") > 0 Then
                            lLinha.Append(Format(vDV(vCont).Item("Codigo do Genero"), "00"))
                        End If
                        lLinha.Append("|")
                        If vDV(vCont).Item("Codigo do Servico") > 0 Then
                            lLinha.Append(vDV(vCont).Item("Codigo do Servico"))
                        End If
                        lLinha.Append("|")
                        If vDV(vCont).Item("Percentual da Aliquota") > 0 Then
                            ' The rate gets two decimals with the current culture's separator, so
                            ' 1.65 becomes 1,65 under pt-BR.
                            lLinha.Append(Format(vDV(vCont).Item("Percentual da Aliquota"), "####0.00"))
                        End If
                        lLinha.Append("|")
                        lArquivoGravacao.WriteLine(lLinha.ToString)

                        ' These counts feed the 0990 total and the file's record tallies.
                        lTotalBloco0 += 1
                        lTotal0200 += 1
                    End If

                Next
            End If
            vDV.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro0200 Erro ao gerar registro 0200.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Closes block 0. The counter is incremented before it is appended so the 0990 line counts
    ''' itself: after 12 block 0 lines, it writes |0990|13|.
    ''' </summary>
    Private Sub GeraRegistro0990()
        lblMensagem.Text = "Aguarde... Gerando Registro 0990"
        Application.DoEvents()

        Try
            lLinha.Clear()
            lLinha.Append("|0990|")
            lTotalBloco0 += 1
            lLinha.Append(lTotalBloco0)
            lTotal0990 += 1
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistro0990 Erro ao gerar registro 0990.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Opens block A with a fixed indicator of 1 and counts as that block's first line.
    ''' </summary>
    Private Sub GeraRegistroA001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro A001"
            Application.DoEvents()

            lLinha.Clear()
            lLinha.Append("|A001|")
            lLinha.Append("1")
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBlocoA += 1
            lTotalA001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroA001 Erro ao gerar registro A001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Closes block A the same way as 0990. With only A001 before it, it writes |A990|2|.
    ''' </summary>
    Private Sub GeraRegistroA990()
        lblMensagem.Text = "Aguarde... Gerando Registro A990"
        Application.DoEvents()

        Try
            lLinha.Clear()
            lLinha.Append("|A990|")
            lTotalBlocoA += 1
            lLinha.Append(lTotalBlocoA)
            lTotalA990 += 1
            lLinha.Append("|")
            lArquivoGravacao.WriteLine(lLinha.ToString)
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroA990 Erro ao gerar registro A990.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when lExisteRegistroBlocoC is false. The date text is parsed with CDate outside
    ''' any Try, so unparsable text raises to the caller.
    ''' </summary>
    Private Sub GeraLoopNfCxxx(ByVal pEmpresa As Int16)
        Dim vDataGerar As DateTime

        If lExisteRegistroBlocoC Then
            'Bloco C
            vDataGerar = CDate(txtDataInicial.Text)
            ' The range is inclusive: 01/03 to 03/03 calls GeraRegistroC100 three times.
            While vDataGerar <= CDate(txtDataFinal.Text)
                GeraRegistroC100(pEmpresa, vDataGerar)
                vDataGerar = vDataGerar.AddDays(1)
            End While
            ' C180 runs once, after every day's C100, and C400 likewise after the C350 loop.
            GeraRegistroC180(pEmpresa)

            vDataGerar = CDate(txtDataInicial.Text)
            While vDataGerar <= CDate(txtDataFinal.Text)
                GeraRegistroC350(pEmpresa, vDataGerar)
                vDataGerar = vDataGerar.AddDays(1)
            End While
            GeraRegistroC400(pEmpresa)

            ' C500 is generated only for Azure company 83 and receives the final date.
            If gFuncoesDiversas.gEmpresaAzure = 83 Then
                GeraRegistroC500(CDate(txtDataFinal.Text))
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes 0 when block C has records and 1 when it has none, matching the same flag that
    ''' GeraLoopNfCxxx checks.
    ''' </summary>
    Private Sub GeraRegistroC001()
        lblMensagem.Text = "Aguarde... Gerando Registro C001"
        Application.DoEvents()

        Try
            lLinha.Clear()
            lLinha.Append("|C001|")
            If lExisteRegistroBlocoC Then
                lLinha.Append("0|")
            Else
                lLinha.Append("1|")
            End If

            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBlocoC += 1
            lTotalC001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroC001 Erro ao gerar registro C001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Looks up pEmpresa to write its CNPJ and a fixed 2. If the company is not found, it shows a
    ''' message and End terminates the whole application.
    ''' </summary>
    Private Sub GeraRegistroC010(ByVal pEmpresa As Int16)
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro C010"
            Application.DoEvents()
            If lEmpresa.LocalizarCodigo(pEmpresa) Then
                lLinha.Clear()
                lLinha.Append("|C010|")
                lLinha.Append(lEmpresa.CNPJ)
                lLinha.Append("|")
                lLinha.Append("2|")

                lArquivoGravacao.WriteLine(lLinha.ToString.Trim)
                lTotalBlocoC += 1
                lTotalC010 += 1
            Else
                MessageBox.Show("Empresa não cadastrada!", "Registro Inexistente!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End
            End If
            ' This second lookup leaves lEmpresa positioned on the Azure company for later
            ' callers. The application also ends if that company is missing.
            If Not lEmpresa.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure) Then
                MessageBox.Show("Empresa não cadastrada!", "Registro Inexistente!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End
            End If
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".GeraRegistroC010 Erro ao gerar registro C010.", Err.Description, "")
        End Try
    End Sub

End Class
