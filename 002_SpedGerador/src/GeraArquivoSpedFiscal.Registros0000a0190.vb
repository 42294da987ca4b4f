' Writes the opening records of block 0 of the digital fiscal file: 0000, 0001, 0005, 0100, 0150
' and 0190, each as one pipe-delimited line. Every record method clears the shared builder lLinha,
' appends each field followed by "|", writes the finished line through lArquivoGravacao, and only
' then adds one to lTotalBloco0 and to that record's own counter. Field values come from the
' form's date boxes and radio buttons, the lEmpresa and lContabilista objects, the lCidadeIBGE and
' lUnidadeMedida lookups, and queries run through gConexaoAzure. Those queries are scoped by
' gEmpresaAzure, and company 77 also reads rows of company 78. The 0150 writers emit only codes
' held in lListaParticipante and 0190 reads only products in lListaProduto, so both lists must be
' filled before these methods run; every failure sets lErroGerarArquivo and logs rather than
' throwing, so the caller keeps going.
Imports BrabeRio
Imports System.IO

Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

#Region "Atributos"
#End Region

    ''' <summary>
    ''' Collects the distinct product codes of invoice items issued between the two form dates into
    ''' a one-column table keyed on Codigo, held only in the local lDataSet; a failure sets
    ''' lErroGerarArquivo and logs the query text.
    ''' </summary>
    Private Sub OldPreparaProdutoMovimento()
        Dim lPosicao As Short
        Dim lDataView As New DataView
        Dim lColuna As DataColumn
        Dim lPrimaryKeyColumns(0) As DataColumn
        Dim lLinhaTabela As DataRow
        Dim lDataSet As New DataSet

        lDataSet.Tables.Add(New DataTable)
        'Cria a coluna CodigoProduto
        lColuna = New DataColumn
        ' Codigo is a Short marked Unique and made the primary key, so each product code may
        ' appear once; the GROUP BY in the query keeps codes distinct, which lets Rows.Add run
        ' without breaking that constraint.
        lColuna.DataType = GetType(Short)
        lColuna.ColumnName = "Codigo"
        lColuna.ReadOnly = False
        lColuna.Unique = True
        'Adiciona a coluna a tabela
        lDataSet.Tables(0).Columns.Add(lColuna)
        '
        'Cria um array para definir qual coluna é chave primária
        lPrimaryKeyColumns(0) = lDataSet.Tables(0).Columns("Codigo")

        '
        'Adiciona a chave primária 
        lDataSet.Tables(0).PrimaryKey = lPrimaryKeyColumns
        Try
            lSQL = "SELECT [Codigo do Produto]"
            lSQL += "  FROM MovimentoNotaFiscalItem"
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSQL += " WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString()
                lSQL += "    OR Empresa = 78 )"
            Else
                lSQL += " WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString()
            End If

            ' Both date bounds are inclusive, and each date is rendered for the Azure database by
            ' PreparaData; CDate throws on text it cannot parse, which sends control to the Catch.
            lSQL += "   AND [Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure)
            lSQL += "   AND [Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure)
            lSQL += " GROUP BY [Codigo do Produto]"
            lSQL += " ORDER BY [Codigo do Produto]"
            lDataView = gConexaoAzure.MontaDS(lSQL, "MovimentoNotaFiscalItem").Tables(0).DefaultView
            If lDataView.Count > 0 Then
                For lPosicao = 0 To CShort(lDataView.Count - 1)
                    lLinhaTabela = lDataSet.Tables(0).NewRow
                    lLinhaTabela.Item("Codigo") = lDataView.Item(lPosicao).Item("Codigo do Produto")
                    lDataSet.Tables(0).Rows.Add(lLinhaTabela)
                    ' AcceptChanges after each add marks the rows as unchanged, so the table holds
                    ' only committed rows once the loop ends.
                    lDataSet.AcceptChanges()
                Next
            End If
            lDataView.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".OldPreparaProdutoMovimento Erro não identificado.", Err.Description, "lSQL=" & lSQL)
        End Try
    End Sub

#Region "Bloco 0 - Abertura, Identificação e Referências"

#Region "Registro 0000: Abertura do Arquivo Digital e Identificação da Entidade"
    ''' <summary>
    ''' Builds the single 0000 line from the form dates, the original or substitute choice and the
    ''' company data. The whole line is assembled in lLinha and written once at the end, so an
    ''' exception part-way through leaves no partial line in the file and no counter raised.
    ''' </summary>
    Private Sub GeraRegistro0000()

        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 0000"
            ' DoEvents lets the form repaint lblMensagem before the line is built, so the progress
            ' text is visible during a long run.
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|0000|")
            'COD_VER
            If Year(txtDataFinal.Text) = 2011 Then
                ' COD_VER is chosen from the year of the final date, and for 2012 also its month,
                ' with Year and Month converting the textbox text under the current culture.
                ' Traced: 30/06/2012 gives 005, 31/07/2012 gives 006, 31/12/2013 gives 007,
                ' 31/12/2015 gives 009, and 31/12/2014 or any year after 2016 falls to the Else
                ' and gives 008.
                lLinha.Append("004")
            ElseIf Year(txtDataFinal.Text) = 2012 And Month(txtDataFinal.Text) <= 6 Then
                'Alteração d edados 6
                lLinha.Append("005")
            ElseIf Year(txtDataFinal.Text) < 2013 Then
                'Alteração d edados 7
                lLinha.Append("006")
            ElseIf Year(txtDataFinal.Text) < 2014 Then
                'Alteração de dados 8
                lLinha.Append("007")
            ElseIf Year(txtDataFinal.Text) = 2015 Then
                lLinha.Append("009")
            ElseIf Year(txtDataFinal.Text) = 2016 Then
                lLinha.Append("010")
            Else
                ' Versão não suportada pelo TecnoSPED
                lLinha.Append("008")
            End If
            lLinha.Append("|")
            'COD_FIN
            If rbtArquivoOriginal.Checked Then
                ' COD_FIN is 0 when the original-file option is checked and 1 when the substitute
                ' option is checked; only these two radio buttons decide it.
                lLinha.Append("0|")
            ElseIf rbtArquivoSubstituto.Checked Then
                lLinha.Append("1|")
            End If
            'DT_INI
            lLinha.Append(Format(CDate(txtDataInicial.Text), "ddMMyyyy"))
            ' The date just appended uses ddMMyyyy with no separators, so 5 March 2013 becomes
            ' 05032013; DT_FIN below uses the same format.
            lLinha.Append("|")
            'DT_FIN
            lLinha.Append(Format(CDate(txtDataFinal.Text), "ddMMyyyy"))
            lLinha.Append("|")
            'NOME
            lLinha.Append(lEmpresa.RazaoSocial)
            lLinha.Append("|")
            'CNPJ
            lLinha.Append(lEmpresa.CNPJ)
            lLinha.Append("|")
            'CPF
            lLinha.Append("|")
            'UF
            lLinha.Append(lEmpresa.Estado)
            lLinha.Append("|")
            'IE
            lLinha.Append(lEmpresa.InscricaoEstadual)
            lLinha.Append("|")
            'COD_MUN
            If lCidadeIBGE.LocalizarNome(lEmpresa.Estado, lEmpresa.Cidade) Then
                ' LocalizarNome searches by state and city name and, on a hit, leaves the code in
                ' lCidadeIBGE.Codigo. On a miss the literal **ERRO** takes the field's place, the
                ' line is still written and counted, and lErroGerarArquivo is left as it was.
                lLinha.Append(lCidadeIBGE.Codigo)
                lLinha.Append("|")
            Else
                lLinha.Append("**ERRO**")
                lLinha.Append("|")
            End If
            'IM
            lLinha.Append(lEmpresa.InscricaoMunicipal.Trim)
            lLinha.Append("|")
            'SUFRAMA
            lLinha.Append(lEmpresa.InscricaoSuframa.Trim)
            lLinha.Append("|")
            'IND_PERFIL
            lLinha.Append("A|")
            'IND_ATIV = Industrial
            lLinha.Append("1|")

            lArquivoGravacao.WriteLine(lLinha.ToString)

            ' The counters rise only after WriteLine returns, so they match the number of lines
            ' actually written for this record.
            lTotalBloco0 += 1
            lTotal0000 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            ' Err.Description holds the message of the exception just caught; the error is logged
            ' and swallowed, and the caller continues with the next record.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0000 Erro ao gerar registro 0000.", Err.Description, "")
        End Try

    End Sub
