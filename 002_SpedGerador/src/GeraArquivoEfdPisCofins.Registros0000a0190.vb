' Writes the header lines of block 0 of a pipe-delimited tax file, one line per register: 0000,
' 0001, 0100, 0110, then 0140, 0150 and 0190 for each establishment. Each GeraRegistro method
' clears the shared StringBuilder lLinha, appends fields each closed by "|", writes the line
' through lArquivoGravacao, and raises lTotalBloco0 plus a counter for that register.
' GeraRegistro0140 drives the per-establishment part: for the main company and each branch, it
' writes 0140 and then calls the participant, unit and 0200 generators. The 0150 and 0190 methods
' filter by lListaParticipante and lListaProduto and are called right after the matching Prepara
' methods. No method lets an exception escape: each sets lErroGerarArquivo and logs through
' CriaLog, and a failed lookup writes "**ERRO**" into the field instead of a value.
Imports BrabeRio
Imports System.Drawing.Printing
Imports System.IO
Imports System.Text

Partial Public Class GeraArquivoEfdPisCofins
    Inherits System.Windows.Forms.Form

#Region "Declaracao de Variaveis"

#End Region

    '01/11/2012 - Método descontinuado
    Private Sub OldPreparaProdutoMovimento()
        ' A is Int16, so the loop below can address at most 32767 rows before the index overflows
        ' and the catch block takes over.
        Dim A As Int16
        Dim lDataView As New DataView
        Dim lColumn As DataColumn
        ' A one-element array, because DataTable.PrimaryKey takes an array of columns even when
        ' the key is a single column.
        Dim lPK(0) As DataColumn
        Dim lRow As DataRow
        Dim lDataSet2 As New DataSet

        lDataSet2.Tables.Add(New DataTable)

        lColumn = New DataColumn
        lColumn.DataType = GetType(Int16)
        lColumn.ColumnName = "Codigo"
        lColumn.ReadOnly = False
        ' Unique plus the primary key set below make a repeated product code raise a constraint
        ' exception on Rows.Add. The GROUP BY in the query already returns each code once.
        lColumn.Unique = True
        lDataSet2.Tables(0).Columns.Add(lColumn)

        lPK(0) = lDataSet2.Tables(0).Columns("Codigo")
        lDataSet2.Tables(0).PrimaryKey = lPK

        Try

            ' Lists each product code that appears on any invoice item issued in the chosen
            ' period. GROUP BY makes the codes distinct, and ORDER BY returns them ascending.
            lSQL = "SELECT [Codigo do Produto]"
            lSQL += "  FROM MovimentoNotaFiscalItem"

            ' Company 77 is read together with company 78, so its rows from both codes are
            ' selected. Every other company filters on its own code only.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSQL += " WHERE ( Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString()
                lSQL += "    OR Empresa = 78 )"
            Else
                lSQL += " WHERE Empresa = " + gFuncoesDiversas.gEmpresaAzure.ToString()
            End If

            ' Both limits are inclusive. CDate throws on text that is not a date, which lands in
            ' the catch block with the query as built so far in the log.
            lSQL += "   AND [Data da Emissao] >= " + gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure)
            lSQL += "   AND [Data da Emissao] <= " + gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure)

            lSQL += " GROUP BY [Codigo do Produto]"
            lSQL += " ORDER BY [Codigo do Produto]"

            ' MontaDS runs the query and returns a DataSet. Only its first table's default view is
            ' used.
            lDataView = gConexaoAzure.MontaDS(lSQL, "MovimentoNotaFiscalItem").Tables(0).DefaultView

            If lDataView.Count > 0 Then
                For A = 0 To lDataView.Count - 1
                    lRow = lDataSet2.Tables(0).NewRow()
                    ' The value is copied into an Int16 column, so a product code above 32767
                    ' fails the conversion and ends the copy through the catch block.
                    lRow.Item("Codigo") = lDataView.Item(A).Item("Codigo do Produto")
                    lDataSet2.Tables(0).Rows.Add(lRow)
                    ' AcceptChanges runs once per added row, so every row is committed before the
                    ' next one is added.
                    lDataSet2.AcceptChanges()
                Next
            End If

            lDataView.Dispose()


        Catch Ex As Exception
            lErroGerarArquivo = True
            ' The log entry carries lSQL, so the failing statement can be seen next to the error
            ' text.
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".OldPreparaProdutoMovimento Erro não identificado.", Err.Description, "lSQL=" + lSQL)
        End Try
    End Sub

    ''' <summary>
    ''' The period on this line comes from the two date text boxes, and the company data comes from
    ''' lEmpresa. For an original file dated 31/12/2010 to 31/12/2010, the line starts
    ''' "|0000|003|0||" followed by "|31122010|31122010|".
    ''' </summary>
    Private Sub GeraRegistro0000()
        Try

            lblMensagem.Text = "Aguarde... Gerando Registro 0000"
            ' DoEvents lets the form repaint the status label before the rest of the work runs on
            ' the UI thread.
            Application.DoEvents()

            ' lLinha is shared by every generator in the class, so each one must clear it before
            ' building its own line.
            lLinha.Clear()

            '|0000|003|0|0| |31122010|31122010|EMPRESA TESTE|11111111000100|PA|1505402|||00|2|
            lLinha.Append("|0000|")
            ' The layout version is written as a fixed text and does not change with the period.
            lLinha.Append("003")
            lLinha.Append("|")
            ' Original writes 0 and substitute writes 1.
            If rbtArquivoOriginal.Checked Then
                lLinha.Append("0|")
            ElseIf rbtArquivoSubstituto.Checked Then
                lLinha.Append("1|")
            End If
            'DT_FECH_BAL 
            lLinha.Append("|")
            'NUM_REC_ANT 
            If rbtArquivoSubstituto.Checked Then
                '    007 - NUM_REC_ANT - Número do Recibo anterior 
                lLinha.Append(txtNumeroReciboAnterior.Text)
            End If
            ' This closes the previous-receipt field. The field stays empty unless the file is a
            ' substitute, and only then is txtNumeroReciboAnterior copied into it.
            lLinha.Append("|")
            '    004 - DT_INI - Data inicial das informações contidas no arquivo 
            lLinha.Append(Format(CDate(txtDataInicial.Text), "ddMMyyyy"))
            lLinha.Append("|")
            '    005 - DT_FIN - Data final das informações  
            lLinha.Append(Format(CDate(txtDataFinal.Text), "ddMMyyyy"))
            lLinha.Append("|")
            '    006 - NOME - Nome empresarial da pessoa jurídica  
            lLinha.Append(lEmpresa.RazaoSocial)
            lLinha.Append("|")
            '    007 - CNPJ - Número de inscrição da pessoa jurídica no CNPJ  
            lLinha.Append(lEmpresa.CNPJ)
            lLinha.Append("|")
            '    008 - UF - Sigla da unidade da federação da pessoa jurídica  
            lLinha.Append(lEmpresa.Estado)
            lLinha.Append("|")
            '    009 - COD_MUN - Código do município do domicílio fiscal da pessoa jurídica, conforme tabela IBGE                 
            If lCidadeIBGE.LocalizarNome(lEmpresa.Estado, lEmpresa.Cidade) Then
                lLinha.Append(lCidadeIBGE.Codigo)
                lLinha.Append("|")
            Else
                lLinha.Append("**ERRO**")
                lLinha.Append("|")
            End If
            '    010 - SUFRAMA - Inscrição da pessoa Jurídica na SUFRAMA  
            lLinha.Append("|")
            '    011 - IND_NAT_PJ - Indicador de natureza da pessoa jurídica  
            '    00 - Pessoa Juridica em Geral 
            lLinha.Append("00")
            lLinha.Append("|")
            '    012 - IND_ATIV - Indicador de tipo de atividade preponderante 
            '    2 – Outros
            lLinha.Append("2")
            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString())

            ' lTotalBloco0 counts every line written in block 0. lTotal0000 counts only this
            ' register.
            lTotalBloco0 += 1
            lTotal0000 += 1

        Catch Ex As Exception
            lErroGerarArquivo = True
            ' The error is logged and the method returns normally. The partial line in lLinha is
            ' not written.
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0000 Erro ao gerar registro 0000.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the fixed line "|0001|0|".
    ''' </summary>
    Private Sub GeraRegistro0001()
        Try

            lblMensagem.Text = "Aguarde... Gerando Registro 0001"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|0001|")
            lLinha.Append("0|")

            lArquivoGravacao.WriteLine(lLinha.ToString())

            lTotalBloco0 += 1
            lTotal0001 += 1

        Catch Ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0001 Erro ao gerar registro 0001.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one line with the accountant's data for the company, found by
    ''' lEmpresa.CodigoContabilista.
    ''' </summary>
    Private Sub GeraRegistro0100()
        Try

            lblMensagem.Text = "Aguarde... Gerando Registro 0100"
            Application.DoEvents()

            lLinha.Clear()

            'Identificação do Contabilista:

            'LINHA: 
            'REG NOME        e   2 C   30          Nome Comercial
            'CPF             e 11 N             0  CPF do Cliente
            'CRC             e 15 C             0  CRC do Contador    (clicando sobre o X pode-se consultar o código de Sexo)
            'CNPJ            e 14 N             0  CNPJ do Contador
            'CEP             e   8 N         0  0  Código para Enderecamento Postal
            'END             e   2 C   60          Endereço
            'NUM             e 10 N             0  Número
            'COMPL           e 15 C             0  Complemento
            'BAIRRO          e   2 C   60          Bairro
            'FONE            e   2 C   11          Telefone    (010 = (00)
            'FAX             e   2 C   11          Fax         (010 = (00)
            'EMAIL           e   2 C   60          E-mail
            'COD_MUN         e 10 C             0  0  Código do Município

            lLinha.Append("|0100|")

            ' If the accountant is not found, the line written is just "|0100|**ERRO**|". The
            ' error flag is set and the method returns before the counters are raised, so this
            ' line is not counted in lTotalBloco0.
            If Not lContabilista.LocalizarCodigo(lEmpresa.CodigoContabilista) Then
                lLinha.Append("**ERRO**")
                lLinha.Append("|")
                lArquivoGravacao.WriteLine(lLinha.ToString())
                lErroGerarArquivo = True
                Exit Sub
            End If

            lLinha.Append(lContabilista.Nome)
            lLinha.Append("|")

            lLinha.Append(lContabilista.CPF)
            lLinha.Append("|")

            lLinha.Append(lContabilista.CRC)
            lLinha.Append("|")

            lLinha.Append(lContabilista.CNPJ)
            lLinha.Append("|")

            lLinha.Append(lContabilista.CEP)
            lLinha.Append("|")

            lLinha.Append(lContabilista.Endereco)
            lLinha.Append("|")

            lLinha.Append(lContabilista.Numero)
            lLinha.Append("|")

            lLinha.Append(lContabilista.Complemento)
            lLinha.Append("|")

            lLinha.Append(lContabilista.Bairro)
            lLinha.Append("|")

            lLinha.Append(lContabilista.Telefone)
            lLinha.Append("|")

            lLinha.Append(lContabilista.Fax)
            lLinha.Append("|")

            lLinha.Append(lContabilista.Email)
            lLinha.Append("|")

            ' The accountant's municipality is looked up by the accountant's own state and city,
            ' not the company's.
            If lCidadeIBGE.LocalizarNome(lContabilista.Estado, lContabilista.Cidade) Then
                lLinha.Append(lCidadeIBGE.Codigo)
                lLinha.Append("|")
            Else
                lLinha.Append("**ERRO**")
                lLinha.Append("|")
            End If

            lArquivoGravacao.WriteLine(lLinha.ToString())

            lTotalBloco0 += 1
            lTotal0100 += 1

        Catch Ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0100 Erro ao gerar registro 0100.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes the tax-regime line. For a company with regime "R", the whole line is
    ''' "|0110|1|1|1||".
    ''' </summary>
    Private Sub GeraRegistro0110()
        Try

            lblMensagem.Text = "Aguarde... Gerando Registro 0110"
            Application.DoEvents()

            lLinha.Clear()

            lLinha.Append("|0110|")

            'REG     Campo CTR    Nome Da Coluna 
            'COD_INC_TRIB    e   1 N   0 0   Código de Incidência Tributária
            'NATUREZA        e   1 C   2 0   Natureza da Pessoa Jurídica
            'IND_APRO_CRED   e   1 N   0 0   Indicador de Método de Apropriação de Créditos
            'COD_TIPO_CONT   e   1 N   0 0   Indicador do Tipo de Contribuição Apurada no Período

            If lEmpresa.TipoRegimeTributario.Trim = "R" Then
                'EMP 1 - REAL
                lLinha.Append("1|")
            ElseIf lEmpresa.TipoRegimeTributario.Trim = "P" Then
                'EMP 2 - PRESUMIDO
                lLinha.Append("2|")
            ElseIf lEmpresa.TipoRegimeTributario.Trim = "?" Then
                'EMP 3 - OUTROS
                lLinha.Append("3|")
            End If

            'Incidencia Tributária

            '1 - REGIME DE INCIDËNCIA NÃO CUMULATIVA
            'Incidência não cumulativa, alíquota 0%, alíquotas diferenciadas, Unid.
            '    Medida de Produto e demais Tributações 
            lLinha.Append("1|")

            '   Indicador de Método de Apropriação de Créditos 
            '   1 - Método de Apropriação Direta 
            lLinha.Append("1|")

            '   Tipo da Incidência 
            If lEmpresa.TipoRegimeTributario.Trim = "P" Then
                '  2 - Lucro Presumido 
                '9 – Outras
                lLinha.Append("9")
            End If

            lLinha.Append("|")

            lArquivoGravacao.WriteLine(lLinha.ToString())

            lTotalBloco0 += 1
            lTotal0110 += 1




        Catch Ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0110 Erro ao gerar registro 0110.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Walks the main company and its branches in order and writes one 0140 line per establishment.
    ''' Right after each 0140, it writes that establishment's participants, units and 0200 lines.
    ''' </summary>
    Private Sub GeraRegistro0140()
        Dim lFilial As String = ""
        Dim lA As Int16 = 0
        Try

            ' The branch list is copied before the loop, because LocalizarCodigo inside the loop
            ' reloads lEmpresa with each establishment's own data.
            lFiliais = lEmpresa.Filiais

            lblMensagem.Text = "Aguarde... Gerando Registro 0140"
            Application.DoEvents()

            ' lQtdEmpresa starts at 1 for the main company. Each non-empty piece that RetiraString
            ' returns for positions 1, 2, 3 and so on adds one branch, and counting stops at the
            ' first empty piece or after 100 positions. With two branch pieces, lQtdEmpresa ends
            ' at 3.
            lQtdEmpresa = 1

            If lEmpresa.Filiais.Trim.Length > 0 Then
                For lA = 1 To 100
                    lFilial = gFuncoesDiversas.RetiraString(lA, lFiliais)
                    If lFilial.Length = 0 Then
                        Exit For
                    End If
                    lQtdEmpresa += 1
                Next
            End If

            ' Pass 1 uses the main company code gEmpresaAzure, and pass N uses branch piece N-1.
            ' lEmpresas builds up the codes joined by ", ", for example "1, 2, 5" after three
            ' passes.
            For lA = 1 To lQtdEmpresa
                If lA = 1 Then
                    lCodigoEmpresa = gFuncoesDiversas.gEmpresaAzure
                    lEmpresas = lCodigoEmpresa
                Else
                    lCodigoEmpresa = gFuncoesDiversas.RetiraString(lA - 1, lFiliais)
                    lEmpresas += ", " & lCodigoEmpresa
                End If

                ' A successful lookup replaces every field of lEmpresa, so the fields used on this
                ' line and by the calls below all belong to the current establishment.
                If lEmpresa.LocalizarCodigo(lCodigoEmpresa) Then

                    'REG        Campo CTR    Nome Da Coluna 
                    'REG         C   4   Texto fixo contendo "0140" 
                    'COD_EST     C   60  Código do estabelec.  
                    'NOME        C 100   Nome empresarial do estabelecimento.
                    'CNPJ        N   14  Número do CNPJ 
                    'UF          C   2   Sigla da unidade da federação do estabelecimento 
                    'IE          C   60  Inscrição Estadual do estabelecimento 
                    'COD_MUN     N   7   Código do município do estabelecimento, conforme a tabela do IBGE  
                    'IM          C    60     Inscrição municipal do Estabelecimento 
                    'SUFRAMA     C    9     
                    'Inscrição do Estabelecimento na Suframa

                    lLinha.Clear()

                    'Identificação do Estabelecimento

                    'LINHA: 
                    'REG COD_EST     e   2 N         0  Código do estabelecimento.
                    'NOME            e   2 C   60          Nome empresarial do estabelecimento.
                    'CNPJ            e 14 N             0  Número do CNPJ
                    'UF              e   2 C     2        Sigla da unidade da federação do estabelecimento .
                    'IE              e   2 C   18        Inscrição Estadual do estabelecimento .
                    'COD_MUN         e   7 N         0    Código do município do estabelecimento, conforme a tabela do IBGE
                    'IM              e   2 C   18        Inscrição municipal do Estabelecimento
                    'SUFRAMA         e   2 C    9         Inscrição do Estabelecimento na Suframa

                    lLinha.Append("|0140|")

                    'COD_EST     C   60  Código do estabelec.  
                    lLinha.Append(lEmpresa.Codigo)
                    lLinha.Append("|")

                    'NOME        C 100   Nome empresarial do estabelecimento.
                    lLinha.Append(lEmpresa.RazaoSocial)
                    lLinha.Append("|")

                    'CNPJ        N   14  Número do CNPJ
                    lLinha.Append(lEmpresa.CNPJ)
                    lLinha.Append("|")

                    'UF          C   2   Sigla da unidade da federação do estabelecimento 
                    lLinha.Append(lEmpresa.Estado)
                    lLinha.Append("|")

                    'IE          C   60  Inscrição Estadual do estabelecimento 
                    lLinha.Append(lEmpresa.InscricaoEstadual)
                    lLinha.Append("|")

                    'COD_MUN     N   7   Código do município do estabelecimento, conforme a tabela do IBGE 
                    If lCidadeIBGE.LocalizarNome(lEmpresa.Estado, lEmpresa.Cidade) Then
                        lLinha.Append(lCidadeIBGE.Codigo)
                        lLinha.Append("|")
                    Else
                        lLinha.Append("**ERRO**")
                        lLinha.Append("|")
                    End If

                    'IM          C    60     Inscrição municipal do Estabelecimento 
                    lLinha.Append(lEmpresa.InscricaoMunicipal)
                    lLinha.Append("|")

                    'SUFRAMA     C    9     Inscrição do Estabelecimento na Suframa
                    lLinha.Append(lEmpresa.InscricaoSuframa.Trim)
                    lLinha.Append("|")

                    ' Only this register trims the whole line before writing it.
                    lArquivoGravacao.WriteLine(lLinha.ToString.Trim)

                    lTotalBloco0 += 1
                    lTotal0140 += 1

                    ' These calls run in this order because each generator reads the list that the
                    ' Prepara call before it is given the establishment code for. They all write
                    ' their lines right after this establishment's 0140 line.
                    PreparaParticipanteMovimento(lEmpresa.Codigo)

                    GeraRegistro0150Cliente(lEmpresa.Codigo)

                    GeraRegistro0150Fornecedor(lEmpresa.Codigo)

                    PreparaProdutoMovimento(lEmpresa.Codigo)

                    GeraRegistro0190(lEmpresa.Codigo)


                    '    Geração do campo 0200 - Tabela de Mercadoria

                    GeraRegistro0200(lEmpresa.Codigo)

                Else
                    ' An unknown establishment code shows a message, and End then stops the whole
                    ' application at once. The file is not closed by this method.
                    MessageBox.Show("Empresa não cadastrada!", "Registro Inexistente!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End
                End If
            Next

            ' Reloads lEmpresa with the main company, because the loop left it holding the last
            ' establishment. Registers generated after this method read the main company's data
            ' again.
            If Not lEmpresa.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure) Then
                MessageBox.Show("Empresa não cadastrada!", "Registro Inexistente!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End
            End If

        Catch Ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0140 Erro ao gerar registro 0140.", Err.Description, "")
        End Try
    End Sub

    ''' <summary>
    ''' Writes one 0150 line per client of the given establishment, for those clients whose code is
    ''' in lListaParticipante.
    ''' </summary>
    Private Sub GeraRegistro0150Cliente(pEmpresa As Short)
        Dim lDataView As New DataView
        Dim lA As Integer

        Try

            lblMensagem.Text = "Aguarde... Gerando Registro 0150 - Cliente"
            Application.DoEvents()

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, Nome, Estado, Cidade, CNPJ, CPF, [Inscricao Estadual],")
            lSbSQL.Append(" [Inscricao Suframa], Endereco, Numero, Complemento, Bairro")
            lSbSQL.Append(" FROM Cliente")
            ' Company 77 also reads the clients stored under company 78. Every other company reads
            ' only the pEmpresa code passed in.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + pEmpresa.ToString())
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            End If
            lSbSQL.Append(" ORDER BY Codigo")

            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView

            If lDataView.Count > 0 Then
                For lA = 0 To lDataView.Count - 1
                    With lDataView.Item(lA)

                        ' Find returns the matching code rather than a Boolean, and VB turns a
                        ' nonzero result into True, so a row is written only when its code is in
                        ' the list.
                        If lListaParticipante.Find(Function(Codigo As Integer) Codigo = .Item("Codigo")) Then
                            lLinha.Clear()

                            lLinha.Append("|0150|")
                            lLinha.Append(.Item("Codigo"))
                            lLinha.Append("|")
                            lLinha.Append(.Item("Nome").ToString.Trim)
                            lLinha.Append("|")
                            ' A fixed value written into the field after the name.
                            lLinha.Append("01058|")
                            lLinha.Append(.Item("CNPJ"))
                            lLinha.Append("|")
                            ' CNPJ is always written, and CPF only when CNPJ is empty. A client
                            ' with no CNPJ and CPF "12345678901" therefore gives
                            ' "...|01058||12345678901|...".
                            If (.Item("CNPJ")) = "" Then
                                lLinha.Append(.Item("CPF"))
                            End If
                            lLinha.Append("|")
                            lLinha.Append(.Item("Inscricao Estadual"))
                            lLinha.Append("|")
                            ' Each participant's municipality comes from its own state and city. A
                            ' miss writes "**ERRO**".
                            If lCidadeIBGE.LocalizarNome(.Item("Estado"), .Item("Cidade")) Then
                                lLinha.Append(lCidadeIBGE.Codigo)
                                lLinha.Append("|")
                            Else
                                lLinha.Append("**ERRO**")
                                lLinha.Append("|")
                            End If
                            lLinha.Append(.Item("Inscricao Suframa"))
                            lLinha.Append("|")
                            lLinha.Append(.Item("Endereco").ToString.Trim)
                            lLinha.Append("|")
                            lLinha.Append(.Item("Numero").ToString.Trim)
                            lLinha.Append("|")
                            lLinha.Append(.Item("Complemento").ToString.Trim)
                            lLinha.Append("|")
                            lLinha.Append(.Item("Bairro").ToString.Trim)
                            lLinha.Append("|")

                            lArquivoGravacao.WriteLine(lLinha.ToString())

                            lTotalBloco0 += 1
                            lTotal0150 += 1
                        End If

                    End With
                Next
            End If

            ' The data view is disposed only on the normal path. On an exception, the catch block
            ' logs the SQL in lSbSQL instead.
            lDataView.Dispose()

        Catch Ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0150Cliente Erro ao gerar registro 0150.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Builds 0150 lines the same way as GeraRegistro0150Cliente, but from the Fornecedor table. It
    ''' uses the same participant filter and the same counters, so clients and suppliers add to one
    ''' shared lTotal0150.
    ''' </summary>
    Private Sub GeraRegistro0150Fornecedor(pEmpresa As Short)
        Dim lDataView As New DataView
        Dim lA As Integer


        ' The status label is updated outside the Try, unlike in the client version.
        lblMensagem.Text = "Aguarde... Gerando Registro 0150 - Fornecedor"
        Application.DoEvents()

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, Nome, Estado, Cidade, CNPJ, CPF, [Inscricao Estadual],")
            lSbSQL.Append(" [Inscricao Suframa], Endereco, Numero, Complemento, Bairro")
            lSbSQL.Append(" FROM Fornecedor")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + pEmpresa.ToString())
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            End If
            lSbSQL.Append(" ORDER BY Codigo")

            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "Cliente").Tables(0).DefaultView

            If lDataView.Count > 0 Then
                For lA = 0 To lDataView.Count - 1
                    With lDataView.Item(lA)

                        If lListaParticipante.Find(Function(Codigo As Integer) Codigo = .Item("Codigo")) Then
                            lLinha.Clear()

                            lLinha.Append("|0150|")
                            ' The code is read into an Integer before it is appended, so it is
                            ' written in that type's text form.
                            Dim lCodigo As Integer = .Item("Codigo")
                            lLinha.Append(lCodigo)
                            lLinha.Append("|")
                            lLinha.Append(.Item("Nome").ToString.Trim)
                            lLinha.Append("|")
                            lLinha.Append("01058|")
                            lLinha.Append(.Item("CNPJ"))
                            lLinha.Append("|")
                            If (.Item("CNPJ")) = "" Then
                                lLinha.Append(.Item("CPF"))
                            End If
                            lLinha.Append("|")
                            lLinha.Append(.Item("Inscricao Estadual"))
                            lLinha.Append("|")
                            If lCidadeIBGE.LocalizarNome(.Item("Estado"), .Item("Cidade")) Then
                                lLinha.Append(lCidadeIBGE.Codigo)
                                lLinha.Append("|")
                            Else
                                lLinha.Append("**ERRO**")
                                lLinha.Append("|")
                            End If
                            lLinha.Append(.Item("Inscricao Suframa"))
                            lLinha.Append("|")
                            lLinha.Append(.Item("Endereco").ToString.Trim)
                            lLinha.Append("|")
                            lLinha.Append(.Item("Numero").ToString.Trim)
                            lLinha.Append("|")
                            lLinha.Append(.Item("Complemento").ToString.Trim)
                            lLinha.Append("|")
                            lLinha.Append(.Item("Bairro").ToString.Trim)
                            lLinha.Append("|")

                            lArquivoGravacao.WriteLine(lLinha.ToString())

                            lTotalBloco0 += 1
                            lTotal0150 += 1
                        End If

                    End With
                Next
            End If

            lDataView.Dispose()

        Catch Ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0150Fornecedor Erro ao gerar registro 0150.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one 0190 line for each distinct unit of measure used by the products in
    ''' lListaProduto.
    ''' </summary>
    Private Sub GeraRegistro0190(pEmpresa As Short)
        Dim A As Int16

        Dim lDataView As DataView

        Dim lLista As String = ""

        lblMensagem.Text = "Aguarde... Gerando Registro 0190"
        Application.DoEvents()

        Try

            ' Joins the product codes into a comma-separated list for the IN clause. The codes 12,
            ' 35 and 40 give "12, 35, 40".
            For Each A In lListaProduto
                If lLista.Length > 0 Then
                    lLista += ", " + A.ToString
                Else
                    lLista = A.ToString
                End If
            Next

            'REG     Campo CTR    Nome Da Coluna 
            'REG         C   04   Texto fixo contendo "0190" 
            'UNID        C   06   Código da unidade de medida 
            'DESCR       C   00   Descrição da unidade de medida  

            lSbSQL.Clear()

            lSbSQL.Append("SELECT Unidade")
            lSbSQL.Append("  FROM Produto")

            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " + pEmpresa.ToString())
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            End If

            lSbSQL.Append("   AND Codigo IN ( ")
            ' An empty product list becomes "IN ( 0 )". This keeps the SQL valid and selects only
            ' a product whose code is 0, if there is one.
            If lLista = "" Then
                lSbSQL.Append("0")
            Else
                lSbSQL.Append(lLista)
            End If
            lSbSQL.Append(" )")

            ' GROUP BY Unidade returns each unit once, even when many products share it, so no
            ' unit line is repeated for this establishment.
            lSbSQL.Append(" GROUP BY Unidade")
            lSbSQL.Append(" ORDER BY Unidade")

            lDataView = gConexaoAzure.MontaDS(lSbSQL.ToString, "Produto").Tables(0).DefaultView

            If lDataView.Count > 0 Then
                For A = 0 To lDataView.Count - 1
                    lLinha.Clear()

                    lLinha.Append("|0190|")

                    lLinha.Append(lDataView.Item(A).Item("Unidade"))
                    lLinha.Append("|")
                    ' The unit's description comes from lUnidadeMedida by unit code. An unknown
                    ' code writes "**ERRO**" in place of the description, and the line is still
                    ' counted.
                    If lUnidadeMedida.LocalizarCodigo(lDataView.Item(A).Item("Unidade")) Then
                        lLinha.Append(lUnidadeMedida.Descricao)

                        lLinha.Append("|")
                    Else
                        lLinha.Append("**ERRO**")
                        lLinha.Append("|")
                    End If

                    lArquivoGravacao.WriteLine(lLinha.ToString())

                    lTotalBloco0 += 1
                    lTotal0190 += 1
                Next
            End If

            lDataView.Dispose()

        Catch Ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType().Name + ".GeraRegistro0190 Erro ao gerar registro 0190.", Err.Description, "lSbSQL=" + lSbSQL.ToString)
        End Try
    End Sub

End Class
