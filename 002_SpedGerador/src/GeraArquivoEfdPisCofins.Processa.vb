' Builds the SPED Contribuições (PIS/COFINS) text file for the date range typed on the form, then
' optionally uploads it and sends a notification email. ProcessaArquivoSpedFiscal drives the whole
' run: it creates the file, opens the database connection, calls the record writers block by block
' (0, A, C, D, F, M, 1 and finally 9), and uses count queries and shared DataSets to decide
' whether blocks C and D have movement. The two Prepara methods fill the shared lists
' lListaParticipante and lListaProduto for one company per call, reporting failure only through
' lErroGerarArquivo and the log. Every method reuses the shared lSbSQL buffer, so each clears it
' before building a new statement.
Imports VB = Microsoft.VisualBasic

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

    'Flag para identificar se ocorreu erro na gravação do arquivo.

    'Classes de Consulta de Banco de Dados.

    'Lista com o Código do Participante referente ao movimento de notas no período.

    'Lista com o Código do Produto referente ao movimento de notas no período.

    'Hora em que iniciou o processamento.

    'Instância das Classes de Negócios.

    'Monta Conjuntos de Dados.

    'Monta Visões.

    Private Sub ProcessaArquivoSpedFiscal()
        ' Taken after the file is closed and before any upload, so the elapsed time shown at the
        ' end does not include the upload or email steps.
        Dim lHoraFinal As Date

        Dim lSQL As String = ""

        ' Accumulates the water, energy and telephone notes of every company visited in the block
        ' C loop; it stays Nothing until the first company's query returns, and later becomes the
        ' source for the block D check.
        Dim lDsBlocoD As DataSet = Nothing

        'Inicia o processo de gerar arquivo.
        lErroGerarArquivo = False

        'Zera as variáveis.
        ZeraVariaveis()

        'Mostra mensagem aguardando.
        lblMensagem.Text = "Aguarde... Criando Arquivo do Sped Fiscal Contribuições (PIS/COFINS)!"

        ' Lets the form repaint so the waiting message is visible before the long, UI-blocking
        ' generation starts.
        Application.DoEvents()

        'Cria arquivo do SPED Fiscal.
        If CriaArquivoSpedFiscal() Then

            'Abre conexão com o banco de dados.
            If gConexaoAzure.AbreConexao() Then

                'Estrutura de arquivo de documentos fiscais I.
                GeraRegistro0000()
                GeraRegistro0001()
                GeraRegistro0100()

                GeraRegistro0110()

                GeraRegistro0140()

                GeraRegistro0990()

                'Estrutura de arquivo de documentos fiscais II.
                GeraRegistroA001()

                GeraRegistroA990()

                'Verifica se existe movimento para o bloco C em alguma das empresas.
                For lIndice As Integer = 1 To lQtdEmpresa

                    ' Index 1 is always the company in gEmpresaAzure; indexes 2 to lQtdEmpresa
                    ' pass lIndice - 1 with lFiliais to RetiraString. For lQtdEmpresa = 3 the
                    ' codes come from gEmpresaAzure, then RetiraString(1, lFiliais), then
                    ' RetiraString(2, lFiliais).
                    If lIndice = 1 Then
                        lCodigoEmpresa = gFuncoesDiversas.gEmpresaAzure
                    Else
                        lCodigoEmpresa = CShort(gFuncoesDiversas.RetiraString(CShort(lIndice - 1), lFiliais))
                    End If

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
                    lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")

                    ' When gEmpresaAzure is 77, rows of company 78 are counted together with the
                    ' current company in every iteration; the same OR pattern repeats in each
                    ' query of this file.
                    If gFuncoesDiversas.gEmpresaAzure = 77 Then
                        lSbSQL.Append(" WHERE ( Empresa = " + lCodigoEmpresa.ToString)
                        lSbSQL.Append("    OR Empresa = 78 )")
                    Else
                        lSbSQL.Append(" WHERE Empresa = " + lCodigoEmpresa.ToString)
                    End If

                    ' The typed dates are converted with CDate and formatted by PreparaData for
                    ' the Azure database; both bounds are inclusive.
                    lSbSQL.Append("   AND [Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND [Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))

                    ' Block C counts as having movement as soon as any company has at least one
                    ' note issued in the period; Exit For stops checking the remaining companies
                    ' and skips the coupon count below.
                    If gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "Quantidade") > 0 Then
                        lExisteRegistroBlocoC = True
                        Exit For
                    End If

                    ' Reached only when this company had no notes; non-cancelled coupons in the
                    ' same period also make block C count as having movement. In this method the
                    ' flag is only ever set to True.
                    If Not lExisteRegistroBlocoC Then

                        lSbSQL.Clear()
                        lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
                        lSbSQL.Append(" FROM MovimentoCupomFiscalCabecalho")

                        If gFuncoesDiversas.gEmpresaAzure = 77 Then
                            lSbSQL.Append(" WHERE ( Empresa = " + lCodigoEmpresa.ToString)
                            lSbSQL.Append("    OR Empresa = 78 )")
                        Else
                            lSbSQL.Append(" WHERE Empresa = " + lCodigoEmpresa.ToString)
                        End If

                        lSbSQL.Append("   AND Data >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                        lSbSQL.Append("   AND Data <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                        lSbSQL.Append("   AND [Cupom Cancelado] = " + gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))

                        If gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "Quantidade") > 0 Then
                            lExisteRegistroBlocoC = True
                            Exit For
                        End If

                    End If

                Next

                'Estrutura de arquivo de documentos fiscais III.
                GeraRegistroC001()

                ' Second pass over the same company list: each company gets its C010 record, its
                ' utility notes are loaded, and its note records are generated unless a zeroed
                ' file was requested.
                For lIndice As Integer = 1 To lQtdEmpresa

                    If lIndice = 1 Then
                        lCodigoEmpresa = gFuncoesDiversas.gEmpresaAzure
                    Else
                        lCodigoEmpresa = CShort(gFuncoesDiversas.RetiraString(CShort(lIndice - 1), lFiliais))
                    End If

                    GeraRegistroC010(lCodigoEmpresa)

                    'Monta o SQL para buscar as notas de água, energia e telefone.
                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT MovimentoNotaFiscalAguaEnergia.[Data da Emissao], MovimentoNotaFiscalAguaEnergia.[Codigo do Modelo], ")
                    lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.Serie, MovimentoNotaFiscalAguaEnergia.Numero, ")
                    lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.[Codigo do Participante], MovimentoNotaFiscalAguaEnergia.[Tipo de Produto], ")
                    lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.[Codigo de Consumo], MovimentoNotaFiscalAguaEnergia.[Tipo de Ligacao da Energia], ")
                    lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.[Codigo Grupo Tensao da Energia], MovimentoNotaFiscalCabecalho.[Valor Total], ")
                    lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Valor Produtos]")
                    lSbSQL.Append("  FROM MovimentoNotaFiscalAguaEnergia, MovimentoNotaFiscalCabecalho")

                    If gFuncoesDiversas.gEmpresaAzure = 77 Then
                        lSbSQL.Append(" WHERE ( MovimentoNotaFiscalAguaEnergia.Empresa = " + lCodigoEmpresa.ToString)
                        lSbSQL.Append("    OR MovimentoNotaFiscalAguaEnergia.Empresa = 78 )")
                    Else
                        lSbSQL.Append(" WHERE MovimentoNotaFiscalAguaEnergia.Empresa = " + lCodigoEmpresa.ToString)
                    End If

                    lSbSQL.Append("   AND MovimentoNotaFiscalAguaEnergia.[Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND MovimentoNotaFiscalAguaEnergia.[Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND MovimentoNotaFiscalAguaEnergia.[Codigo do Modelo] IN ( " + gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("28", gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure) + " )")
                    ' Each utility row is joined to its note header on company, issue date, model,
                    ' series, number and participant, so only notes with a matching header are
                    ' returned, carrying the header's total and products values.
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.Empresa = MovimentoNotaFiscalAguaEnergia.Empresa")
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Data da Emissao] = MovimentoNotaFiscalAguaEnergia.[Data da Emissao]")
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Codigo do Modelo] = MovimentoNotaFiscalAguaEnergia.[Codigo do Modelo]")
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.Serie = MovimentoNotaFiscalAguaEnergia.Serie")
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.Numero = MovimentoNotaFiscalAguaEnergia.Numero")
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Codigo do Participante] = MovimentoNotaFiscalAguaEnergia.[Codigo do Participante]")
                    lSbSQL.Append(" ORDER BY MovimentoNotaFiscalAguaEnergia.[Data da Emissao], MovimentoNotaFiscalAguaEnergia.Numero")

                    lSQL = lSbSQL.ToString

                    ' Reassigned on every iteration, so GeraLoopNfCxxx sees only the result of
                    ' this company's query.
                    lDsAguaEnergiaTelefone = gConexaoAzure.MontaDS(lSQL, "MovimentoNotaFiscalAguaEnergia")

                    ' The first result is copied rather than referenced, so the Merge calls on
                    ' later iterations add rows to lDsBlocoD without writing into the DataSet that
                    ' lDsAguaEnergiaTelefone points to.
                    If lDsBlocoD Is Nothing Then
                        lDsBlocoD = lDsAguaEnergiaTelefone.Copy()
                    Else
                        lDsBlocoD.Merge(lDsAguaEnergiaTelefone)
                    End If

                    ' With the zeroed-file option checked, C010 is still written for each company
                    ' but the per-document records from GeraLoopNfCxxx are skipped.
                    If Not chkbGeraZerado.Checked Then
                        GeraLoopNfCxxx(CShort(lCodigoEmpresa.ToString))
                    End If

                Next

                GeraRegistroC990()

                'Verifica se existem notas de energia e telefone para o bloco D.
                lDsAguaEnergiaTelefone = lDsBlocoD

                lDvNotaFiscalEnergia = New DataView
                lDvNotaFiscalEnergia = lDsAguaEnergiaTelefone.Tables(0).DefaultView

                lSbSQL.Clear()
                lSbSQL.Append("[Codigo do Modelo] = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(" OR [Codigo do Modelo] = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))

                ' Only models 21 and 22 among the merged rows turn block D on here; if the merged
                ' rows hold only models 06 and 28, Count is 0 and the flag is left as it was.
                lDvNotaFiscalEnergia.RowFilter = lSbSQL.ToString

                If lDvNotaFiscalEnergia.Count > 0 Then
                    lExisteRegistroBlocoD = True
                End If

                'Monta o SQL para buscar as notas fiscais de transporte.
                lSbSQL.Clear()
                ' Transport documents are read only for the company in gEmpresaAzure (plus 78 when
                ' it is 77), not for each branch in lFiliais, and the result is kept in
                ' lDsNfTransporte.
                lSbSQL.Append("SELECT MovimentoNotaFiscalCabecalho.[Codigo do Participante], MovimentoNotaFiscalCabecalho.[Codigo do Modelo], ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.Serie, MovimentoNotaFiscalCabecalho.Numero, ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Chave da NFe], MovimentoNotaFiscalCabecalho.[Data da Emissao], ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Valor Total], MovimentoNotaFiscalCabecalho.[Valor Produtos], ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Valor Desconto], MovimentoNotaFiscalCabecalho.[Tipo de Frete]")
                lSbSQL.Append("  FROM MovimentoNotaFiscalCabecalho")

                If gFuncoesDiversas.gEmpresaAzure = 77 Then
                    lSbSQL.Append(" WHERE ( MovimentoNotaFiscalCabecalho.Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("    OR MovimentoNotaFiscalCabecalho.Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE MovimentoNotaFiscalCabecalho.Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                End If

                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Codigo do Modelo] IN ( " + gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("57", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(" )")
                lSbSQL.Append(" ORDER BY MovimentoNotaFiscalCabecalho.[Data da Emissao], MovimentoNotaFiscalCabecalho.Numero")

                lSQL = lSbSQL.ToString

                lDsNfTransporte = gConexaoAzure.MontaDS(lSQL, "MovimentoNotaFiscalCabecalho")

                ' Either source can turn block D on: a single transport note is enough even when
                ' the utility filter found nothing.
                If lDsNfTransporte.Tables(0).Rows.Count > 0 Then
                    lExisteRegistroBlocoD = True
                End If

                'Estrutura de arquivo de documentos fiscais IV.
                GeraRegistroD001()
                GeraRegistroD990()

                'Estrutura de arquivo de documentos fiscais VI.
                GeraRegistroF001()
                GeraRegistroF990()

                'Estrutura de arquivo de Apuração Pis e Cofins.
                GeraRegistroM001()
                GeraRegistroM100()
                GeraRegistroM200()
                GeraRegistroM210()
                GeraRegistroM400()
                GeraRegistroM500()
                GeraRegistroM600()
                GeraRegistroM610()
                GeraRegistroM800()
                GeraRegistroM990()

                GeraRegistro1001()
                GeraRegistro1990()

                'Estrutura de arquivo de Controle.
                GeraRegistro9001()
                ' The 9-block calls come last, after every other record of the file has been
                ' requested.
                GeraRegistro9900Loop()
                GeraRegistro9990()
                GeraRegistro9999()

                'Fecha a conexão com o banco de dados.
                gConexaoAzure.FechaConexao()

            Else

                ' On a failed connection the message and log are written and End then stops the
                ' whole application at once, so FechaArquivoSpedFiscal, the final messages and
                ' everything after this point do not run.
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gFuncoesDiversas.CriaLog(Me.GetType.Name + ".ProcessaArquivoSpedFiscal Erro ao conectar com o Azure.", "", "")

                End

            End If


        Else

            ' Reached when CriaArquivoSpedFiscal returns False; no record writer is called, but
            ' the file close below still runs.
            lErroGerarArquivo = True

        End If

        ' The flag is also set by the catch blocks of PreparaParticipanteMovimento and
        ' PreparaProdutoMovimento, so a failed query there, if it happens before this point,
        ' produces the failure message even though generation ran to the end.
        If lErroGerarArquivo Then

            MessageBox.Show("Não foi possível gerar o arquivo do Sped Fiscal Contribuições (Pis/Cofins)!", "Erro ao gerar arquivo.", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Else

            MessageBox.Show("Arquivo Sped Fiscal Contribuições (Pis/Cofins) Gerado com Sucesso!", "Fim de Processamento.", MessageBoxButtons.OK, MessageBoxIcon.Information)

        End If

        'Fecha o arquivo do Sped Fiscal.
        FechaArquivoSpedFiscal()

        'Retira mensagem da tela.
        lblMensagem.Text = ""

        ' Repaints the cleared label before the upload and the time summary.
        Application.DoEvents()

        'Grava hora do final do arquivo.
        lHoraFinal = TimeOfDay

        'Verifica se ocorreu erro na criação do arquivo.
        If Not lErroGerarArquivo Then

            'Ativa o botão de upload do arquvio.
            btnUpload.Enabled = True

            'Verifica se foi transmitido o upload do arquivo
            gConexaoAzure.AbreConexao()
            ' The connection was closed after record generation, so it is reopened for the upload
            ' and closed again after the email step, whatever UploadArquivo returns.
            If UploadArquivo() Then

                ' With the checkbox ticked the email goes out without asking.
                If chkEnviarEmail.Checked Then

                    'Faz envio de email.
                    EnviarEmail()

                Else

                    ' Without the checkbox the user is asked; No is the default button, so
                    ' pressing Enter skips the email.
                    If MessageBox.Show("Deseja enviar o email notificando o upload?", "Confirmação de Envio de Email", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

                        'Faz envio de email.
                        EnviarEmail()

                    End If

                End If

            End If
            gConexaoAzure.FechaConexao()

        End If


        ' DateDiff with DateInterval.Minute reports whole minutes with the fraction dropped:
        ' 10:00:00 to 10:04:59 shows 4. This box appears on every path that reaches here, success
        ' or failure.
        MessageBox.Show("Hora Inicial: " + Format(lHoraInicial, "HH:mm:ss") + vbCrLf +
                        "Hora Final: " + Format(lHoraFinal, "HH:mm:ss") + vbCrLf +
                        "Tempo Gasto: " + CStr(DateDiff(DateInterval.Minute, lHoraInicial, lHoraFinal)) + " em minutos.", "Tempo Gasto", MessageBoxButtons.OK)

    End Sub

    ''' <summary>
    ''' Fills lListaParticipante with the participant codes of the notes of pEmpresa in the form's
    ''' period; GROUP BY returns each code once and ORDER BY sorts them, and the list is cleared on
    ''' every call, so it holds distinct ascending codes for this company only.
    ''' </summary>
    Private Sub PreparaParticipanteMovimento(ByVal pEmpresa As Short)
        Dim lIndice As Short

        Dim lDvParticipanteMovimento As New DataView

        Dim lDvFatura As New DataView

        Try

            'Monta o SQL para buscar os participantes envolvidos no periodo.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo do Participante]")
            lSbSQL.Append("  FROM MovimentoNotaFiscalCabecalho")

            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString)
            End If

            lSbSQL.Append("   AND [Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Documents of models 2D and 02 and cancelled notes contribute no participant.
            lSbSQL.Append("   AND [Codigo do Modelo] <> " + gFuncoesDiversas.PreparaTexto("2D", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] <> " + gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " + gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))

            ' Unless the company flag EntradaCombustivelSpedContribuicao is set, notes that are
            ' both entries and fuel are left out; a fuel note that is not an entry, or an entry
            ' without fuel, still counts.
            If Not lEmpresa.EntradaCombustivelSpedContribuicao Then
                lSbSQL.Append("   AND NOT ( Entrada = " + gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("             AND Combustivel = " + gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure) + " )")
            End If


            ' For company 99 every entry note is dropped, leaving only non-entry notes; this
            ' stacks with the fuel rule above.
            If pEmpresa = 99 Then
                lSbSQL.Append("   AND NOT Entrada = " + gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            End If

            lSbSQL.Append(" GROUP BY [Codigo do Participante]")
            lSbSQL.Append(" ORDER BY [Codigo do Participante]")

            'Cria o DataView com os dados retornados.
            lDvParticipanteMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView
            lListaParticipante.Clear()

            'Adiciona os participantes no arrayList.
            If lDvParticipanteMovimento.Count > 0 Then
                ' lIndice is a Short, so CShort of Count - 1 overflows once the view has more than
                ' 32768 rows; the exception lands in the catch below.
                For lIndice = 0 To CShort(lDvParticipanteMovimento.Count - 1)
                    lListaParticipante.Add(lDvParticipanteMovimento.Item(lIndice).Item("Codigo do Participante"))
                Next
            End If

            lDvParticipanteMovimento.Dispose()

        Catch ex As Exception

            ' No rethrow: the failure surfaces only through lErroGerarArquivo and the log entry,
            ' which records the SQL text being run, and lListaParticipante may be left empty or
            ' partly filled.
            lErroGerarArquivo = True

            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".PreparaParticipanteMovimento Erro não identificado.", Err.Description, "lSbSQL=" + lSbSQL.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Fills lListaProduto for pEmpresa from two sources in turn: note items first, then
    ''' non-cancelled coupon items, both restricted to the form's period. The list is cleared only
    ''' before the first source, so coupon codes are appended after note codes.
    ''' </summary>
    Private Sub PreparaProdutoMovimento(ByVal pEmpresa As Short)
        Dim lIndice As Short

        Dim lDvMovimento As New DataView

        ' Holds the last code added from the note items, used to skip repeats; because it starts
        ' at 0, a first row with product code 0 is treated as already added.
        Dim lProdutoAnterior As Short = 0

        Try

            'Monta o SQL para buscar os produtos envolvidos no periodo.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT MovimentoNotaFiscalItem.[Codigo do Produto], MovimentoNotaFiscalItem.[Codigo do Modelo], MovimentoNotaFiscalItem.Saida")
            lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
            lSbSQL.Append("  LEFT JOIN Produto ON ( MovimentoNotaFiscalItem.Empresa = Produto.Empresa ")
            lSbSQL.Append("                   AND MovimentoNotaFiscalItem.[Codigo do Produto] = Produto.Codigo )")

            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( MovimentoNotaFiscalItem.Empresa = " + pEmpresa.ToString)
                lSbSQL.Append("    OR MovimentoNotaFiscalItem.Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE MovimentoNotaFiscalItem.Empresa = " + pEmpresa.ToString)
            End If

            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            ' Excluded from the note items: model 2D, entry items with a tank number above 0, and
            ' the models in the NOT IN list, which the block C loop and the block D query read
            ' separately.
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Codigo do Modelo] <> " + gFuncoesDiversas.PreparaTexto("2D", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND NOT ( MovimentoNotaFiscalItem.Entrada = " + gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("             AND MovimentoNotaFiscalItem.[Numero do Tanque] > 0 )")
            lSbSQL.Append("   AND MovimentoNotaFiscalItem.[Codigo do Modelo] NOT IN ( " + gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("28", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure) + " )")
            ' Grouping by product, model and Saida can return several rows for one product, one
            ' per model/Saida pair; ORDER BY keeps them adjacent, which lets the single
            ' lProdutoAnterior comparison below remove the repeats.
            lSbSQL.Append(" GROUP BY MovimentoNotaFiscalItem.[Codigo do Produto], MovimentoNotaFiscalItem.[Codigo do Modelo], MovimentoNotaFiscalItem.Saida")
            lSbSQL.Append(" ORDER BY MovimentoNotaFiscalItem.[Codigo do Produto], MovimentoNotaFiscalItem.[Codigo do Modelo], MovimentoNotaFiscalItem.Saida")

            'Cria o DataView com os dados retornados.
            lDvMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView
            lListaProduto.Clear()

            'Adiciona os produtos no arrayList.
            If lDvMovimento.Count > 0 Then
                For lIndice = 0 To CShort(lDvMovimento.Count - 1)

                    'Verifica se é uma Nota de Consumo e se é uma saída, para adicionar apenas os itens que
                    'tem o impacto no estoque (Bloco H).
                    If lDvMovimento.Item(lIndice).Item("Codigo do Modelo") = "55" And lDvMovimento.Item(lIndice).Item("Saida") = True Then

                        'Verifica se o item já foi adicionado.
                        If lProdutoAnterior <> lDvMovimento.Item(lIndice).Item("Codigo do Produto") Then

                            'Lê a tabela de produtos.
                            If lProduto.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lDvMovimento.Item(lIndice).Item("Codigo do Produto")) Then

                                ' lProdutoAnterior moves only when the lookup succeeds, so a
                                ' product not found on a 55 exit row can still be added by a later
                                ' row of the same product; for product 12 with rows (55, exit, not
                                ' found) then (another model, not exit), 12 is added once, from
                                ' the second row.
                                lProdutoAnterior = lDvMovimento.Item(lIndice).Item("Codigo do Produto")

                                lListaProduto.Add(lDvMovimento.Item(lIndice).Item("Codigo do Produto"))

                            End If

                        End If

                    Else

                        'Verifica se o item já foi adicionado.
                        If lProdutoAnterior <> lDvMovimento.Item(lIndice).Item("Codigo do Produto") Then

                            lProdutoAnterior = lDvMovimento.Item(lIndice).Item("Codigo do Produto")

                            lListaProduto.Add(lDvMovimento.Item(lIndice).Item("Codigo do Produto"))

                        End If

                    End If

                Next
            End If

            lDvMovimento.Dispose()

            'Monta o SQL para buscar os produtos envolvidos no periodo.
            lSbSQL.Clear()
            ' Coupon items give one row per product through GROUP BY, restricted to non-cancelled
            ' items in the same period.
            lSbSQL.Append("SELECT [Codigo do Produto]")
            lSbSQL.Append("  FROM MovimentoCupomFiscalItem")

            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + pEmpresa.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString)
            End If

            lSbSQL.Append("   AND Data >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Item Cancelado] = " + gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" GROUP BY [Codigo do Produto]")
            lSbSQL.Append(" ORDER BY [Codigo do Produto]")

            'Cria o DataView com os dados retornados.
            lDvMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView

            'Adiciona os produtos no arrayList.
            If lDvMovimento.Count > 0 Then
                For lIndice = 0 To CShort(lDvMovimento.Count - 1)

                    ' Added without comparing against the codes already taken from the notes, so a
                    ' product in both sources appears twice: note codes 5, 9 and coupon codes 9,
                    ' 12 give 5, 9, 9, 12.
                    lListaProduto.Add(lDvMovimento.Item(lIndice).Item("Codigo do Produto"))

                Next
            End If

            lDvMovimento.Dispose()

        Catch ex As Exception

            ' As in PreparaParticipanteMovimento, the error is only flagged and logged with the
            ' SQL in progress; lListaProduto keeps whatever was added before the failure.
            lErroGerarArquivo = True

            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".PreparaProdutoMovimento Erro não identificado.", Err.Description, "lSbSQL=" + lSbSQL.ToString)

        End Try

    End Sub

End Class
