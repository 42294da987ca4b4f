Imports System.IO
Imports System.Text

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one C100 line per model 01, 1B, 04 or 55 invoice whose entry or exit date is pData,
    ''' followed by its child records. The first exception stops the loop, so later invoices of the
    ''' day are skipped and lErroGerarArquivo is set.
    ''' </summary>
    Private Sub GeraRegistroC100(ByVal pData As Date, ByVal pExtemporanea As Boolean)
        Dim lCont As Int16
        Dim lDV As New DataView
        Dim lCupom As Boolean

        lblMensagem.Text = "Aguarde... Gerando Registro C100 (" & Format(pData, "dd/MM/yyyy") & ")"
        ' Lets the form repaint the status label before the query blocks the UI thread.
        Application.DoEvents()

        Try
            ' lSbSQL and lLinha are shared buffers, so each use starts by clearing them.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Entrada, Saida, [Emissao Propria], [Codigo do Participante], [Codigo do Modelo], [Codigo da Situacao], ")
            lSbSQL.Append("Serie, Numero, [Chave da NFe], [Data da Emissao], [Data da Entrada ou Saida], [Valor Total], ")
            lSbSQL.Append("[Forma de Pagamento], [Valor Desconto], [Valor Abatimento Nao Tributado], [Valor Produtos], ")
            lSbSQL.Append("[Tipo de Frete], [Valor Frete], [Valor Seguro], [Valor Outras Despesas], [Valor BC ICMS], ")
            lSbSQL.Append("[Valor ICMS], [Valor BC ICMS ST], [Valor ICMS ST], [Valor IPI], [Valor PIS], [Valor COFINS], ")
            lSbSQL.Append("[Valor PIS ST], [Valor COFINS ST], Combustivel, Cancelada, Inutilizada")
            lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
            ' Company 77 also takes in the invoices stored under company 78, so both are written
            ' in one file.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString())
            End If
            lSbSQL.Append("   AND [Data da Entrada ou Saida] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] IN ( " & gFuncoesDiversas.PreparaTexto("01", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("1B", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("04", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("55", gFuncoesDiversas.bdEnumAzure) & " )")
            ' Ordering by date and number keeps the records in a stable order from one run to the
            ' next.
            lSbSQL.Append(" ORDER BY [Data da Entrada ou Saida], Numero")

            lDV = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView
            If lDV.Count > 0 Then
                ' lCont is Int16, so it can index at most 32,767 rows. A larger result makes the
                ' increment throw into the Catch.
                For lCont = 0 To lDV.Count - 1
                    lLinha.Clear()
                    lCupom = False
                    'Tipo do registro.
                    lLinha.Append("|C100|")

                    'Indicador do tipo de operação 0 - Entrada 1 - Saída.
                    If lDV.Item(lCont)("Entrada") Then
                        lLinha.Append("0")
                    Else
                        lLinha.Append("1")
                    End If
                    lLinha.Append("|")

                    'Indicador do emitente do documento fiscal 0- Emissão própria.
                    If lDV.Item(lCont)("Emissao Propria") Then
                        lLinha.Append("0")
                    Else
                        lLinha.Append("1")
                    End If
                    lLinha.Append("|")

                    'Código do participante.
                    If Not lDV.Item(lCont)("Cancelada") And Not lDV.Item(lCont)("Inutilizada") Then
                        lLinha.Append(lDV.Item(lCont)("Codigo do Participante"))
                    End If
                    lLinha.Append("|")

                    'Código do modelo. (55)NFe
                    lLinha.Append(lDV.Item(lCont)("Codigo do Modelo"))
                    lLinha.Append("|")

                    'Código da situação do documento. Validação: deve ser um código existente no layout da tabela. (00)Regular
                    If lDV.Item(lCont)("Cancelada") = False And lDV.Item(lCont)("Inutilizada") = False Then
                        If lDV.Item(lCont)("Saida") = True And lDV.Item(lCont)("Codigo do Modelo") = "55" Then
                            lCupom = NFeSaidaPorCupom(pData, lDV.Item(lCont)("Codigo do Modelo"), lDV.Item(lCont)("Serie"), lDV.Item(lCont)("Numero"), lDV.Item(lCont)("Codigo do Participante"))
                        End If
                    End If

                    ' A receipt-linked invoice is coded 08 before any other check. Cancelled is
                    ' tested before voided, so a row flagged as both gets 02. Extemporaneous
                    ' applies only to regular invoices, giving 01 instead of 00.
                    If lCupom Then
                        lLinha.Append("08")
                    Else
                        If lDV.Item(lCont)("Cancelada") Then
                            lLinha.Append("02")
                        Else
                            If lDV.Item(lCont)("Inutilizada") Then
                                lLinha.Append("05")
                            Else
                                If pExtemporanea Then
                                    lLinha.Append("01")
                                Else
                                    lLinha.Append("00")
                                End If
                            End If
                        End If
                    End If
                    lLinha.Append("|")

                    'Série do documento fiscal Preencher com a série do documento fiscal. No caso de NF3e, preencher com "000". Para "NFC-e", série "001"
                    lLinha.Append(lDV.Item(lCont)("Serie"))
                    lLinha.Append("|")

                    'Número do documento fiscal
                    lLinha.Append(lDV.Item(lCont)("Numero"))
                    lLinha.Append("|")

                    'Chave da Nota Fiscal Eletrônica
                    lLinha.Append(lDV.Item(lCont)("Chave da NFe"))
                    lLinha.Append("|")

                    'Se o campo [IND_OPER] for “0” – Entrada ou Aquisição de Serviços –, informar em [COD_SIT]: “00”, “01”, ou “06”. Em todos os casos, a data informada será a data de efetiva entrada da Mercadoria.
                    If lDV.Item(lCont)("Cancelada") Or lDV.Item(lCont)("Inutilizada") Then
                        lLinha.Append("|") 'Data da emissão.
                        lLinha.Append("|") 'Data
                        lLinha.Append("|") 'Valor total do documento fiscal.
                        lLinha.Append("|") 'Forma de pagamento 0 - à vista. 1 - a prazo. 2 - outros.
                        lLinha.Append("|") 'Valor total do desconto.
                        lLinha.Append("|") 'Montante de abatimentos nao tributados e não comerciais Ex.: Descontos sobre o total do produto (não incondicionais), quando não incluído no Valor Total do Produto
                        lLinha.Append("|") 'Valor total das mercadorias e serviços.
                        lLinha.Append("|") 'Indicador do tipo do frete 0 - Por conta do emitente; 1 - Por conta do destinatário/remetente; 2 - Por conta de terceiros; 9 - Sem cobrança de frete.
                        lLinha.Append("|") 'Valor do frete indicado no documento fiscal.
                        lLinha.Append("|") 'Valor do seguro indicado no documento fiscal.
                        lLinha.Append("|") 'Valor de outras despesas acessórias.
                        lLinha.Append("|") 'Valor da base de cálculo do ICMS.
                        lLinha.Append("|") 'Valor do ICMS. = Quando da desoneração do ICMS (motivo 6 ou 9), informar após o valor do ICMS, o somatório do valor desonerado, na obrigação de recolhimento integral do ICMS.
                        lLinha.Append("|") 'Valor cumulativo da base de calculo do ICMS substituto.
                        lLinha.Append("|") 'Valor cumulativo do ICMS substituto.
                        lLinha.Append("|") 'Valor total do IPI.
                        lLinha.Append("|") 'Valor do PIS.
                        lLinha.Append("|") 'Valor da Cofins.
                        lLinha.Append("|") 'Valor do PIS cumulativo da substituição tributária.
                        lLinha.Append("|") 'Valor da Cofins cumulativo da substituição tributária.
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                        lTotalBlocoC += 1
                        lTotalC100 += 1
                    Else
                        'Data da emissão.
                        lLinha.Append(Format(lDV.Item(lCont)("Data da Emissao"), "ddMMyyyy"))
                        lLinha.Append("|")

                        'Data
                        lLinha.Append(Format(lDV.Item(lCont)("Data da Entrada ou Saida"), "ddMMyyyy"))
                        lLinha.Append("|")

                        'Valor total do documento fiscal.
                        If gFuncoesDiversas.gEmpresaAzure = 99 And lDV.Item(lCont)("entrada") Then
                            ' This format uses the current culture's decimal separator. The
                            ' literal 0,00 written elsewhere matches it only where that separator
                            ' is a comma.
                            lLinha.Append(Format(lDV.Item(lCont)("Valor Total"), "#########0.00"))
                        Else
                            If lCupom Then
                                lLinha.Append("0,00")
                            Else
                                ' The document total adds the discount and freight back onto the
                                ' stored total. For example, 900.00 + 100.00 + 30.00 gives
                                ' 1030.00. Receipt-linked invoices write 0,00 instead.
                                lLinha.Append(Format(lDV.Item(lCont)("Valor Total") + lDV.Item(lCont)("Valor Desconto") + lDV.Item(lCont)("Valor Frete"), "#########0.00"))
                            End If
                        End If
                        lLinha.Append("|")

                        'Forma de pagamento 0 – à vista; 1 – a prazo; 2 - outros.
                        lLinha.Append(lDV.Item(lCont)("Forma de Pagamento"))
                        lLinha.Append("|")

                        'Valor total do desconto.
                        If lCupom Then
                            lLinha.Append("0,00")
                        Else
                            ' A discount of zero or less is written as 0,00.
                            If lDV.Item(lCont)("Valor Desconto") > 0 Then
                                lLinha.Append(Format(lDV.Item(lCont)("Valor Desconto"), "#########0.00"))
                            Else
                                lLinha.Append("0,00")
                            End If
                        End If
                        lLinha.Append("|")

                        'Montante de abatimentos nao tributados e não comerciais Ex.: Descontos sobre o total do produto (não incondicionais), quando não incluído no Valor Total do Produto
                        lLinha.Append(Format(lDV.Item(lCont)("Valor Abatimento Nao Tributado"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor total das mercadorias e serviços.
                        If lCupom Then
                            lLinha.Append("0,00")
                        Else
                            ' Positive other expenses are folded into the goods total. Zero or
                            ' negative expenses leave the goods value unchanged.
                            If lDV.Item(lCont)("Valor Outras Despesas") > 0 Then
                                lLinha.Append(Format(lDV.Item(lCont)("Valor Produtos") + lDV.Item(lCont)("Valor Outras Despesas"), "#########0.00"))
                            Else
                                lLinha.Append(Format(lDV.Item(lCont)("Valor Produtos"), "#########0.00"))
                            End If
                        End If
                        lLinha.Append("|")

                        'Indicador do tipo do frete 0 - Por conta do emitente; 1 - Por conta do destinatário/remetente; 2 - Por conta de terceiros; 9 - Sem cobrança de frete.
                        lLinha.Append(lDV.Item(lCont)("Tipo de Frete"))
                        lLinha.Append("|")

                        'Valor do frete indicado no documento fiscal.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor Frete"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor do seguro indicado no documento fiscal.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor Seguro"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor de outras despesas acessórias.
                        If lDV.Item(lCont)("Valor Outras Despesas") > 0 Then
                            lLinha.Append("0,00")
                        Else
                            lLinha.Append(Format(lDV.Item(lCont)("Valor Outras Despesas"), "#########0.00"))
                        End If
                        lLinha.Append("|")

                        'Valor da base de cálculo do ICMS.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor BC ICMS"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor do ICMS.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor ICMS"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor da base de cálculo do ICMS substituto.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor BC ICMS ST"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor do ICMS substituto.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor ICMS ST"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor total do IPI.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor IPI"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor do PIS.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor PIS"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor da Cofins.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor COFINS"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor do PIS retido por substituição tributária.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor PIS ST"), "#########0.00"))
                        lLinha.Append("|")

                        'Valor da Cofins retido por substituição tributária.
                        lLinha.Append(Format(lDV.Item(lCont)("Valor COFINS ST"), "#########0.00"))
                        lLinha.Append("|")
                        ' Both counters go up once for each line written, so they must stay in
                        ' step with the WriteLine calls.
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                        lTotalBlocoC += 1
                        lTotalC100 += 1

                        ' C110 runs before C170 and C190, so the receipt link follows its C100
                        ' line directly.
                        If lCupom Then
                            GeraRegistroC110(CLng(lDV.Item(lCont)("Numero")))
                        End If

                        GeraRegistroC170(pData, lDV.Item(lCont)("Codigo do Modelo"), lDV.Item(lCont)("Serie"), lDV.Item(lCont)("Numero"), lDV.Item(lCont)("Codigo do Participante"), lDV.Item(lCont)("Combustivel"), lDV.Item(lCont)("Emissao Propria"))

                        ' Fuel invoices pass zero ICMS ST base and value to C190. Other invoices
                        ' pass the header values.
                        If lDV.Item(lCont)("Combustivel") Then
                            GeraRegistroC190(pData, lDV.Item(lCont)("Codigo do Modelo"), lDV.Item(lCont)("Serie"), lDV.Item(lCont)("Numero"), lDV.Item(lCont)("Codigo do Participante"), lDV.Item(lCont)("Valor Frete"), lDV.Item(lCont)("Valor Seguro"), lDV.Item(lCont)("Valor Outras Despesas"), lDV.Item(lCont)("Valor Abatimento Nao Tributado"), 0, 0, lCupom)
                        Else
                            GeraRegistroC190(pData, lDV.Item(lCont)("Codigo do Modelo"), lDV.Item(lCont)("Serie"), lDV.Item(lCont)("Numero"), lDV.Item(lCont)("Codigo do Participante"), lDV.Item(lCont)("Valor Frete"), lDV.Item(lCont)("Valor Seguro"), lDV.Item(lCont)("Valor Outras Despesas"), lDV.Item(lCont)("Valor Abatimento Nao Tributado"), lDV.Item(lCont)("Valor BC ICMS ST"), lDV.Item(lCont)("Valor ICMS ST"), lCupom)
                        End If

                        If gFuncoesDiversas.gEmpresaAzure = 38 And lDV.Item(lCont)("numero") = 2018 Then
                            GeraRegistroC195()
                        End If
                    End If
                Next
            End If

            lDV.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            ' The log keeps the SQL text so the failing query can be rerun.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC100 Erro ao gerar registro C100.", Err.Description, "lSbSQL=" & lSbSQL.ToString())
        End Try
    End Sub

    Private Sub GeraRegistroC105()
        Try
            Dim lLinha As String = ""

            ' The indicator is always 0, and the state comes from lEmpresa, which must be loaded
            ' before this runs.
            lLinha = "|C105|0|"
            lLinha &= lEmpresa.Estado
            lLinha &= "|"
            lArquivoGravacao.WriteLine(lLinha)
            lTotalBlocoC += 1
            lTotalC105 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC105 Erro ao gerar registro C105.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one C110 line that ties an outgoing invoice to its receipts. It clears the shared
    ''' lLinha, so it must run only after the parent C100 line has been written.
    ''' </summary>
    Private Sub GeraRegistroC110(ByVal pNumeroNFe As Integer)
        Try
            lLinha.Clear()
            lLinha.Append("|C110|")
            ' The invoice number is padded to five digits, so 123 gives S00123. Numbers above
            ' 99999 keep all their digits.
            lLinha.Append("S" & Format(pNumeroNFe, "00000"))
            lLinha.Append("|")

            lLinha.Append("COO:")
            lLinha.Append(MontaStringNFeCupom(pNumeroNFe))
            lLinha.Append("|")

            ' Caps the line at 255 characters: the first 254 characters plus a closing pipe. The
            ' cut can fall inside the receipt list.
            If lLinha.Length > 255 Then
                Dim lLinhaTemp As String = lLinha.ToString
                lLinha.Clear()
                lLinha.Append(lLinhaTemp.Substring(0, 254))
                lLinha.Append("|")
            End If

            lArquivoGravacao.WriteLine(lLinha.ToString)
            lTotalBlocoC += 1
            lTotalC110 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC110 Erro ao gerar registro C110.", Err.Description, "")
        End Try
    End Sub

End Class
