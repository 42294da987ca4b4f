Imports System.Text
Imports System.IO
Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

#Region "Bloco F"
    Private Sub GeraRegistroF001()

        Try
            Me.lblMensagem.Text = "Aguarde... Gerando Registro F001"
            ' DoEvents lets the label repaint, but it also runs any other pending UI events before
            ' the record is written.
            System.Windows.Forms.Application.DoEvents()

            Me.lLinha.Clear()
            Me.lLinha.Append("|F001|")    'Indicador do início do bloco
            Me.lLinha.Append("1")  'Indicador de movimento
            Me.lLinha.Append("|")
            Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)

            ' The counters are raised only after WriteLine returns, so a record that failed to
            ' write is not counted.
            Me.lTotalBlocoF += 1
            Me.lTotalF001 += 1
        Catch ex As Exception
            Me.lErroGerarArquivo = True
            ' Err.Description inside the Catch holds the message of the exception just caught.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroF001 Erro ao gerar registro F001.", Err.Description, "")

        End Try

    End Sub

    Private Sub GeraRegistroF990()
        ' The status update sits outside the Try, so an exception here is neither flagged nor
        ' logged by this method.
        Me.lblMensagem.Text = "Aguarde... Gerando Registro F990"
        System.Windows.Forms.Application.DoEvents()
        Try
            Me.lLinha.Clear()
            Me.lLinha.Append("|F990|")   'nível hierárquico - texto fixo
            ' The counter is bumped before it is written, so the count includes this F990 line
            ' itself as well as F001. For example, F001 plus F990 alone gives "|F990|2|".
            Me.lTotalBlocoF += 1   'Quantidade total de linhas do Bloco F
            Me.lLinha.Append(Me.lTotalBlocoF)
            Me.lTotalF990 += 1
            Me.lLinha.Append("|")
            Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)

        Catch ex As Exception
            Me.lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroF990 Erro ao gerar registro F990.", Err.Description, "")

        End Try

    End Sub

#End Region

