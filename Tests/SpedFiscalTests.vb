Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' GeraArquivoSpedFiscal (EFD ICMS/IPI) driven as a user does: the form is shown, filled and OK is
''' pressed. Test company 101, one month (the previous one, the form's default) of made-up data.
''' Under MONO_IOMAP=all the file "c:\Arquivos_SpedCerrado\X" lands in ./c:/Arquivos_SpedCerrado/X.
''' </summary>
Public Class SpedFiscalTests
    Implements IDisposable

    Private Const CNPJ As String = "11222333000101"
    Private ReadOnly lIni As Date = New Date(Today.Year, Today.Month, 1).AddMonths(-1)
    Private ReadOnly lFim As Date = New Date(Today.Year, Today.Month, 1).AddDays(-1)
    Private ReadOnly lDia As Date = New Date(Today.Year, Today.Month, 1).AddMonths(-1).AddDays(4)
    Private ReadOnly lPasta As New DirectoryInfo("c:/Arquivos_SpedCerrado")

    Private Shared Sub Executa(pSQL As String)
        Using lConn As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("banco_principal").ConnectionString)
            lConn.Open()
            Call New SqlCommand(pSQL, lConn).ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function D(pData As Date) As String
        Return "'" & pData.ToString("yyyy-MM-dd") & "'"
    End Function

    Private Sub Limpa()
        For Each lTabela In {"Fornecedor", "Produto", "MovimentoNotaFiscalCabecalho", "MovimentoNotaFiscalItem", "EquipamentoECF", "MovimentoCupomFiscalCabecalho",
                             "MovimentoCupomFiscalItem", "MovimentoReducaoZ", "MovimentoBico", "MedicaoCombustivel", "EntradaCombustivel", "ProdutoInventario",
                             "AdministradoraCartao", "MovimentoCartao", "MovimentoApuracaoICMS", "MovimentoUploadSped", "MovimentoNotaFiscalAguaEnergia"}
            Executa("DELETE FROM " & lTabela & " WHERE Empresa = 101")
        Next
        Executa("DELETE FROM Empresa WHERE Codigo = 101")
        Executa("DELETE FROM Contabilista WHERE Codigo = 101")
        Executa("DELETE FROM CidadeIBGE WHERE Codigo = '101'")
        Executa("DELETE FROM UnidadeMedida WHERE Codigo IN ('L101', 'U101')")
        If lPasta.Exists Then Array.ForEach(lPasta.GetFiles("*" & CNPJ & "*"), Sub(f) f.Delete())
    End Sub

    Public Sub New()
        Limpa()
        lPasta.Create()
        Executa("INSERT INTO Empresa (Codigo, [Razao Social], [Nome Fantasia], CNPJ, Estado, Cidade, [Inscricao Estadual], [Tipo de Empresa Posto], [Codigo do Contabilista]) " &
                "VALUES (101, 'POSTO TESTE 101 LTDA', 'POSTO 101', '" & CNPJ & "', 'GO', 'CIDADE TESTE 101', '101101101', 1, 101)")
        Executa("INSERT INTO Contabilista (Codigo, Nome, CPF, CRC, Estado, Cidade) VALUES (101, 'CONTADOR 101', '10110110101', 'GO-101', 'GO', 'CIDADE TESTE 101')")
        Executa("INSERT INTO CidadeIBGE (Codigo, Nome, UF) VALUES ('101', 'CIDADE TESTE 101', 'GO')")
        Executa("INSERT INTO UnidadeMedida (Codigo, Descricao) VALUES ('L101', 'LITRO 101'), ('U101', 'UNIDADE 101')")
        Executa("INSERT INTO Fornecedor (Empresa, Codigo, Nome, CNPJ, Estado, Cidade) VALUES (101, 1, 'DISTRIBUIDORA 101', '99888777000101', 'GO', 'CIDADE TESTE 101')")
        Executa("INSERT INTO Produto (Empresa, Codigo, Nome, Unidade, [Tipo de Combustivel], [Codigo NCM], [Tipo de Produto]) VALUES (101, 1, 'GASOLINA COMUM', 'L101', 'G', '27101259', 0), (101, 2, 'OLEO LUBRIFICANTE', 'U101', '', '27101932', 10), " &
                "(101, 3, 'OLEO DIESEL S10', 'L101', 'D', '27101921', 0)")
        ' An entry note (model 55) of two items: oil taxed at 17% and petrol with ICMS ST.
        Executa("INSERT INTO MovimentoNotaFiscalCabecalho (Empresa, Entrada, [Codigo do Participante], [Codigo do Modelo], Serie, Numero, [Chave da NFe], [Data da Emissao], [Data da Entrada ou Saida], " &
                "[Valor Total], [Forma de Pagamento], [Valor Produtos], [Tipo de Frete], [Valor BC ICMS], [Valor ICMS]) VALUES (101, 1, 1, '55', '1', '1001', '5201', " & D(lDia) & ", " & D(lDia) & ", 150, '0', 150, '9', 100, 17)")
        Executa("INSERT INTO MovimentoNotaFiscalItem (Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante], Ordem, Entrada, [Movimentacao Fisica], CFOP, [Codigo do Produto], " &
                "[Valor Unitario], Quantidade, [Valor Total], [CST do ICMS], [Valor BC ICMS], [Aliquota ICMS], [Valor ICMS], [Data da Entrada]) VALUES " &
                "(101, " & D(lDia) & ", '55', '1', '1001', 1, 1, 1, 1, '1102', 2, 10, 10, 100, 0, 100, 17, 17, " & D(lDia) & "), " &
                "(101, " & D(lDia) & ", '55', '1', '1001', 1, 2, 1, 1, '1652', 1, 5, 10, 50, 60, 0, 0, 0, " & D(lDia) & ")")
        ' A third item refunds 5,00 of ICMS ST (CFOP 1603).
        Executa("INSERT INTO MovimentoNotaFiscalItem (Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante], Ordem, Entrada, CFOP, [Codigo do Produto], " &
                "[CST do ICMS], [Valor ICMS ST], [Data da Entrada]) VALUES (101, " & D(lDia) & ", '55', '1', '1001', 1, 3, 1, '1603', 2, 60, 5, " & D(lDia) & ")")
        ' An outgoing item (model 55) of diesel, a fuel no other movement has, and a gas bill (model 28).
        Executa("INSERT INTO MovimentoNotaFiscalItem (Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante], Ordem, Saida, CFOP, [Codigo do Produto], " &
                "Quantidade, [Valor Total], [Data da Entrada]) VALUES (101, " & D(lDia) & ", '55', '1', '3001', 1, 1, 1, '5656', 3, 10, 50, " & D(lDia) & ")")
        Executa("INSERT INTO MovimentoNotaFiscalCabecalho (Empresa, Entrada, [Codigo do Participante], [Codigo do Modelo], Serie, Numero, [Data da Emissao], [Data da Entrada ou Saida], " &
                "[Valor Total], [Valor Produtos], [Agua Energia Gas Telefone]) VALUES (101, 1, 1, '28', '1', '2001', " & D(lDia) & ", " & D(lDia) & ", 40, 40, 'G')")
        Executa("INSERT INTO MovimentoNotaFiscalAguaEnergia (Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante]) VALUES (101, " & D(lDia) & ", '28', '1', '2001', 1)")
        ' A cupom of petrol with a surcharge of 2,00 (and of oil, below), its ECF and its reduction Z.
        Executa("INSERT INTO EquipamentoECF (Empresa, [Codigo do Modelo], [Modelo do Equipamento], [Numero de Serie], [Numero do Caixa]) VALUES (101, '2D', 'ECF 101', 'SERIE101', 1)")
        Executa("INSERT INTO MovimentoCupomFiscalCabecalho (Empresa, [Codigo da ECF], [Numero do Cupom], Data, [Data do Cupom], [Valor Recebido]) VALUES (101, 1, 501, " & D(lDia) & ", " & D(lDia) & ", 60)")
        Executa("INSERT INTO MovimentoCupomFiscalItem (Empresa, [Codigo da ECF], [Numero do Cupom], Data, Ordem, [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Tipo de Combustivel], " &
                "[Unidade de Medida], [CST ICMS], CFOP, [Valor do Acrescimo]) VALUES (101, 1, 501, " & D(lDia) & ", 1, 1, 6, 10, 60, 'G', 'L101', 60, '5656', 2)")
        ' An item of oil on the same cupom, with its PIS and COFINS bases.
        Executa("INSERT INTO MovimentoCupomFiscalItem (Empresa, [Codigo da ECF], [Numero do Cupom], Data, Ordem, [Codigo do Produto], [Valor Unitario], Quantidade, [Valor Total], [Unidade de Medida], " &
                "[CST ICMS], CFOP, [Valor PIS], [Aliquota PIS], [Valor COFINS], [Aliquota COFINS]) VALUES (101, 1, 501, " & D(lDia) & ", 2, 2, 10, 2, 20, 'U101', 60, '5656', 20, 1.65, 20, 7.6)")
        Executa("INSERT INTO MovimentoReducaoZ (Empresa, Data, Numero, [ECF Numero], [Contagem de Operacao Inicial], [Contagem de Operacao Final], [Totalizador Geral Final], [Valor Contabil], " &
                "[Substituicao Tributaria], [Contador de Reducoes Z]) VALUES (101, " & D(lDia) & ", 1, 1, 501, 501, 1060, 60, 60, 1)")
        ' LMC: a measurement every day through the day after the month, a delivery and two days of sales.
        Executa("INSERT INTO MedicaoCombustivel (Empresa, Data, [Codigo do Tanque], [Tipo de Combustivel], Quantidade) VALUES " &
                String.Join(", ", Enumerable.Range(0, (lFim - lIni).Days + 2).Select(Function(i) "(101, " & D(lIni.AddDays(i)) & ", 1, 'G', " & (5000 - 10 * i) & ")")))
        Executa("INSERT INTO EntradaCombustivel (Empresa, Data, [Codigo do Tanque], [Tipo de Combustivel], Quantidade) VALUES (101, " & D(lDia) & ", 1, 'G', 500)")
        Executa("INSERT INTO MovimentoBico (Empresa, Data, [Codigo do Bico], [Tipo de Combustivel], [Codigo do Produto], [Codigo do Tanque], [Leitura Inicial], [Leitura Final], Venda) VALUES " &
                "(101, " & D(lDia) & ", 1, 'G', 1, 1, 100, 110, 10), (101, " & D(lDia.AddDays(1)) & ", 1, 'G', 1, 1, 110, 120, 10)")
        Executa("INSERT INTO AdministradoraCartao (Empresa, Codigo, Nome, CNPJ, Estado, Cidade) VALUES (101, 7, 'CARTOES 101', '77666555000101', 'GO', 'CIDADE TESTE 101')")
        Executa("INSERT INTO MovimentoCartao (Empresa, [Data de Emissao], [Codigo da ADM], Valor, Credito) VALUES (101, " & D(lDia) & ", 7, 30, 1), (101, " & D(lDia) & ", 7, 20, 0)")
        Executa("INSERT INTO ProdutoInventario (Empresa, Data, Codigo, Quantidade, [Preco de Custo]) VALUES (101, " & D(lFim) & ", 1, 1000.5, 5.1234), (101, " & D(lFim) & ", 2, 7, 12.345)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Limpa()
    End Sub

    ''' <summary>Shows the form, picks company 101 and the dates, presses OK and answers the dialogs.</summary>
    Private Function Gera(pDataInicial As Date, pDataFinal As Date) As List(Of String)
        Using lOk As New Dialogos("OK"), lNao As New Dialogos("Não"), lForm As New SpedGerador.GeraArquivoSpedFiscal
            lForm.Show()
            lForm.cboEmpresa.SelectedValue = CShort(101)
            lForm.txtDataInicial.Text = pDataInicial.ToString("dd/MM/yyyy")
            lForm.txtDataFinal.Text = pDataFinal.ToString("dd/MM/yyyy")
            lForm.chkbGeraInventario.Checked = True
            lForm.btnOk.PerformClick()
            lForm.btnSair.Select()
            lForm.Close()
            Return lOk.Mensagens.Concat(lNao.Mensagens).ToList
        End Using
    End Function

    <Fact>
    Public Sub GeraArquivoComBlocosETotaisConsistentes()
        Dim lMensagens = Gera(lIni, lFim)

        Assert.Contains(lMensagens, Function(m) m.Contains("Arquivo Gerado com Sucesso!"))
        Dim lArquivo = Assert.Single(lPasta.GetFiles("Sped_*" & CNPJ & "_O_" & lIni.ToString("yyyy-MM") & "_POSTO TESTE 101 LTDA.TXT"))
        Dim lLinhas = File.ReadAllLines(lArquivo.FullName)
        Dim lReg = Function(r As String) lLinhas.Where(Function(l) l.StartsWith("|" & r & "|")).ToList

        Assert.Equal("|0000|008|0|" & lIni.ToString("ddMMyyyy") & "|" & lFim.ToString("ddMMyyyy") & "|POSTO TESTE 101 LTDA|" & CNPJ & "||GO|101101101|101|||A|1|", lLinhas(0))
        Dim lDiaTxt = lDia.ToString("ddMMyyyy")
        Assert.Equal("|C100|0|1|1|55|00|1|1001|5201|" & lDiaTxt & "|" & lDiaTxt & "|150,00|0|0,00|0,00|150,00|9|0,00|0,00|0,00|100,00|17,00|0,00|0,00|0,00|0,00|0,00|0,00|0,00|", Assert.Single(lReg("C100")))
        Assert.StartsWith("|C170|1|2|OLEO LUBRIFICANTE|10,000|U101|100,00|0,00|0|000|1102||100,00|17,00|17,00|", lReg("C170")(0))
        ' TIPO_ITEM has two digits; C490's VL_OPR adds the surcharge as C470's VL_ITEM does.
        Assert.Equal("10", lReg("0200").Single(Function(l) l.Contains("OLEO LUBRIFICANTE")).Split("|"c)(7))
        Assert.Equal("82,00", Assert.Single(lReg("C490")).Split("|"c)(5))
        ' Each C470 item carries its own PIS and COFINS, not the cupom's.
        Assert.Equal({"62,00|0,00|0,00", "20,00|0,33|1,52"}, lReg("C470").Select(Function(l) String.Join("|", l.Split("|"c)(6), l.Split("|"c)(10), l.Split("|"c)(11))))
        Assert.Equal({"|C190|000|1102|17,00|100,00|100,00|17,00|0,00|0,00|0,00|0,00||", "|C190|060|1603|0,00|0,00|0,00|0,00|0,00|5,00|0,00|0,00||", "|C190|060|1652|0,00|50,00|0,00|0,00|0,00|0,00|0,00|0,00||"}, lReg("C190"))
        ' The ST of CFOP 1603 is a refund in E210, and not also another credit.
        Assert.Equal({"5,00", "0,00"}, Assert.Single(lReg("E210")).Split("|"c).Skip(5).Take(2))
        ' The diesel of the outgoing model 55 item is listed; the gas bill's C590 has a CFOP.
        Assert.Contains(lReg("0200"), Function(l) l.Contains("|OLEO DIESEL S10|"))
        Assert.Equal("1949", Assert.Single(lReg("C590")).Split("|"c)(3))
        ' Card sales of the month: credit, then debit, and the 1010 indicators of fuel and card.
        Assert.Equal("|1600|7|30,00|20,00|", Assert.Single(lReg("1600")))
        Assert.Equal("|1010|N|N|S|N|N|N|S|N|N|", Assert.Single(lReg("1010")))
        ' Inventory: one H010 per item, their values add up to H005's.
        Assert.Equal("|H005|" & lFim.ToString("ddMMyyyy") & "|5212,38|01|", Assert.Single(lReg("H005")))
        Assert.Equal({"5125,96", "86,42"}, lReg("H010").Select(Function(l) l.Split("|"c)(6)))
        ' LMC: one 1300 per fuel and day (there is stock every day); the day of the delivery and first sale in full.
        Assert.Equal((lFim - lIni).Days + 1, lReg("1300").Count)
        Assert.Contains("|1300|1|" & lDiaTxt & "|4960,000|500,000|5460,000|10,000|5450,000|500,000|0,000|4950,000|", lLinhas)
        ' Block 9: one 9900 per register type with its count, each block closer and 9999 count their lines.
        Dim lTipos = lLinhas.Select(Function(l) l.Split("|"c)(1)).ToList
        Assert.Equal(lTipos.Distinct.OrderBy(Function(t) t), lReg("9900").Select(Function(l) l.Split("|"c)(2)).OrderBy(Function(t) t))
        For Each l In lReg("9900")
            Assert.Equal(lTipos.Where(Function(t) t = l.Split("|"c)(2)).Count, CInt(l.Split("|"c)(3)))
        Next
        For Each l In lLinhas.Where(Function(x) x.Substring(2, 3) = "990")
            Assert.Equal(lTipos.Where(Function(t) t(0) = l(1)).Count, CInt(l.Split("|"c)(2)))
        Next
        Assert.Equal("|9999|" & lLinhas.Length & "|", lLinhas.Last)
    End Sub

    <Fact>
    Public Sub RecusaDataInicialDepoisDaFinal()
        Dim lMensagens = Gera(lFim, lIni)

        Assert.Contains(lMensagens, Function(m) m.Contains("A data final não pode ser menor que a data inicial."))
        Assert.Empty(lPasta.GetFiles("*" & CNPJ & "*"))
    End Sub

End Class
