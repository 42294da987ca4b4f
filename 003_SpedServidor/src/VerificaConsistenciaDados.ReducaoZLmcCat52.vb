Imports System.Data.SqlClient

Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

    Private Const LINHA_SEPARADORA As String = "------------------------------------------------------------------------------------------------"
    Private Const FORMATO_VALOR As String = "##,###,##0.00"

#Region "Redução Z"

    ''' <summary>
    ''' Compares each ECF's Redução Z of the period with its cupom items.
    ''' </summary>
    Private Sub ConsisteReducaoZ()
        Dim lNumeroECF As Int16

        LeReducaoZ()

        lArquivoGravacao.WriteLine(vbNewLine & LINHA_SEPARADORA & vbNewLine & "REDUÇÃO Z X CUPOM FISCAL ITEM")
        For lNumeroECF = 1 To 10
            ComparaTributacao(lNumeroECF)
        Next

    End Sub

    ''' <summary>
    ''' Loads lDsReducaoZ with the period's reductions, under the column names that ComparaTributacao
    ''' and ComparaArquivoCat52Cabecalho read; the Redução Z and CAT 52 checks each call it.
    ''' </summary>
    Private Sub LeReducaoZ()
        lblMensagem.Text = "Aguarde... Lendo MovimentoReducaoZ..."
        Application.DoEvents()

        lSbSQL.Clear()
        lSbSQL.Append("SELECT [ECF Numero], Data, [Contador de Reducoes Z], [Contagem de Operacao Final], [Contagem de Reinicio de Operacao], ")
        lSbSQL.Append("[ICMS 7] AS ICMS7, [ICMS 12] AS ICMS12, [ICMS 13] AS ICMS13, [ICMS 17] AS ICMS17, [ICMS 19] AS ICMS19, [ICMS 25] AS ICMS25, ")
        lSbSQL.Append("Isentas, [Substituicao Tributaria] AS Substituicao, [Nao Incidencia] AS NaoIncidencia")
        lSbSQL.Append(" FROM MovimentoReducaoZ")
        lSbSQL.Append(" WHERE Empresa = @Empresa AND Data >= @DataInicial AND Data <= @DataFinal")
        lSbSQL.Append(" ORDER BY [ECF Numero], Data")
        lDsReducaoZ = MontaDsAzureParametros(lSbSQL.ToString, "MovimentoReducaoZ")
    End Sub

#End Region

#Region "LMC do Cliente"

    ''' <summary>
    ''' For each day and fuel of the client's LMC: the measured opening stock plus the day's entries
    ''' less the pumps' outflow is the book stock, which the next day's measurement must confirm. A gap
    ''' above 0.6% of the book stock (the loss or gain the LMC accepts) is written as a divergence.
    ''' </summary>
    Private Sub CriticaLmcCliente()
        Dim lConexao As cConexaoSgp
        Dim lDv As DataView
        Dim lIndice As Integer
        Dim lData As Date
        Dim lTipo As String
        Dim lEntrada, lSaida, lEscritural, lDiferenca As Decimal
        Dim lFechamento As Object

        Try
            lConexao = ObtenhaConexao()
            lConexao.AbreConexao()

            lblMensagem.Text = "Aguarde... Lendo Medição, Entrada e Saída de Combustível do LMC..."
            Application.DoEvents()

            ' The measurement of the day after the period closes its last day.
            lDsMedicaoCombustivel = SomaLmcCliente("Medicao_Combustivel_LMC", "Quantidade", lDataFinal.AddDays(1))
            lDsEntradaCombustivel = SomaLmcCliente("Entrada_Combustivel_LMC", "Quantidade", lDataFinal)
            lDsVendaCombustivelLMC = SomaLmcCliente("Movimento_Bomba_LMC", "[Quantidade da Saida]", lDataFinal)
            lConexao.FechaConexao()

            lArquivoGravacao.WriteLine(vbNewLine & LINHA_SEPARADORA & vbNewLine & "CRÍTICA DO LMC (CLIENTE)" & vbNewLine &
                                       "   Data    Comb.      Abertura       Entrada         Saída    Escritural    Fechamento     Diferença")

            lDv = lDsMedicaoCombustivel.Tables(0).DefaultView
            For lIndice = 0 To lDv.Count - 1
                lData = lDv(lIndice)("Data")
                lTipo = lDv(lIndice)("Tipo de Combustivel").ToString.Trim
                lFechamento = QuantidadeLmc(lDsMedicaoCombustivel, lTipo, lData.AddDays(1))
                If lData > lDataFinal OrElse IsDBNull(lFechamento) Then Continue For

                lEntrada = If(IsDBNull(QuantidadeLmc(lDsEntradaCombustivel, lTipo, lData)), 0, QuantidadeLmc(lDsEntradaCombustivel, lTipo, lData))
                lSaida = If(IsDBNull(QuantidadeLmc(lDsVendaCombustivelLMC, lTipo, lData)), 0, QuantidadeLmc(lDsVendaCombustivelLMC, lTipo, lData))
                lEscritural = lDv(lIndice)("Quantidade") + lEntrada - lSaida
                lDiferenca = lFechamento - lEscritural
                If Math.Abs(lDiferenca) > Math.Abs(lEscritural) * 0.006D Then
                    lArquivoGravacao.WriteLine(String.Format("{0:dd/MM/yyyy} {1,-4}{2,14:" & FORMATO_VALOR & "}{3,14:" & FORMATO_VALOR & "}{4,14:" & FORMATO_VALOR & "}{5,14:" & FORMATO_VALOR & "}{6,14:" & FORMATO_VALOR & "}{7,14:" & FORMATO_VALOR & "} *",
                                                             lData, lTipo, lDv(lIndice)("Quantidade"), lEntrada, lSaida, lEscritural, lFechamento, lDiferenca))
                End If
            Next

        Catch ex As Exception
            MessageBox.Show("Erro ao fazer crítica do LMC (Cliente)." & vbCrLf & "Erro:" & Err.Description, "Erro Desconhecido!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".CriticaLmcCliente Erro desconhecido.", Err.Description, "")
        End Try

    End Sub

    ''' <summary>
    ''' Each pump's opening reading must equal its closing reading of the day before (the day before the
    ''' period is read for the first day). Every break is written with the gap.
    ''' </summary>
    Private Sub CriticaEncerranteLmcBomba()
        Dim lConexao As cConexaoSgp
        Dim lDv As DataView
        Dim lIndice As Integer

        Try
            lConexao = ObtenhaConexao()
            lConexao.AbreConexao()

            lblMensagem.Text = "Aguarde... Lendo Abertura/Encerrantes de Bombas..."
            Application.DoEvents()

            lDv = MontaDsSgpParametros("SELECT Data, [Codigo da Bomba], [Tipo de Combustivel], Abertura, Encerrante FROM Movimento_Bomba_LMC" &
                                       " WHERE Empresa = ? AND Data >= ? AND Data <= ? ORDER BY [Codigo da Bomba], [Tipo de Combustivel], Data",
                                       gFuncoesDiversas.gEmpresaBD, lDataInicial.AddDays(-1), lDataFinal).Tables(0).DefaultView
            lConexao.FechaConexao()

            lArquivoGravacao.WriteLine(vbNewLine & LINHA_SEPARADORA & vbNewLine & "ENCERRANTE DO LMC X BOMBA (CLIENTE)" & vbNewLine &
                                       "   Data    Comb. Bomba  Encerrante Anterior      Abertura     Diferença")
            For lIndice = 1 To lDv.Count - 1
                If lDv(lIndice)("Codigo da Bomba") = lDv(lIndice - 1)("Codigo da Bomba") AndAlso
                   lDv(lIndice)("Tipo de Combustivel") = lDv(lIndice - 1)("Tipo de Combustivel") AndAlso
                   lDv(lIndice)("Abertura") <> lDv(lIndice - 1)("Encerrante") Then
                    lArquivoGravacao.WriteLine(String.Format("{0:dd/MM/yyyy} {1,-4}{2,6}{3,21:" & FORMATO_VALOR & "}{4,14:" & FORMATO_VALOR & "}{5,14:" & FORMATO_VALOR & "} *",
                                                             lDv(lIndice)("Data"), lDv(lIndice)("Tipo de Combustivel").ToString.Trim, lDv(lIndice)("Codigo da Bomba"),
                                                             lDv(lIndice - 1)("Encerrante"), lDv(lIndice)("Abertura"), lDv(lIndice)("Abertura") - lDv(lIndice - 1)("Encerrante")))
                End If
            Next

        Catch ex As Exception
            MessageBox.Show("Erro ao fazer crítica do encerrante do LMC x Bomba (Cliente)." & vbCrLf & "Erro:" & Err.Description, "Erro Desconhecido!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ".CriticaEncerranteLmcBomba Erro desconhecido.", Err.Description, "")
        End Try

    End Sub

    ''' <summary>Sums pCampo of the client's pTabela per day and fuel, from lDataInicial to pDataFinal.</summary>
    Private Function SomaLmcCliente(ByVal pTabela As String, ByVal pCampo As String, ByVal pDataFinal As Date) As DataSet
        Return MontaDsSgpParametros("SELECT Data, [Tipo de Combustivel], SUM(" & pCampo & ") AS Quantidade FROM " & pTabela &
                                    " WHERE Empresa = ? AND Data >= ? AND Data <= ? GROUP BY Data, [Tipo de Combustivel] ORDER BY Data, [Tipo de Combustivel]",
                                    gFuncoesDiversas.gEmpresaBD, lDataInicial, pDataFinal)
    End Function

    ''' <summary>The day's quantity of one fuel in a SomaLmcCliente result; DBNull when it has none.</summary>
    Private Function QuantidadeLmc(ByVal pDs As DataSet, ByVal pTipo As String, ByVal pData As Date) As Object
        Return pDs.Tables(0).Compute("SUM(Quantidade)", "TRIM([Tipo de Combustivel]) = '" & pTipo & "' AND Data = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
    End Function

#End Region

#Region "Linhas do relatório"

    ''' <summary>One line of the record counts central database x client database; "CABECALHO" writes the heading.</summary>
    Private Sub GeraLinhaBdAzureXCliente(ByVal pDescricao As String, ByVal pQtdAzure As Integer, ByVal pQtdCliente As Integer)
        If pDescricao = "CABECALHO" Then
            lArquivoGravacao.WriteLine(vbNewLine & LINHA_SEPARADORA & vbNewLine & "REGISTROS BD CLIENTE X AZURE" & vbNewLine &
                                       "Descrição                                         Azure   Cliente DIVERGENCIA")
        Else
            lArquivoGravacao.WriteLine(String.Format("{0,-45}{1,10}{2,10} {3}", pDescricao, pQtdAzure, pQtdCliente, If(pQtdAzure <> pQtdCliente, "*** " & (pQtdAzure - pQtdCliente).ToString, "")))
        End If
    End Sub

    ''' <summary>One line of the SGP cupom header x item check; "CABECALHO" writes the heading.</summary>
    Private Sub GeraLinhaCriticaCabecalhoEItemCupom(ByVal pTitulo As String, ByVal pValorCab As Decimal, ByVal pValorItem As Decimal, ByVal pDiferenca As String,
                                                    ByVal pCupom As Integer, ByVal pData As Date, ByVal pEcf As Integer)
        If pTitulo = "CABECALHO" Then
            lArquivoGravacao.WriteLine(vbNewLine & LINHA_SEPARADORA & vbNewLine & CUPOM_CABECALHO_ITEM_SGP.ToUpper & " (SGP)" & vbNewLine &
                                       "Crítica                   ECF   Cupom       Data    Cabeçalho         Item    Diferença")
        Else
            lArquivoGravacao.WriteLine(String.Format("{0,-24}{1,5}{2,8} {3,10}{4,13:" & FORMATO_VALOR & "}{5,13:" & FORMATO_VALOR & "}{6,13}",
                                                     pTitulo, pEcf, pCupom, If(pData = Nothing, "", Format(pData, "dd/MM/yyyy")), pValorCab, pValorItem, pDiferenca))
        End If
    End Sub

    ''' <summary>One pump of the LMC closing readings; "CABECALHO" writes the heading, pMarca "*" a divergence.</summary>
    Private Sub GeraLinhaCriticaDemonstracaoEncerranteLMC(ByVal pTipoCombustivel As String, ByVal pCodigoBomba As Short, ByVal pAbertura As Decimal,
                                                          ByVal pEncerrante As Decimal, ByVal pTotal As Decimal, ByVal pMarca As String)
        If pTipoCombustivel = "CABECALHO" Then
            lArquivoGravacao.WriteLine(vbNewLine & LINHA_SEPARADORA & vbNewLine & "DEMONSTRAÇÃO DOS ENCERRANTES DO LMC (CLIENTE)" & vbNewLine &
                                       "Comb. Bomba       Abertura     Encerrante    Total Saída    Diferença")
        Else
            lArquivoGravacao.WriteLine(String.Format("{0,-5}{1,6}{2,15:" & FORMATO_VALOR & "}{3,15:" & FORMATO_VALOR & "}{4,15:" & FORMATO_VALOR & "}{5,13} {6}",
                                                     pTipoCombustivel, pCodigoBomba, pAbertura, pEncerrante, pTotal,
                                                     If(pMarca = "*", Format(pEncerrante - pAbertura - pTotal, FORMATO_VALOR), ""), pMarca))
        End If
    End Sub

#End Region

#Region "CAT52"

    ''' <summary>
    ''' The one-character ECF model code of the CAT52 file name. Only the code of the default name
    ''' (BEJ40471.17B) is known: "J". A one-character model is taken as the code itself.
    ''' </summary>
    Private Function DefineModeloImpressora(ByVal pModelo As String) As String
        If pModelo.Trim.Length = 1 Then Return pModelo.Trim.ToUpper
        Return "J"
    End Function

    ''' <summary>
    ''' The CAT52 file of one ECF and day, looked for as AlteraCupomPeloCat52 does (name from the serial,
    ''' then serial characters 11-15, then a file picked by the user, whose folder serves the next days).
    ''' Empty when the user picks none.
    ''' </summary>
    Private Function ArquivoCat52(ByVal pNumeroECF As Int16, ByVal pData As Date) As String
        Dim lDataArquivo As String = Cat52ConverteDiaBema(pData.Day) & Cat52ConverteDiaBema(pData.Month) & Cat52ConverteDiaBema(CShort(Format(pData, "yy")))
        Dim lDiretorio As String = "\Arquivos_SpedCerrado\"
        Dim lNomeArquivo As String = Mid(lEquipamentoECF.NumeroSerie, 1, 2) & DefineModeloImpressora(lEquipamentoECF.ModeloEquipamento.Trim) &
                                     Mid(lEquipamentoECF.NumeroSerie, lEquipamentoECF.NumeroSerie.Trim.Length - 4, 5) & "." & lDataArquivo

        If lNovoDiretorioCat52 <> "" Then
            lDiretorio = lNovoDiretorioCat52
            lNomeArquivo = Mid(lNovoArquivoCat52, 1, lNovoArquivoCat52.Length - 3) & lDataArquivo
        End If
        If Not System.IO.File.Exists(lDiretorio & lNomeArquivo) Then Mid(lNomeArquivo, 4, 5) = Mid(lEquipamentoECF.NumeroSerie, 11, 5)
        If System.IO.File.Exists(lDiretorio & lNomeArquivo) Then Return lDiretorio & lNomeArquivo

        OpenFileDialog1.Filter = "Arquivo Cat52 (*.*) |*.*"
        OpenFileDialog1.FileName = lNomeArquivo
        OpenFileDialog1.Title = "Selecione o Arquivo CAT52 da ECF: " & pNumeroECF.ToString & " NS da ECF: " & lEquipamentoECF.NumeroSerie & " do Dia: " & pData.Day.ToString
        If OpenFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return ""
        lNovoArquivoCat52 = OpenFileDialog1.SafeFileName
        lNovoDiretorioCat52 = Mid(OpenFileDialog1.FileName, 1, OpenFileDialog1.FileName.Length - lNovoArquivoCat52.Length)
        Return OpenFileDialog1.FileName
    End Function

    ''' <summary>
    ''' Imports the cupons of the period's CAT52 files (ECF 1 to 10, day by day) into the client's SGP:
    ''' Movimento_Cupom_Fiscal (one row per item, with its cupom's values) and Movimento_Cupom_Fiscal_Item.
    ''' A day that already has cupons of the ECF is replaced only if the user agrees. The central
    ''' database is read (company and ECFs) and closed before any question, since the code box's
    ''' LostFocus reopens and closes it when a dialog takes the focus.
    ''' </summary>
    Private Sub GeraCupomPeloCat52()
        Dim lNumeroECF As Int16
        Dim lEquipamentos As New List(Of cEquipamentoECF)
        Dim lData As Date
        Dim lArquivo As String
        Dim lQtdCupons As Integer = 0

        If Not ValidaCampos() Then Exit Sub
        lDataInicial = CDate(txtDataInicial.Text)
        lDataFinal = CDate(txtDataFinal.Text)

        If Not gConexaoAzure.AbreConexao() Then
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraCupomPeloCat52 Erro ao conectar com o Azure.")
            End
        End If

        DefineEmpresa(cboEmpresa.SelectedValue)
        For lNumeroECF = 1 To 10
            ' An ECF not found keeps NumeroCaixa 0 and is skipped below.
            lEquipamentos.Add(New cEquipamentoECF)
            lEquipamentos(lNumeroECF - 1).LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lNumeroECF)
        Next
        gConexaoAzure.FechaConexao()

        If AbreBdSgp() Then
            For Each lEquipamentoECF In lEquipamentos
                lNumeroECF = lEquipamentoECF.NumeroCaixa
                If lNumeroECF = 0 Then Continue For
                If lEquipamentoECF.DataInativacao <> Nothing AndAlso lEquipamentoECF.DataInativacao <= lDataInicial Then Continue For
                lNovoArquivoCat52 = ""
                lNovoDiretorioCat52 = ""

                lData = lDataInicial
                While lData <= lDataFinal
                    lblMensagem.Text = "Aguarde... Importando Cupons do CAT52 da ECF: " & lNumeroECF.ToString & " do Dia: " & Format(lData, "dd/MM/yyyy")
                    Application.DoEvents()

                    lArquivo = ArquivoCat52(lNumeroECF, lData)
                    If lArquivo = "" Then Exit While

                    If lSgpMovCupomFiscal.QtdCuponsData(gFuncoesDiversas.gEmpresaBD, lNumeroECF, lData, lData) > 0 Then
                        If MessageBox.Show("Já existem cupons da ECF: " & lNumeroECF.ToString & " do dia " & Format(lData, "dd/MM/yyyy") & " no SGP." & vbNewLine & "Deseja substituí-los?",
                                           "Cupons Existentes!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                            lSgpMovCupomFiscal.ExcluirDatas(gFuncoesDiversas.gEmpresaBD, lNumeroECF, lData, lData)
                            lSgpMovCupomFiscalItem.ExcluirDatas(gFuncoesDiversas.gEmpresaBD, lNumeroECF, lData, lData)
                            lQtdCupons += ImportaArquivoCat52(lNumeroECF, lData, lArquivo)
                        End If
                    Else
                        lQtdCupons += ImportaArquivoCat52(lNumeroECF, lData, lArquivo)
                    End If
                    lData = lData.AddDays(1)
                End While
            Next
            lConexaoSgp.FechaConexao()
            lblMensagem.Text = ""
            MessageBox.Show("Importação dos Cupons do Cat52 concluída!" & vbNewLine & "Cupons importados: " & lQtdCupons.ToString, "Importação Concluída!", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Erro ao conectar com banco do cliente.", "Erro de Conexão com bd Cliente.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraCupomPeloCat52 Erro ao conectar com o bd do Cliente.", "", "")
        End If

    End Sub

    ''' <summary>
    ''' Reads one CAT52 file as AlteraCupomPeloCat52 does and writes each E15 item with its E14 cupom.
    ''' Returns the number of cupons (E14) read.
    ''' </summary>
    Private Function ImportaArquivoCat52(ByVal pNumeroECF As Int16, ByVal pData As Date, ByVal pArquivo As String) As Integer
        Dim lCupons As New Dictionary(Of Integer, String)
        Dim lCat52, lCupom As String

        Using lArquivo As New System.IO.StreamReader(pArquivo, System.Text.Encoding.Default)
            While lArquivo.Peek <> -1
                lCat52 = lArquivo.ReadLine
                If Mid(lCat52, 1, 3) = "E01" Then
                    If Mid(lCat52, 99, 14) <> lEmpresa.CNPJ Then
                        MessageBox.Show("O arquivo " & pArquivo & " não se refere ao CNPJ da empresa selecionada.", "CNPJ Divergente!", MessageBoxButtons.OK, MessageBoxIcon.Stop)
                        Exit While
                    End If
                ElseIf Mid(lCat52, 1, 3) = "E14" Then
                    ' The cupom number of E14 is at 53-58, the one of its E15 items at 47-52.
                    lCupons(CInt(Mid(lCat52, 53, 6))) = lCat52
                ElseIf Mid(lCat52, 1, 3) = "E15" Then
                    If lCupons.TryGetValue(CInt(Mid(lCat52, 47, 6)), lCupom) Then
                        If Not IncluiCupomCat52(pNumeroECF, pData, lCupom, lCat52) Then
                            MessageBox.Show("Erro ao incluir o ítem " & Mid(lCat52, 59, 3) & " do cupom " & Mid(lCat52, 47, 6) & " no SGP.", "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    End If
                ElseIf Mid(lCat52, 1, 3) > "E15" Then
                    Exit While
                End If
            End While
        End Using

        Return lCupons.Count
    End Function

    ''' <summary>
    ''' Writes one CAT52 item (pItem, E15) of its cupom (pCupom, E14). The product code (E15 62-75) may
    ''' be a code of the former system, converted by ConversaoProdutoDePara; the SGP product gives group,
    ''' fuel and tax rate. Values: cupom discount 81-93, net 109-122, cancelled 123; item quantity 176-182
    ''' (3 decimals), unit price 186-193 (2 decimals when 267 is "2", else 3), net 210-223, cancelled 231.
    ''' </summary>
    Private Function IncluiCupomCat52(ByVal pNumeroECF As Int16, ByVal pData As Date, ByVal pCupom As String, ByVal pItem As String) As Boolean
        Dim lCodigoProduto As Integer = CInt(Val(Mid(pItem, 62, 14)))
        Dim lAchouProduto As Boolean

        If lSgpConversaoProdutoDePara.LocalizarCodigoSistemaAnterior(lCodigoProduto.ToString) Then lCodigoProduto = lSgpConversaoProdutoDePara.CodigoCerrado
        lAchouProduto = lSgpProduto.LocalizarCodigo(lCodigoProduto)

        With lSgpMovCupomFiscal
            .Empresa = gFuncoesDiversas.gEmpresaBD
            .CodigoEcf = pNumeroECF
            .NumeroCupom = CInt(Mid(pItem, 47, 6))
            .Data = pData
            .DataCupom = pData
            .Ordem = CShort(Mid(pItem, 59, 3))
            .Periodo = ""
            .TipoMovimento = ""
            .NumeroCheque = ""
            .Telefone = ""
            .Nome = ""
            .CPFCNPJ = ""
            .CodigoProduto = lCodigoProduto
            .Quantidade = CLng(Mid(pItem, 176, 7)) / 1000
            .ValorUnitario = CLng(Mid(pItem, 186, 8)) / If(Mid(pItem, 267, 1) = "2", 100, 1000)
            .ValorTotal = CLng(Mid(pItem, 210, 14)) / 100
            .ItemCancelado = (Mid(pItem, 231, 1) = "S")
            .ValorDesconto = CLng(Mid(pCupom, 81, 13)) / 100
            .ValorRecebido = CLng(Mid(pCupom, 109, 14)) / 100
            .CupomCancelado = (Mid(pCupom, 123, 1) = "S")
            .CodigoAliquota = If(lAchouProduto, lSgpProduto.CodigoAliquota, 0)
            .CodigoGrupo = If(lAchouProduto, lSgpProduto.CodigoGrupo, 0)
            .TipoCombustivel = If(lAchouProduto, lSgpProduto.TipoCombustivel, "")

            lSgpMovCupomFiscalItem.Empresa = .Empresa
            lSgpMovCupomFiscalItem.CodigoEcf = .CodigoEcf
            lSgpMovCupomFiscalItem.NumeroCupom = .NumeroCupom
            lSgpMovCupomFiscalItem.Data = .Data
            lSgpMovCupomFiscalItem.Ordem = .Ordem
            lSgpMovCupomFiscalItem.CodigoProduto = .CodigoProduto
            lSgpMovCupomFiscalItem.Quantidade = .Quantidade
            lSgpMovCupomFiscalItem.ValorUnitario = .ValorUnitario
            lSgpMovCupomFiscalItem.ValorTotal = .ValorTotal
            lSgpMovCupomFiscalItem.ItemCancelado = .ItemCancelado
            lSgpMovCupomFiscalItem.CodigoAliquota = .CodigoAliquota
            lSgpMovCupomFiscalItem.CodigoGrupo = .CodigoGrupo
            lSgpMovCupomFiscalItem.TipoCombustivel = .TipoCombustivel
        End With

        Return lSgpMovCupomFiscal.Incluir() AndAlso lSgpMovCupomFiscalItem.Incluir()
    End Function

#End Region

#Region "Ferramentas"

    ''' <summary>
    ''' Two passes over the period: every item of a cancelled cupom is cancelled; then a cupom whose
    ''' items are all cancelled is cancelled itself.
    ''' </summary>
    Private Sub LoopCorrigeCupomItemCancelado()
        Dim lIndice As Integer
        Dim lDv As DataView
        Dim lChave As Func(Of Integer, String) = Function(i) lDv(i)("Codigo da ECF") & "|" & lDv(i)("Data") & "|" & lDv(i)("Numero do Cupom")

        lDv = MontaDsAzureParametros("SELECT [Codigo da ECF], Data, [Numero do Cupom] FROM MovimentoCupomFiscalCabecalho" &
                                     " WHERE Empresa = @Empresa AND Data >= @DataInicial AND Data <= @DataFinal AND [Cupom Cancelado] = @Cancelado" &
                                     " ORDER BY [Codigo da ECF], Data, [Numero do Cupom]", "MovimentoCupomFiscalCabecalho", "@Cancelado", True).Tables(0).DefaultView
        For lIndice = 0 To lDv.Count - 1
            lblMensagem.Text = "Aguarde... Cancelando ítens dos cupons cancelados... " & (lIndice + 1).ToString & "/" & lDv.Count
            Application.DoEvents()
            If Not lMovimentoCupomFiscalItem.Cancelar(gFuncoesDiversas.gEmpresaAzure, CShort(lDv(lIndice)("Codigo da ECF")), CInt(lDv(lIndice)("Numero do Cupom")), CDate(lDv(lIndice)("Data")), 0) Then
                MessageBox.Show("Erro ao cancelar os ítens do cupom " & lDv(lIndice)("Numero do Cupom").ToString, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Next

        ' One row per cupom and flag; False sorts first, so a cupom whose first row is True has no live item.
        lDv = MontaDsAzureParametros("SELECT [Codigo da ECF], Data, [Numero do Cupom], [Item Cancelado] FROM MovimentoCupomFiscalItem" &
                                     " WHERE Empresa = @Empresa AND Data >= @DataInicial AND Data <= @DataFinal" &
                                     " GROUP BY [Codigo da ECF], Data, [Numero do Cupom], [Item Cancelado]" &
                                     " ORDER BY [Codigo da ECF], Data, [Numero do Cupom], [Item Cancelado]", "MovimentoCupomFiscalItem").Tables(0).DefaultView
        For lIndice = 0 To lDv.Count - 1
            lblMensagem.Text = "Aguarde... Cancelando cupons com todos os ítens cancelados... " & (lIndice + 1).ToString & "/" & lDv.Count
            Application.DoEvents()
            If lDv(lIndice)("Item Cancelado") AndAlso (lIndice = 0 OrElse lChave(lIndice - 1) <> lChave(lIndice)) Then
                If Not lMovimentoCupomFiscalCabecalho.Cancelar(gFuncoesDiversas.gEmpresaAzure, CShort(lDv(lIndice)("Codigo da ECF")), CInt(lDv(lIndice)("Numero do Cupom")), CDate(lDv(lIndice)("Data"))) Then
                    MessageBox.Show("Erro ao cancelar o cupom " & lDv(lIndice)("Numero do Cupom").ToString, "Erro de Integridade!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Next
        lblMensagem.Text = ""
        MessageBox.Show("Processamento concluído com sucesso!", "Fim de Processamento!", MessageBoxButtons.OK, MessageBoxIcon.Information)

    End Sub

#End Region

#Region "Consultas com parâmetros"

    ''' <summary>
    ''' Runs SQL on the central database with its values as parameters: @Empresa, @DataInicial and
    ''' @DataFinal (the period in lDataInicial/lDataFinal), then the name/value pairs in pParametros.
    ''' </summary>
    Private Function MontaDsAzureParametros(ByVal pSQL As String, ByVal pNomeTabela As String, ByVal ParamArray pParametros() As Object) As DataSet
        Dim lDs As New DataSet
        Try
            Dim lComando As New SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
            lComando.Parameters.AddWithValue("@Empresa", gFuncoesDiversas.gEmpresaAzure)
            lComando.Parameters.AddWithValue("@DataInicial", lDataInicial)
            lComando.Parameters.AddWithValue("@DataFinal", lDataFinal)
            For lIndice As Integer = 0 To pParametros.Length - 2 Step 2
                lComando.Parameters.AddWithValue(pParametros(lIndice), pParametros(lIndice + 1))
            Next
            Call New SqlDataAdapter(lComando).Fill(lDs, pNomeTabela)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".MontaDsAzureParametros Erro desconhecido.", Err.Description, pSQL)
        End Try
        Return lDs
    End Function

    ''' <summary>Runs SQL on the client's SGP (opened through cConexaoSgp) with pParametros for its "?" in order.</summary>
    Private Function MontaDsSgpParametros(ByVal pSQL As String, ByVal ParamArray pParametros() As Object) As DataSet
        Dim lDs As New DataSet
        Dim lComando As New OleDb.OleDbCommand(pSQL, gBdFuncoesDiversas.gConnSgp)
        For Each lValor As Object In pParametros
            lComando.Parameters.AddWithValue("?", lValor)
        Next
        Call New OleDb.OleDbDataAdapter(lComando).Fill(lDs)
        Return lDs
    End Function

#End Region

End Class