#Region "Bloco M"
    Private Sub GeraRegistroM001()

        Try
            Me.lblMensagem.Text = "Aguarde... Gerando Registro M001"
            System.Windows.Forms.Application.DoEvents()

            Me.lLinha.Clear()
            Me.lLinha.Append("|M001|")    'Indicador do início do bloco
            Me.lLinha.Append("0|") 'sem movimento
            Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)

            Me.lTotalBlocoM += 1
            Me.lTotalM001 += 1
        Catch ex As Exception
            Me.lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM001 Erro ao gerar registro M001.", Err.Description, "")

        End Try

    End Sub

    Private Sub GeraRegistroM100()
        'Alterado para não imprimir caso a base de calculo seja zero
        Dim lSaldoCreditoApurado As Decimal = 0
        Dim vSaldoPISCredito As Decimal = 0
        ' With a zero or negative credit base neither M100 nor M105 is written.
        If Me.lBcCreditoPis > 0 Then
            Try
                Me.lblMensagem.Text = "Aguarde... Gerando Registro M100"
                System.Windows.Forms.Application.DoEvents()

                Me.lLinha.Clear()
                ' Regime "P" never writes M100 or M105, even with a positive credit base.
                If Me.lEmpresa.TipoRegimeTributario.Trim <> "P" Then
                    Me.lLinha.Append("|M100|")    'nível hierarquico - texto fixo
                    Me.lLinha.Append("101")   ' REGISTRO SEM TÍTULO
                    Me.lLinha.Append("|")     '

                    Me.lLinha.Append("0")   ' Regime de Apuração em caso de alternância no período REGISTRO SEM TÍTULO
                    Me.lLinha.Append("|")     '

                    ' The pattern gives at least one integer digit and always two decimals. For
                    ' example, 0 is written as "0.00" under an invariant culture.
                    Me.lLinha.Append(Format(Me.lBcCreditoPis, "#########0.00"))   'Base de cálculo do crédito - Vl. tot. base cálculo
                    Me.lLinha.Append("|")     '

                    Me.lLinha.Append(Format(1.65, "#########0.00"))   'Aliquota do PIS
                    Me.lLinha.Append("|")     '

                    Me.lLinha.Append(Format(0, "#########0.00"))   'Quantidade de moeda REGISTRO SEM TÍTULO
                    Me.lLinha.Append("|")

                    Me.lLinha.Append("|")

                    Me.lLinha.Append(Format(Me.lVlTotCreditoPis, "#########0.00"))       'Valor total do crédito
                    Me.lLinha.Append("|")     '

                    Me.lLinha.Append(Format(0, "#########0.00"))   'Valor do crédito disponível REGISTRO SEM TÍTULO
                    Me.lLinha.Append("|")     '

                    Me.lLinha.Append(Format(0, "#########0.00"))   'Valor do crédito ext e desc REGISTRO SEM TÍTULO
                    Me.lLinha.Append("|")     '

                    Me.lLinha.Append(Format(0, "#########0.00"))   'Valor do crédito servido REGISTRO SEM TÍTULO
                    Me.lLinha.Append("|")     '

                    Me.lLinha.Append(Format(Me.lVlTotCreditoPis, "#########0.00"))      'Valor do crédito a descontar
                    Me.lLinha.Append("|")     '

                    'Alterado para primeiro verificar se o crédito apurado é maior que o débito apurado
                    If Me.lVlTotCreditoPis > Me.lVlTotDebitoPis Then
                        Me.lLinha.Append("1") 'REGISTRO SEM TÍTULO
                        Me.lLinha.Append("|") '

                        Me.lLinha.Append(Format(Me.lVlTotDebitoPis, "#########0.00"))   'Valor do crédito desconto de débito REGISTRO SEM TÍTULO
                        Me.lLinha.Append("|")

                        lSaldoCreditoApurado = Me.lVlTotCreditoPis - Me.lVlTotDebitoPis
                        If lSaldoCreditoApurado < 0 Then
                            lSaldoCreditoApurado = 0
                        End If

                    Else
                        Me.lLinha.Append("0") 'REGISTRO SEM TÍTULO
                        Me.lLinha.Append("|") '

                        Me.lLinha.Append(Format(Me.lVlTotCreditoPis, "#########0.00"))   'Valor do crédito desconto de débito REGISTRO SEM TÍTULO
                        Me.lLinha.Append("|")
                        lSaldoCreditoApurado = 0
                    End If

                    Me.lLinha.Append(Format(lSaldoCreditoApurado, "#########0.00"))   'Valor do crédito a ser pago por desc. à Secretaria da Receita Federal
                    Me.lLinha.Append("|")     '

                    Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)

                    Me.lTotalBlocoM += 1
                    Me.lTotalM100 += 1

                    'Geraçao do Registro M105
                    Me.GeraRegistroM105(vSaldoPISCredito)
                End If
            Catch ex As Exception
                Me.lErroGerarArquivo = True
                gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM100 Erro ao gerar registro M100.", Err.Description, "")

            End Try
        End If
    End Sub

    Private Sub GeraRegistroM105(ByVal pValorPisRecolher As Decimal)
        ' CDate parses with the current culture, and this line is outside the Try. An unparsable
        ' date throws to the caller, so under GeraRegistroM100 it is logged as an M100 error.
        Dim lDataVencimento As Date = CDate(Me.txtDataFinal.Text).AddDays(10)
        Try
            Me.lblMensagem.Text = "Aguarde... Gerando Registro M105"
            System.Windows.Forms.Application.DoEvents()

            Me.lLinha.Clear()
            Me.lLinha.Append("|M105|")    'Indicador do início do bloco
            Me.lLinha.Append("01|") 'Tipo de Crédito

            Me.lLinha.Append("50|")  'Codigo de Rec Outras Entradas

            Me.lLinha.Append(Format(Me.lBcCreditoPis, "#########0.00"))   'Base de cálculo do crédito apurado no período
            Me.lLinha.Append("|")

            Me.lLinha.Append("|")   ' Descrição do Codigo

            Me.lLinha.Append(Format(Me.lBcCreditoPis, "#########0.00"))       'Valor do crédito apurado 
            Me.lLinha.Append("|")

            Me.lLinha.Append(Format(Me.lBcCreditoPis, "#########0.00"))   'Valor do crédito disponivel 
            Me.lLinha.Append("|")

            Me.lLinha.Append("|")  'Saldo do crédito disponível para desconto em períodos futuros

            Me.lLinha.Append(Format(0, "#########0.00"))   'Valor do crédito extemporaneo
            Me.lLinha.Append("|")

            Me.lLinha.Append("|")    'Mês de Origem do Crédito Extemporâneo

            Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)

            Me.lTotalBlocoM += 1
            Me.lTotalM105 += 1

        Catch ex As Exception
            Me.lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM105 Erro ao gerar registro M105.", Err.Description, "")

        End Try

    End Sub
    Private Sub GeraRegistroM200()
        Dim lVlCreditoNaoCumulativo As Decimal = 0
        Dim lVlCreditoCumulativo As Decimal = 0
        Dim lTotalPis As Decimal = 0
        Try
            Me.lblMensagem.Text = "Aguarde... Gerando Registro M200"
            System.Windows.Forms.Application.DoEvents()

            Me.lLinha.Clear()
            Me.lLinha.Append("|M200|")
            ' The regime codes are compared after Trim and are case-sensitive. Any code other than
            ' "R" or "P" writes only "|M200|", leaves lTotalPis at 0 and skips M205.
            If Me.lEmpresa.TipoRegimeTributario.Trim = "R" Then ' Lucro Real

                Me.lLinha.Append(Format(Me.lVlTotDebitoPis, "#########0.00"))   'Valor total das contribuições não cumulativas a recolher/pagar
                Me.lLinha.Append("|")

                ' This caps the credit used at the debit. For example, debit 100 and credit 30 use
                ' 30, and debit 100 and credit 150 use 100.
                If Me.lVlTotCreditoPis < Me.lVlTotDebitoPis Then
                    lVlCreditoCumulativo = Me.lVlTotCreditoPis
                Else
                    lVlCreditoCumulativo = Me.lVlTotDebitoPis
                End If

                Me.lLinha.Append(Format(lVlCreditoCumulativo, "#########0.00"))   'Valor total do crédito apurado
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total do crédito extemporaneo
                Me.lLinha.Append("|")

                ' This is the debit left after credit, never negative because of the cap above.
                ' For example, debit 100 and credit 30 leave 70.
                lVlCreditoNaoCumulativo = Me.lVlTotDebitoPis - lVlCreditoCumulativo

                Me.lLinha.Append(Format(lVlCreditoNaoCumulativo, "#########0.00"))   'Valor total dos ajustes de acréscimo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total dos ajustes de redução 
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total de outras deduções 
                Me.lLinha.Append("|")

                lTotalPis = lVlCreditoNaoCumulativo

                Me.lLinha.Append(Format(lTotalPis, "#########0.00"))   'Valor total das demais contribuições não cumulativas
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))      'Valor total dos ajustes de acréscimo do cumulativo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))    'Valor total dos ajustes de redução do cumulativo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total de outras deduções do cumulativo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))    'Valor total das demais contribuições cumulativas
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(lTotalPis, "#########0.00"))   'Valor total das contribuições a recolher/pagar
                Me.lLinha.Append("|")

            ElseIf Me.lEmpresa.TipoRegimeTributario.Trim = "P" Then ' Lucro Presumido 

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total das contribuições não cumulativas a recolher/pagar
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total do crédito apurado
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total do crédito extemporaneo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total dos ajustes de acréscimo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total dos ajustes de redução 
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total de outras deduções 
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total das demais contribuições não cumulativas
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(lVlTotDebitoPis, "#########0.00"))      'Valor total dos ajustes de acréscimo do cumulativo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))    'Valor total dos ajustes de redução do cumulativo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(0, "#########0.00"))   'Valor total de outras deduções do cumulativo
                Me.lLinha.Append("|")

                Me.lLinha.Append(Format(lVlTotDebitoPis, "#########0.00"))    'Valor total das demais contribuições cumulativas
                Me.lLinha.Append("|")

                ' Under regime "P" no credit is offset, so the whole debit is due.
                lTotalPis = lVlTotDebitoPis
                Me.lLinha.Append(Format(lTotalPis, "#########0.00"))   'Valor total das contribuições a recolher/pagar
                Me.lLinha.Append("|")

            End If

            Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)
            ' The record is counted even when the regime matched no branch.
            Me.lTotalBlocoM += 1
            Me.lTotalM200 += 1
            'Geração do Registro M205
            If lTotalPis > 0 Then
                ' M205 is written only when something is due. Under regime "R" with credit at or
                ' above debit, lTotalPis is 0 and M205 is skipped.
                Me.GeraRegistroM205()
            End If

        Catch ex As Exception
            Me.lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM200 Erro ao gerar registro M200.", Err.Description, "")

        End Try

    End Sub

    Private Sub GeraRegistroM205()
        Dim lDiferenca As Decimal = 0
        Dim lDebito As Decimal = 0
        Try
            Me.lblMensagem.Text = "Aguarde... Gerando Registro M205"
            System.Windows.Forms.Application.DoEvents()

            Me.lLinha.Clear()
            Me.lLinha.Append("|M205|")
            Me.lLinha.Append("08") 'Numero do campo
            Me.lLinha.Append("|")
            Me.lLinha.Append("691201")  'Codigo da Receita PIS
            Me.lLinha.Append("|")

            If Me.lEmpresa.TipoRegimeTributario.Trim = "P" Then ' Lucro Presumido
                lDebito = Me.lVlTotDebitoPis
                Me.lLinha.Append(Format(lDebito, "#########0.00"))   'Valor principal
                Me.lLinha.Append("|")
            ElseIf Me.lEmpresa.TipoRegimeTributario.Trim <> "P" Then 'Lucro Real

                lDiferenca = Me.lVlTotDebitoPis - Me.lVlTotCreditoPis
                If Me.lVlTotCreditoPis > Me.lVlTotDebitoPis Then
                    ' When credit exceeds debit, the credit surplus is subtracted from the debit.
                    ' For example, debit 100 and credit 150 give 100 - 50 = 50.
                    lDiferenca = Me.lVlTotDebitoPis - (Me.lVlTotCreditoPis - Me.lVlTotDebitoPis)
                End If

                Me.lLinha.Append(Format(lDiferenca, "#########0.00"))   'Valor principal
                Me.lLinha.Append("|")

            End If

            Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)

            Me.lTotalBlocoM += 1
            Me.lTotalM205 += 1

        Catch ex As Exception
            Me.lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM205 Erro ao gerar registro M205.", Err.Description, "")

        End Try

    End Sub

    Private Sub GeraRegistroM210()

        Try
            Me.lblMensagem.Text = "Aguarde... Gerando Registro M210"
            System.Windows.Forms.Application.DoEvents()

            Me.lLinha.Clear()
            Me.lLinha.Append("|M210|")
            If Me.lEmpresa.TipoRegimeTributario.Trim = "R" Then 'Lucro Real
                Me.lLinha.Append("01")  'Codigo de Rec PIS
            ElseIf Me.lEmpresa.TipoRegimeTributario.Trim = "P" Then 'Lucro Presumido
                Me.lLinha.Append("51")  'Codigo de Rec COFINS
            ElseIf Me.lEmpresa.TipoRegimeTributario.Trim = "?" Then
                Me.lLinha.Append("3|")
            End If
            Me.lLinha.Append("|")
            ' Both base fields are taken from lBcDebitoPis.
            Me.lLinha.Append(Format(Me.lBcDebitoPis, "#########0.00"))     'Base de cálculo das contribuições não cumulativas
            Me.lLinha.Append("|")

            Me.lLinha.Append(Format(Me.lBcDebitoPis, "#########0.00"))     'Base de cálculo das contribuições não cumulativas
            Me.lLinha.Append("|")

            If Me.lEmpresa.TipoRegimeTributario.Trim = "R" Then 'Lucro Real
                ' This rate is a literal string and does not go through Format.
                Me.lLinha.Append("1,65")     'Aliquota
            ElseIf Me.lEmpresa.TipoRegimeTributario.Trim = "P" Then
                Me.lLinha.Append("0,65")     'Aliquota
            End If

            Me.lLinha.Append("|")

            Me.lLinha.Append("0") 'Quantidade de Moeda
            Me.lLinha.Append("|")

            Me.lLinha.Append("|")

            Me.lLinha.Append(Format(Me.lVlTotDebitoPis, "#########0.00"))       'Valor do crédito a ser pago por descônto à Secretaria da Receita Federal
            Me.lLinha.Append("|")

            Me.lLinha.Append("0") 'Demais Deduções
            Me.lLinha.Append("|")

            Me.lLinha.Append("0") 'Percentual de Deducao
            Me.lLinha.Append("|")
            Me.lLinha.Append("0") 'Vl contrub desc. 
            Me.lLinha.Append("|")
            Me.lLinha.Append("0") 'Vl contrub desc. a
            Me.lLinha.Append("|")
            Me.lLinha.Append(Format(Me.lVlTotDebitoPis, "#########0.00"))      'Valor do crédito a ser pago por descônto
            Me.lLinha.Append("|")

            Me.lArquivoGravacao.WriteLine(Me.lLinha.ToString)

            Me.lTotalBlocoM += 1
            Me.lTotalM210 += 1

        Catch ex As Exception
            Me.lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroM210 Erro ao gerar registro M210.", Err.Description, "")

        End Try


    End Sub

#End Region

End Class
