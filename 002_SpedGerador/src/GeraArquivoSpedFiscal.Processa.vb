' Builds the SPED Fiscal text file for the period typed on the form, then can upload it and send a
' notification email. PreparaData fills the date boxes with the previous calendar month,
' ValidaCampos checks them, ZeraVariaveis clears the shared totals and flags, and
' ProcessaArquivoSpedFiscal drives the run. The run opens the database connection, creates the
' file and calls the record generators in block order 0, C, D, E, G, H, K, 1 and 9. Along the way
' it sets form-level flags and datasets that later generators read. The counters must be cleared
' first because they are form-level fields that keep their values between runs.
Imports BrabeRio
Imports System.Net.Mail

Partial Public Class GeraArquivoSpedFiscal
    Inherits Form

    ''' <summary>
    ''' Defaults the period to the whole previous month and the inventory date to that month's last
    ''' day. Run on the 15th of a month M: the first Mid turns the text into the 1st of M, and
    ''' AddDays(-1) steps back to the last day of M-1 (say the 31st). That day becomes the final and
    ''' inventory date, and the second Mid rewrites its day to 01 for the start date.
    ''' </summary>
    Private Sub PreparaData()
        Dim lData As String

        lData = Format(Now.Date, "dd/MM/yyyy")
        ' Mid used as a statement overwrites the first two characters in place, so the day becomes
        ' 01; this relies on the day leading the dd/MM/yyyy text.
        Mid(lData, 1, 2) = "01"

        ' Assigning the Date back to the String converts it with the current culture's short date
        ' format. The second Mid below relies on that format also starting with a two-digit day.
        lData = CDate(lData).AddDays(-1)

        txtDataFinal.Text = lData
        txtDataInventario.Text = lData
        ' Kept as a Date field for the ProdutoInventario query, which filters on it rather than on
        ' the text boxes.
        lDataInventario = CDate(lData)

        Mid(lData, 1, 2) = "01"
        txtDataInicial.Text = lData

    End Sub
    ''' <summary>
    ''' Returns True only when both boxes hold dates and the final date is not earlier than the
    ''' initial one; equal dates pass. On the first failure it shows a message, focuses that box and
    ''' returns False without checking the rest.
    ''' </summary>
    Private Function ValidaCampos() As Boolean
        ValidaCampos = False

        If Not IsDate(txtDataInicial.Text) Then
            MessageBox.Show("Informe uma data inicial válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataInicial.Focus()
            Exit Function
        End If

        If Not IsDate(txtDataFinal.Text) Then
            MessageBox.Show("Informe uma data final válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
            Exit Function
        End If

        If CDate(txtDataFinal.Text) < CDate(txtDataInicial.Text) Then
            MessageBox.Show("A data final não pode ser menor que a data inicial.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
            Exit Function
        End If

        ValidaCampos = True

    End Function
    ''' <summary>
    ''' Every total, flag and running value here is a form-level field. It must be reset before each
    ''' generation, or a second run would add onto the figures of the first.
    ''' </summary>
    Private Sub ZeraVariaveis()
        lExisteRegistroBlocoC = False
        lExisteRegistroBlocoD = False

        lVlAjDebitos = 0
        lVlTotDebitos = 0
        lVlSldCredorAnt = 0
        lVlTotCreditos = 0
        lVlTotDed = 0

        Dim Icont As Int16
        ' Clears the four ST arrays up to the length of lVlDevolST, so the other three must be at
        ' least as long. The E200 loop in ProcessaArquivoSpedFiscal reads indexes 0 to 27 of all
        ' four.
        For Icont = 0 To Val(lVlDevolST.Length - 1)
            lVlDevolST(Icont) = 0
            lVlRessarcST(Icont) = 0
            lVlOutCredST(Icont) = 0
            lVlRetencaoST(Icont) = 0
        Next

        lIndiceUfLocal = 0

        lVlSldDevAntST = 0
        lVlSldCredStTran = 0

        lValorTotalEstoque = 0

        lTotalBloco0 = 0

        lTotal0000 = 0
        lTotal0001 = 0
        lTotal0005 = 0
        lTotal0100 = 0
        lTotal0150 = 0
        lTotal0190 = 0
        lTotal0200 = 0
        lTotal0206 = 0
        lTotal0450 = 0
        lTotal0460 = 0
        lTotal0990 = 0

        lTotalBlocoC = 0

        lTotalC001 = 0
        lTotalC100 = 0
        lTotalC105 = 0
        lTotalC110 = 0
        lTotalC170 = 0
        lTotalC171 = 0
        lTotalC190 = 0
        lTotalC195 = 0
        lTotalC197 = 0
        lTotalC300 = 0
        lTotalC310 = 0
        lTotalC320 = 0
        lTotalC321 = 0
        lTotalC350 = 0
        lTotalC370 = 0
        lTotalC390 = 0
        lTotalC400 = 0
        lTotalC405 = 0
        lTotalC410 = 0
        lTotalC420 = 0
        lTotalC425 = 0
        lTotalC460 = 0
        lTotalC470 = 0
        lTotalC490 = 0
        lTotalC500 = 0
        lTotalC590 = 0
        lTotalC990 = 0

        lTotalBlocoD = 0

        lTotalD001 = 0
        lTotalD100 = 0
        lTotalD190 = 0
        lTotalD500 = 0
        lTotalD590 = 0
        lTotalD990 = 0

        lTotalBlocoE = 0

        lTotalE001 = 0
        lTotalE100 = 0
        lTotalE110 = 0
        lTotalE116 = 0
        lTotalE200 = 0
        lTotalE210 = 0
        lTotalE990 = 0

        lTotalBlocoG = 0

        lTotalG001 = 0
        lTotalG990 = 0

        lTotalBlocoH = 0

        lTotalH001 = 0
        lTotalH005 = 0
        lTotalH010 = 0
        lTotalH990 = 0

        lTotalBlocoK = 0

        lTotalK001 = 0
        lTotalK990 = 0

        lTotalBloco1 = 0

        lTotal1001 = 0
        lTotal1010 = 0
        lTotal1300 = 0
        lTotal1310 = 0
        lTotal1320 = 0
        lTotal1350 = 0
        lTotal1360 = 0
        lTotal1370 = 0
        lTotal1600 = 0
        lTotal1990 = 0

        lTotalBloco9 = 0

        lTotal9001 = 0
        lTotal9900 = 0

        lVendeuEmCartao = False

        ' 01/01/0001 marks "no extra period". The block C count query compares against this exact
        ' value to decide whether to widen its date filter.
        lDataExtemporaneaInicial = CDate("01/01/0001")
        lDataExtemporaneaFinal = CDate("01/01/0001")
    End Sub
    ''' <summary>
    ''' Generates the whole file in one pass, calling the generators in block order, so moving a
    ''' call changes the order of the file's contents. Movement, participant and product data are
    ''' loaded between the 0100 and 0150 records. The block C and D presence flags are set before
    ''' C001 and D001 are written.
    ''' </summary>
    Private Sub ProcessaArquivoSpedFiscal()
        ' Cleared first so a failed file creation can be told apart from a success further down.
        lErroGerarArquivo = False

        ZeraVariaveis()

        ' For one company and one start date an extra date range is set. Only the block C note
        ' count below uses it, accepting notes in either range.
        If gFuncoesDiversas.gEmpresaAzure = 99 And txtDataInicial.Text = "01/03/2016" Then
            lDataExtemporaneaInicial = CDate("01/11/2015")
            lDataExtemporaneaFinal = CDate("30/11/2015")
        End If

        lblMensagem.Text = "Aguarde... Criando Arquivo do Sped Fiscal!"
        ' DoEvents lets the label repaint before the long, blocking generation begins.
        Application.DoEvents()

        If gConexaoAzure.AbreConexao Then
            If CriaArquivoSpedFiscal() Then
                GeraRegistro0000()
                GeraRegistro0001()
                GeraRegistro0005()
                GeraRegistro0100()

                PreparaParticipanteMovimento()
                BuscaDados_MovimentoNotaFiscalItem()
                BuscaDados_MovimentoNFeCupom()

                GeraRegistro0150Cliente()
                GeraRegistro0150Fornecedor()
                GeraRegistro0150AdministradoraCartao()

                PreparaProdutoMovimento()
                GeraRegistro0190()
                GeraRegistro0200()
                GeraRegistro0450()

                GeraRegistro0990()

                lSbSQL.Clear()
                lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
                lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")

                ' With company 77, rows stored under company 78 are counted as well; the same pair
                ' of conditions recurs in each query of this method.
                If gFuncoesDiversas.gEmpresaAzure = 77 Then
                    lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("    OR Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                End If

                ' When an extra range is set, a note counts if its entry or exit date falls in the
                ' typed period or in that range. The outer parentheses keep the OR inside the AND
                ' that follows the company filter.
                If lDataExtemporaneaInicial <> CDate("01/01/0001") Then
                    lSbSQL.Append("   AND (([Data da Entrada ou Saida] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("        AND [Data da Entrada ou Saida] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure) + ")")

                    lSbSQL.Append("        OR ([Data da Entrada ou Saida] >= " + gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("        AND [Data da Entrada ou Saida] <= " + gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) + "))")
                Else
                    lSbSQL.Append("   AND [Data da Entrada ou Saida] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND [Data da Entrada ou Saida] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                End If

                If gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "Quantidade") > 0 Then
                    lExisteRegistroBlocoC = True
                End If

                ' Cupons are counted only when no note was found, since one match is enough to
                ' mark block C as present; cancelled cupons are excluded.
                If lExisteRegistroBlocoC = False Then
                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
                    lSbSQL.Append(" FROM MovimentoCupomFiscalCabecalho")

                    If gFuncoesDiversas.gEmpresaAzure = 77 Then
                        lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                        lSbSQL.Append("    OR Empresa = 78 )")
                    Else
                        lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                    End If

                    lSbSQL.Append("   AND Data >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND Data <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND [Cupom Cancelado] = " + gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
                    If gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "Quantidade") > 0 Then
                        lExisteRegistroBlocoC = True
                    End If
                End If

                GeraRegistroC001()

                lSbSQL.Clear()
                ' Notes of models 06, 21, 22, 28 and 29 are joined to their headers on company,
                ' emission date, model, series, number and participant to bring in the header
                ' totals.
                lSbSQL.Append("SELECT MovimentoNotaFiscalAguaEnergia.[Data da Emissao], MovimentoNotaFiscalAguaEnergia.[Codigo do Modelo], ")
                lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.Serie, MovimentoNotaFiscalAguaEnergia.Numero, ")
                lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.[Codigo do Participante], MovimentoNotaFiscalAguaEnergia.[Tipo de Produto], ")
                lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.[Codigo de Consumo], MovimentoNotaFiscalAguaEnergia.[Tipo de Ligacao da Energia], ")
                lSbSQL.Append("MovimentoNotaFiscalAguaEnergia.[Codigo Grupo Tensao da Energia], MovimentoNotaFiscalCabecalho.[Valor Total], ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Valor Produtos]")
                lSbSQL.Append("  FROM MovimentoNotaFiscalAguaEnergia, MovimentoNotaFiscalCabecalho")

                If gFuncoesDiversas.gEmpresaAzure = 77 Then
                    lSbSQL.Append(" WHERE ( MovimentoNotaFiscalAguaEnergia.Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("    OR MovimentoNotaFiscalAguaEnergia.Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE MovimentoNotaFiscalAguaEnergia.Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                End If
                lSbSQL.Append("   AND MovimentoNotaFiscalAguaEnergia.[Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND MovimentoNotaFiscalAguaEnergia.[Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND MovimentoNotaFiscalAguaEnergia.[Codigo do Modelo] IN ( " + gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("28", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure) + " )")
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.Empresa = MovimentoNotaFiscalAguaEnergia.Empresa")
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Data da Emissao] = MovimentoNotaFiscalAguaEnergia.[Data da Emissao]")
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Codigo do Modelo] = MovimentoNotaFiscalAguaEnergia.[Codigo do Modelo]")
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.Serie = MovimentoNotaFiscalAguaEnergia.Serie")
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.Numero = MovimentoNotaFiscalAguaEnergia.Numero")
                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Codigo do Participante] = MovimentoNotaFiscalAguaEnergia.[Codigo do Participante]")
                lSbSQL.Append(" ORDER BY MovimentoNotaFiscalAguaEnergia.[Data da Emissao], MovimentoNotaFiscalAguaEnergia.Numero")
                Dim lDataIni As Date
                Dim lSQL As String = lSbSQL.ToString

                lDsAguaEnergiaTelefone = gConexaoAzure.MontaDS(lSQL, "MovimentoNotaFiscalAguaEnergia")

                ' GeraLoopNfCxxx runs while lDsAguaEnergiaTelefone holds this first result.
                GeraLoopNfCxxx()

                ' The same SQL runs again, so the view below is built on a new dataset rather than
                ' the one GeraLoopNfCxxx worked with.
                lDsAguaEnergiaTelefone = gConexaoAzure.MontaDS(lSQL, "MovimentoNotaFiscalAguaEnergia")

                lDvNotaFiscalEnergia = New DataView
                lDvNotaFiscalEnergia = lDsAguaEnergiaTelefone.Tables(0).DefaultView

                lSbSQL.Clear()
                lSbSQL.Append("[Codigo do Modelo] = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(" OR [Codigo do Modelo] = ")
                lSbSQL.Append(gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))
                ' The view is narrowed to models 21 and 22; any row left marks block D as present.
                lDvNotaFiscalEnergia.RowFilter = lSbSQL.ToString

                If lDvNotaFiscalEnergia.Count > 0 Then
                    lExisteRegistroBlocoD = True
                End If

                lSbSQL.Clear()
                lSbSQL.Append("SELECT MovimentoNotaFiscalCabecalho.[Codigo do Participante], MovimentoNotaFiscalCabecalho.[Codigo do Modelo], ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.Serie, MovimentoNotaFiscalCabecalho.Numero, ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Chave da NFe], MovimentoNotaFiscalCabecalho.[Data da Emissao], ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Valor Total], MovimentoNotaFiscalCabecalho.[Valor Produtos], ")
                lSbSQL.Append("MovimentoNotaFiscalCabecalho.[Valor Desconto], MovimentoNotaFiscalCabecalho.[Tipo de Frete]")
                lSbSQL.Append("  FROM MovimentoNotaFiscalCabecalho")

                If gFuncoesDiversas.gEmpresaAzure = 77 Then
                    lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("    OR Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                End If

                ' For company 83 the transport notes are selected by emission date; all other
                ' companies use the entry or exit date.
                If gFuncoesDiversas.gEmpresaAzure = 83 Then
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[data da emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[data da emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                Else
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Data da Entrada ou Saida] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Data da Entrada ou Saida] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                End If

                lSbSQL.Append("   AND MovimentoNotaFiscalCabecalho.[Codigo do Modelo] IN ( " + gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("07", gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(", " + gFuncoesDiversas.PreparaTexto("57", gFuncoesDiversas.bdEnumAzure) + " )")
                lSbSQL.Append(" ORDER BY MovimentoNotaFiscalCabecalho.[Data da Emissao], MovimentoNotaFiscalCabecalho.Numero")
                lDsNfTransporte = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho")

                ' Either source can set the block D flag. It stays False only when there are no
                ' model 21 or 22 rows and no transport notes.
                If lDsNfTransporte.Tables(0).Rows.Count > 0 Then
                    lExisteRegistroBlocoD = True
                End If

                GeraRegistroD001()

                ' D100 needs transport rows, while D500 runs whenever the flag is set, even when
                ' only the model 21 or 22 rows set it.
                If lExisteRegistroBlocoD And lDsNfTransporte.Tables(0).Rows.Count > 0 Then
                    lDataIni = CDate(txtDataInicial.Text)
                    GeraRegistroD100(lDataIni)
                End If

                If lExisteRegistroBlocoD Then
                    lDataIni = CDate(txtDataInicial.Text)
                    GeraRegistroD500(lDataIni)
                End If

                GeraRegistroD990()
                GeraRegistroE001()
                GeraRegistroE100()
                GeraRegistroE110()

                Dim ICont As Int32
                ' Writes an E200 and E210 pair only for indexes where at least one of the four ST
                ' values is nonzero. An index with all four at zero gets no records.
                For ICont = 0 To 27
                    If lVlDevolST(ICont) <> 0 Or lVlRessarcST(ICont) <> 0 Or lVlOutCredST(ICont) <> 0 Or lVlRetencaoST(ICont) <> 0 Then
                        GeraRegistroE200(ICont)
                        GeraRegistroE210(ICont)
                    End If
                Next ICont

                GeraRegistroE990()
                GeraRegistroG001()
                GeraRegistroG990()

                ' When inventory is not requested, lValorTotalEstoque keeps the 0 from
                ' ZeraVariaveis and H010 is skipped below. The sum takes only positive quantities
                ' on lDataInventario, with each line rounded to two decimals before adding.
                If chkbGeraInventario.Checked = True Then
                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT SUM(ROUND(Quantidade * [Preco de Custo],2)) AS Total")
                    lSbSQL.Append(" FROM ProdutoInventario")

                    If gFuncoesDiversas.gEmpresaAzure = 77 Then
                        lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                        lSbSQL.Append("    OR Empresa = 78 )")
                    Else
                        lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString)
                    End If
                    lSbSQL.Append("   AND Data = " + gFuncoesDiversas.PreparaData(lDataInventario, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND Quantidade > 0")
                    lValorTotalEstoque = gConexaoAzure.BuscaDecimal(lSbSQL.ToString, "Total")
                End If

                GeraRegistroH001()
                GeraRegistroH005()

                If lValorTotalEstoque > 0 Then
                    GeraRegistroH010()
                End If

                GeraRegistroH990()

                ' Block K is written only when the final date's year is 2016 or later.
                If Year(txtDataFinal.Text) >= 2016 Then
                    GeraRegistroK001()
                    GeraRegistroK990()
                End If

                GeraRegistro1001()

                ' A final date in 2012 qualifies only from month 7 on. Any date from 2013
                ' qualifies through the second condition, whatever the month.
                If (Year(CDate(txtDataFinal.Text)) >= 2012 And Month(CDate(txtDataFinal.Text)) >= 7) _
                Or (Year(CDate(txtDataFinal.Text)) >= 2013) Then
                    GeraRegistro1010()
                End If

                ' LMC records are added only when requested on the form.
                If chkbGeraLMC.Checked = True Then
                    GeraLoopLmc1xxx()
                End If

                GeraRegistro1600()
                GeraRegistro1990()
                ' The 9 block is written after every other record has been produced.
                GeraRegistro9001()
                GeraRegistro9900Loop()
                GeraRegistro9990()
                GeraRegistro9999()
            Else
                lErroGerarArquivo = True
            End If

            ' Closed whether or not the file was created.
            gConexaoAzure.FechaConexao()
        Else
            ' On connection failure the method shows the error and logs it. End then terminates
            ' the application, so nothing below runs.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ".ProcessaArquivoSpedFiscal Erro ao conectar com o Azure.", "", "")
            End
        End If

        If lErroGerarArquivo Then
            MessageBox.Show("Não foi possível gerar o arquivo do Sped Fiscal!", "Erro ao gerar arquivo.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Arquivo Gerado com Sucesso!", "Fim de Processamento.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' Runs after the result message, on both outcomes.
        FechaArquivoSpedFiscal()

        lblMensagem.Text = ""
        Application.DoEvents()

        ' Captured before the upload and email, so the elapsed time shown at the end covers only
        ' generation.
        Dim lHoraFinal As Date = TimeOfDay

        If Not lErroGerarArquivo Then
            ' The upload button is enabled only after a successful generation. The connection is
            ' reopened here because it was closed after generation.
            btnUpload.Enabled = True

            If gConexaoAzure.AbreConexao Then
                If UploadArquivo() Then

                    ' With the checkbox set, the email goes out without asking. Otherwise the user
                    ' is asked, with No as the default button.
                    If chkEnviarEmail.Checked Then
                        EnviarEmail()
                    Else
                        If MessageBox.Show("Deseja enviar o email notificando o upload?", "Confirmação de Envio de Email", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                            EnviarEmail()
                        End If
                    End If

                End If

                gConexaoAzure.FechaConexao()
            End If
        End If

        ' Shows the start and end times and the difference between lHoraInicial and lHoraFinal in
        ' minutes.
        MessageBox.Show("Hora Inicial: " + Format(lHoraInicial, "HH:mm:ss") + vbNewLine + "Hora Final: " + Format(lHoraFinal, "HH:mm:ss") + vbNewLine _
                        + "Tempo Gasto: " + DateDiff(DateInterval.Minute, lHoraInicial, lHoraFinal).ToString + " em minutos.", "Tempo Gasto", MessageBoxButtons.OK)

    End Sub

End Class