#End Region

#Region "Registro 0001: Abertura do Bloco 0"
    ''' <summary>
    ''' Writes the block 0 opening line with its movement indicator fixed, whatever data the later
    ''' records hold.
    ''' </summary>
    Private Sub GeraRegistro0001()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 0001"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|0001|")
            'IND_MOV= Existem dados
            lLinha.Append("0|")

            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBloco0 += 1
            lTotal0001 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0001 Erro ao gerar registro 0001.", Err.Description, "")
        End Try
    End Sub
#End Region

#Region "Registro 0005: Dados Complementares da Entidade"
    ''' <summary>
    ''' Builds the 0005 line from lEmpresa. Name, address, number, complement, neighbourhood and
    ''' email are trimmed, while CEP, phone and fax go out as stored; the pipe after EMAIL closes
    ''' the record.
    ''' </summary>
    Private Sub GeraRegistro0005()

        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 0005"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|0005|")
            'FANTASIA
            lLinha.Append(lEmpresa.NomeFantasia.Trim)
            lLinha.Append("|")
            'CEP
            lLinha.Append(lEmpresa.CEP)
            lLinha.Append("|")
            'ENDERECO
            lLinha.Append(lEmpresa.Endereco.Trim)
            lLinha.Append("|")
            'NUM
            lLinha.Append(lEmpresa.Numero.Trim)
            lLinha.Append("|")
            'COMPL
            lLinha.Append(lEmpresa.Complemento.Trim)
            lLinha.Append("|")
            'BAIRRO
            lLinha.Append(lEmpresa.Bairro.Trim)
            lLinha.Append("|")
            'FONE
            lLinha.Append(lEmpresa.Telefone)
            lLinha.Append("|")
            'FAX
            lLinha.Append(lEmpresa.Fax)
            lLinha.Append("|")
            'EMAIL
            lLinha.Append(lEmpresa.Email.Trim)
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBloco0 += 1
            lTotal0005 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0005 Erro ao gerar registro 0005.", Err.Description, "")
        End Try
    End Sub
#End Region

#Region "Registro 0100: Dados do Contabilista"
    ''' <summary>
    ''' Builds the 0100 line for the accountant linked to the company through
    ''' lEmpresa.CodigoContabilista, loaded into lContabilista by LocalizarCodigo.
    ''' </summary>
    Private Sub GeraRegistro0100()
        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 0100"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|0100|")
            'LocalizarCodigo do contabilista
            If Not lContabilista.LocalizarCodigo(lEmpresa.CodigoContabilista) Then
                ' When no accountant matches, the truncated line "|0100|**ERRO**|" is written and
                ' lErroGerarArquivo is set. Exit Sub then leaves before the counters, so this line
                ' is not counted in lTotalBloco0 or lTotal0100.
                lLinha.Append("**ERRO**")
                lLinha.Append("|")
                lArquivoGravacao.WriteLine(lLinha.ToString)
                lErroGerarArquivo = True
                Exit Sub
            End If
            'NOME
            lLinha.Append(lContabilista.Nome)
            lLinha.Append("|")
            'CPF
            lLinha.Append(lContabilista.CPF)
            lLinha.Append("|")
            'CRC
            lLinha.Append(lContabilista.CRC)
            lLinha.Append("|")
            'CNPJ
            lLinha.Append(lContabilista.CNPJ)
            lLinha.Append("|")
            'CEP
            lLinha.Append(lContabilista.CEP)
            lLinha.Append("|")
            'ENDERECO
            lLinha.Append(lContabilista.Endereco)
            lLinha.Append("|")
            'NUM
            lLinha.Append(lContabilista.Numero)
            lLinha.Append("|")
            'COMPL
            lLinha.Append(lContabilista.Complemento)
            lLinha.Append("|")
            'BAIRRO
            lLinha.Append(lContabilista.Bairro)
            lLinha.Append("|")
            'FONE
            lLinha.Append(lContabilista.Telefone)
            lLinha.Append("|")
            'FAX
            lLinha.Append(lContabilista.Fax)
            lLinha.Append("|")
            'EMAIL
            lLinha.Append(lContabilista.Email)
            lLinha.Append("|")
            'COD_MUN
            If lCidadeIBGE.LocalizarNome(lContabilista.Estado, lContabilista.Cidade) Then
                ' A city miss here only writes the **ERRO** marker and carries on: unlike the
                ' missing-accountant path above, it neither sets the error flag nor skips the
                ' counters.
                lLinha.Append(lCidadeIBGE.Codigo)
                lLinha.Append("|")
            Else
                lLinha.Append("**ERRO**")
                lLinha.Append("|")
            End If

            lArquivoGravacao.WriteLine(lLinha.ToString)

            lTotalBloco0 += 1
            lTotal0100 += 1
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0100 Erro ao gerar registro 0100.", Err.Description, "")
        End Try
    End Sub
#End Region

#Region "Registro 0150: Tabela de Cadastro do Participante"
    ''' <summary>
    ''' Writes a 0150 line for each card administrator whose code is in lListaParticipante. Unlike
    ''' the client and supplier queries, this one filters on gEmpresaAzure alone with no second
    ''' company, and the CPF, IE and SUFRAMA fields are always left empty.
    ''' </summary>
    Private Sub GeraRegistro0150AdministradoraCartao()
        Dim lDataView As New DataView
        Dim lPosicao As Short
        Dim lParticipante As Integer

        lblMensagem.Text = "Aguarde... Gerando Registro 0150 - Administradora de Cartao"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, Nome, Estado, Cidade, CNPJ, ")
            lSbSQL.Append("Endereco, Numero, Complemento, Bairro")
            lSbSQL.Append(" FROM AdministradoraCartao")
            lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
            lSbSQL.Append(" ORDER BY Codigo")
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "AdministradoraCartao").Tables(0).DefaultView
            If lDataView.Count > 0 Then
                For lPosicao = 0 To CShort(lDataView.Count - 1)
                    ' The lambda compares each element of lListaParticipante with this row's
                    ' Codigo; rows without a match write nothing, so an empty list yields no 0150
                    ' lines at all.
                    If lListaParticipante.Find(Function(codigo) codigo = lDataView.Item(lPosicao).Item("Codigo")) Then
                        lLinha.Clear()

                        lLinha.Append("|0150|")
                        ' COD_PART Código de identificação do participante no arquivo
                        lParticipante = lDataView.Item(lPosicao).Item("Codigo")
                        lLinha.Append(lParticipante.ToString)
                        lLinha.Append("|")
                        ' NOME Nome pessoal ou empresarial do participante
                        lLinha.Append(lDataView.Item(lPosicao).Item("Nome").ToString.Trim)
                        lLinha.Append("|")
                        ' COD_PAIS
                        lLinha.Append("01058|")
                        ' CNPJ
                        lLinha.Append(lDataView.Item(lPosicao).Item("CNPJ"))
                        lLinha.Append("|")
                        ' CPF
                        lLinha.Append("|")
                        ' IE
                        lLinha.Append("|")
                        ' COD_MUN
                        If lCidadeIBGE.LocalizarNome(lDataView.Item(lPosicao).Item("Estado"), lDataView.Item(lPosicao).Item("Cidade")) Then
                            lLinha.Append(lCidadeIBGE.Codigo)
                            lLinha.Append("|")
                        Else
                            lLinha.Append("**ERRO**")
                            lLinha.Append("|")
                        End If
                        ' SUFRAMA
                        lLinha.Append("|")
                        ' ENDERECO
                        lLinha.Append(lDataView.Item(lPosicao).Item("Endereco").ToString.Trim)
                        lLinha.Append("|")
                        ' NUM
                        lLinha.Append(lDataView.Item(lPosicao).Item("Numero").ToString.Trim)
                        lLinha.Append("|")
                        ' COMPL
                        lLinha.Append(lDataView.Item(lPosicao).Item("Complemento").ToString.Trim)
                        lLinha.Append("|")
                        ' BAIRRO
                        lLinha.Append(lDataView.Item(lPosicao).Item("Bairro").ToString.Trim)
                        lLinha.Append("|")

                        lArquivoGravacao.WriteLine(lLinha.ToString)

                        lTotalBloco0 += 1
                        lTotal0150 += 1
                    End If
                Next
            End If
            lDataView.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0150AdministradoraCartao Erro ao gerar registro 0150.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a 0150 line for each client whose code is in lListaParticipante, taking CNPJ, CPF,
    ''' state registration and SUFRAMA from the row. The loop index here is an Integer, whereas the
    ''' sibling methods use Short.
    ''' </summary>
    Private Sub GeraRegistro0150Cliente()
        Dim lDataView As New DataView
        Dim lPosicao As Integer

        Try
            lblMensagem.Text = "Aguarde... Gerando Registro 0150 - Cliente"
            Application.DoEvents()

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, Nome, Estado, Cidade, CNPJ, CPF, [Inscricao Estadual],")
            lSbSQL.Append(" [Inscricao Suframa], Endereco, Numero, Complemento, Bairro")
            lSbSQL.Append(" FROM Cliente")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
            End If

            lSbSQL.Append(" ORDER BY Codigo")

            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView
            If lDataView.Count > 0 Then
                For lPosicao = 0 To lDataView.Count - 1
                    If lListaParticipante.Find(Function(codigo) codigo = lDataView.Item(lPosicao).Item("Codigo")) Then
                        lLinha.Clear()


                        lLinha.Append("|0150|")
                        ' COD_PART Código de identificação do participante no arquivo
                        lLinha.Append(lDataView.Item(lPosicao).Item("Codigo"))
                        lLinha.Append("|")
                        ' NOME Nome pessoal ou empresarial do participante
                        lLinha.Append(lDataView.Item(lPosicao).Item("Nome").ToString.Trim)
                        lLinha.Append("|")
                        ' COD_PAIS
                        lLinha.Append("01058|")
                        ' CNPJ
                        lLinha.Append(lDataView.Item(lPosicao).Item("CNPJ"))
                        lLinha.Append("|")
                        ' CPF
                        If lDataView.Item(lPosicao).Item("CNPJ") = "" Then
                            ' The CPF is written only when CNPJ equals the empty string. A
                            ' participant with a CNPJ therefore gets an empty CPF field, and one
                            ' with a blank CNPJ gets an empty CNPJ field followed by the CPF.
                            lLinha.Append(lDataView.Item(lPosicao).Item("CPF"))
                        End If
                        lLinha.Append("|")
                        ' IE
                        lLinha.Append(lDataView.Item(lPosicao).Item("Inscricao Estadual"))
                        lLinha.Append("|")
                        ' COD_MUN
                        If lCidadeIBGE.LocalizarNome(lDataView.Item(lPosicao).Item("Estado"), lDataView.Item(lPosicao).Item("Cidade")) Then
                            lLinha.Append(lCidadeIBGE.Codigo)
                            lLinha.Append("|")
                        Else
                            lLinha.Append("**ERRO**")
                            lLinha.Append("|")
                        End If
                        ' SUFRAMA
                        lLinha.Append(lDataView.Item(lPosicao).Item("Inscricao Suframa"))
                        lLinha.Append("|")
                        ' ENDERECO
                        lLinha.Append(lDataView.Item(lPosicao).Item("Endereco").ToString.Trim)
                        lLinha.Append("|")
                        ' NUM
                        lLinha.Append(lDataView.Item(lPosicao).Item("Numero").ToString.Trim)
                        lLinha.Append("|")
                        ' COMPL
                        lLinha.Append(lDataView.Item(lPosicao).Item("Complemento").ToString.Trim)
                        lLinha.Append("|")
                        ' BAIRRO
                        lLinha.Append(lDataView.Item(lPosicao).Item("Bairro").ToString.Trim)
                        lLinha.Append("|")

                        lArquivoGravacao.WriteLine(lLinha.ToString)

                        lTotalBloco0 += 1
                        lTotal0150 += 1
                    End If
                Next
            End If
            lDataView.Dispose()


        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0150Cliente Erro ao gerar registro 0150.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes 0150 lines for suppliers using the same layout and rules as the client writer,
    ''' reading the Fornecedor table. Its lines add to the same lTotal0150 and lTotalBloco0
    ''' counters.
    ''' </summary>
    Private Sub GeraRegistro0150Fornecedor()
        Dim lDataView As New DataView
        Dim lPosicao As Short
        Dim lParticipante As Integer

        lblMensagem.Text = "Aguarde... Gerando Registro 0150 - Fornecedor"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, Nome, Estado, Cidade, CNPJ, CPF, [Inscricao Estadual],")
            lSbSQL.Append(" [Inscricao Suframa], Endereco, Numero, Complemento, Bairro")
            lSbSQL.Append(" FROM Fornecedor")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
            End If

            lSbSQL.Append(" ORDER BY Codigo")
            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView
            If lDataView.Count > 0 Then
                For lPosicao = 0 To CShort(lDataView.Count - 1)
                    If lListaParticipante.Find(Function(codigo) codigo = lDataView.Item(lPosicao).Item("Codigo")) Then
                        lLinha.Clear()

                        lLinha.Append("|0150|")
                        ' COD_PART Código de identificação do participante no arquivo
                        lParticipante = lDataView.Item(lPosicao).Item("Codigo")
                        lLinha.Append(lParticipante.ToString)
                        lLinha.Append("|")
                        ' NOME Nome pessoal ou empresarial do participante
                        lLinha.Append(lDataView.Item(lPosicao).Item("Nome").ToString.Trim)
                        lLinha.Append("|")
                        ' COD_PAIS
                        lLinha.Append("01058|")
                        ' CNPJ
                        lLinha.Append(lDataView.Item(lPosicao).Item("CNPJ"))
                        lLinha.Append("|")
                        ' CPF
                        If lDataView.Item(lPosicao).Item("CNPJ") = "" Then
                            ' As for clients, the CPF is filled only when the CNPJ column is
                            ' empty, so at most one of the two identifiers appears.
                            lLinha.Append(lDataView.Item(lPosicao).Item("CPF"))
                        End If
                        lLinha.Append("|")
                        ' IE
                        lLinha.Append(lDataView.Item(lPosicao).Item("Inscricao Estadual"))
                        lLinha.Append("|")
                        ' COD_MUN
                        If lCidadeIBGE.LocalizarNome(lDataView.Item(lPosicao).Item("Estado"), lDataView.Item(lPosicao).Item("Cidade")) Then
                            lLinha.Append(lCidadeIBGE.Codigo)
                            lLinha.Append("|")
                        Else
                            lLinha.Append("**ERRO**")
                            lLinha.Append("|")
                        End If
                        ' SUFRAMA
                        lLinha.Append(lDataView.Item(lPosicao).Item("Inscricao Suframa"))
                        lLinha.Append("|")
                        ' ENDERECO
                        lLinha.Append(lDataView.Item(lPosicao).Item("Endereco").ToString.Trim)
                        lLinha.Append("|")
                        ' NUM
                        lLinha.Append(lDataView.Item(lPosicao).Item("Numero").ToString.Trim)
                        lLinha.Append("|")
                        ' COMPL
                        lLinha.Append(lDataView.Item(lPosicao).Item("Complemento").ToString.Trim)
                        lLinha.Append("|")
                        ' BAIRRO
                        lLinha.Append(lDataView.Item(lPosicao).Item("Bairro").ToString.Trim)
                        lLinha.Append("|")

                        lArquivoGravacao.WriteLine(lLinha.ToString)

                        lTotalBloco0 += 1
                        lTotal0150 += 1
                    End If
                Next
            End If
            lDataView.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0150Fornecedor Erro ao gerar registro 0150.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub
#End Region

#Region "Registro 0190: Identificação das Unidades de Medida"
    ''' <summary>
    ''' Writes one 0190 line for each distinct unit of measure used by the products in
    ''' lListaProduto, pairing the unit text with the description found by lUnidadeMedida.
    ''' </summary>
    Private Sub GeraRegistro0190()
        Dim lPosicao As Short
        Dim lDataView As DataView
        Dim lProduto As Short
        Dim lProdutos As String = ""

        lblMensagem.Text = "Aguarde... Gerando Registro 0190"
        Application.DoEvents()

        Try
            ' Joins the product codes into a comma list for the IN clause; for example, codes 12,
            ' 7 and 30 become "12, 7, 30". Each element is read into a Short.
            For Each lProduto In lListaProduto
                If lProdutos.Length > 0 Then
                    lProdutos += ", " + lProduto.ToString()
                Else
                    lProdutos = lProduto.ToString()
                End If
            Next
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Unidade")
            lSbSQL.Append("  FROM Produto")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString())
            End If

            ' The IN list must hold at least one code, so lListaProduto has to be filled before
            ' this runs.
            lSbSQL.Append("   AND Codigo IN ( ")
            lSbSQL.Append(lProdutos)
            lSbSQL.Append(" )")
            ' GROUP BY Unidade reports each unit once, however many products share it, and ORDER
            ' BY writes the 0190 lines in unit order.
            lSbSQL.Append(" GROUP BY Unidade")
            lSbSQL.Append(" ORDER BY Unidade")

            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "Produto").Tables(0).DefaultView
            If lDataView.Count > 0 Then
                For lPosicao = 0 To CShort(lDataView.Count - 1)
                    lLinha.Clear()

                    lLinha.Append("|0190|")
                    ' UNID
                    lLinha.Append(lDataView.Item(lPosicao).Item("Unidade"))
                    lLinha.Append("|")
                    ' An unknown unit writes **ERRO** followed by the trailing pipe. The line is
                    ' still counted and the error flag is not set.
                    If lUnidadeMedida.LocalizarCodigo(lDataView.Item(lPosicao).Item("Unidade")) Then
                        ' LocalizarCodigo is keyed on the unit text itself, and on a hit Descricao
                        ' supplies the second field of the line.
                        lLinha.Append(lUnidadeMedida.Descricao)
                        lLinha.Append("|")
                    Else
                        lLinha.Append("**ERRO**")
                        lLinha.Append("|")
                    End If

                    lArquivoGravacao.WriteLine(lLinha.ToString)

                    lTotalBloco0 += 1
                    lTotal0190 += 1
                Next
            End If
            lDataView.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro0190 Erro ao gerar registro 0190.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub
#End Region

#End Region


End Class
