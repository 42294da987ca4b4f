' Copies products, Z-reduction records and customers from the local database (SQL Server, or
' PostgreSQL for products) into the Azure tables for the company in
' gFuncoesDiversas.gEmpresaAzure. Each import method builds its SQL in the shared field lSbSQL,
' loads the source rows into a shared DataView field (lDvProduto or lDvReducaoZ), and walks it by
' index. Each row goes to a per-row insert method that receives only the index, so the DataView
' must be filled before the loop starts. The product import runs incrementally from the newest
' Azure change date or in full. The full product and Z-reduction imports first offer to delete
' what Azure already holds.
Imports System.Text
Imports BrabeRio

Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Incremental product import: only source products changed at or after the newest change date
    ''' already stored in Azure are sent.
    ''' </summary>
    Private Function SgpImportaProdutoAtualizacao() As Boolean
        Dim lDvProdutoAzure As DataView
        ' lI is Integer, so the loop can count past 32767 rows.
        ' An error in the loop is reported by the catch after the earlier rows were already imported.
        Dim lI As Integer
        Dim lDataAlteracao As Date

        SgpImportaProdutoAtualizacao = False

        Try

            ' lSbSQL is shared by every method here, so it is cleared before each new statement;
            ' the Catch logs whatever statement it last held.
            lSbSQL.Clear()
            ' TOP 1 with ORDER BY ... DESC yields the single most recent change date for this
            ' company.
            lSbSQL.Append("SELECT TOP 1 [Data da Alteracao]")
            lSbSQL.Append(" FROM Produto")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append(" ORDER BY [Data da Alteracao] DESC")
            lDvProdutoAzure = gConexaoAzure.MontaDS(lSbSQL.ToString, "Produto").Tables(0).DefaultView

            ' If Azure has no product for this company, Item(0) raises, the Catch reports it and
            ' nothing is imported. A NULL date also fails on assignment to a Date.
            lDataAlteracao = lDvProdutoAzure.Item(0).Item("Data da Alteracao")

            lDvProdutoAzure.Dispose()

            lSbSQL.Clear()
            ' For any TipoBD other than these two, no query runs and lDvProduto keeps whatever it
            ' held before.
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lSbSQL.Append("SELECT Codigo, Nome, [Codigo de Barra], Unidade, [Tipo de Produto], [Codigo NCM], [Codigo da Aliquota], ")
                lSbSQL.Append("[Tipo de Combustivel], [Codigo do Servico], [Data da Alteracao], [Codigo do Grupo], [Codigo ANP]")
                lSbSQL.Append(" FROM Produto")
                ' The comparison is >=, so products whose change date equals the newest Azure date
                ' are fetched again. The date is formatted for the source database through
                ' bdEnumSgp.
                lSbSQL.Append(" WHERE [Data da Alteracao] >= " & gFuncoesDiversas.PreparaDataHora(lDataAlteracao, gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(" ORDER BY Codigo")
                lDvProduto = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                ' The PostgreSQL columns are aliased to the SQL Server column names so
                ' IncluiProduto can read either result the same way. Tipo de Produto, Tipo de
                ' Combustivel and Codigo do Servico are filled with constants, and no Codigo ANP
                ' column is selected.
                lSbSQL.Append("SELECT subcodigo AS Codigo, descricao AS Nome, codigo_barras AS ""Codigo de Barra"", unidade AS Unidade, 0 AS ""Tipo de Produto"", codificacao_fiscal AS ""Codigo NCM"", aliquota_estadual AS ""Codigo da Aliquota"", ")
                lSbSQL.Append("'' AS ""Tipo de Combustivel"", 0 AS ""Codigo do Servico"", data_alteracao AS ""Data da Alteracao"", codigo_grupo AS ""Codigo do Grupo""")
                lSbSQL.Append(" FROM produto")
                lSbSQL.Append(" WHERE data_alteracao >= " & gFuncoesDiversas.PreparaDataHora(lDataAlteracao, gFuncoesDiversas.bdEnumSgp))
                lSbSQL.Append(" ORDER BY Codigo")
                lDvProduto = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            End If

            If lDvProduto.Count > 0 Then
                For lI = 0 To lDvProduto.Count - 1
                    ' DoEvents lets the label repaint during the loop, e.g. the first of 250 rows
                    ' shows "(1 de 250 )".
                    lblMensagem.Text = "Aguarde... Importando Produto (" & (lI + 1).ToString & " de " & lDvProduto.Count.ToString & " )"
                    Application.DoEvents()

                    ' A failed row only shows a message and the loop moves on, so one bad product
                    ' does not stop the rest. True is passed here, while the full import passes
                    ' False.
                    If Not IncluiProduto(lI, True) Then
                        MessageBox.Show("Não foi possível incluir o Produto Codigo=" & lDvProduto.Item(lI).Item("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Next
            End If

            lDvProduto.Dispose()

        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".SgpImportaProdutoAtualizacao Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".SgpImportaProdutoAtualizacao Erro desconhecido.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Full product import: every source product, with no date filter, after optionally emptying
    ''' this company's Azure products.
    ''' </summary>
    Private Function SgpImportaProdutoCompleto() As Boolean
        Dim lDvProdutoAzure As DataView
        Dim lI As Integer
        Dim lTotalExclusao As Integer

        SgpImportaProdutoCompleto = False

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
            lSbSQL.Append(" FROM Produto")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lDvProdutoAzure = gConexaoAzure.MontaDS(lSbSQL.ToString, "Produto").Tables(0).DefaultView

            ' Quantidade comes from COUNT(1), so it is always one row. The delete is offered only
            ' when it is above zero.
            If lDvProdutoAzure.Item(0).Item("Quantidade") > 0 Then
                ' Button2 makes No the default, so pressing Enter keeps the existing Azure rows
                ' and the import proceeds on top of them.
                If MessageBox.Show("Existe " & lDvProdutoAzure.Item(0).Item("Quantidade") & " registro(s) na tabela Produto!" & vbNewLine & "Deseja Excluí-los antes de importar?", "Exclusão de Produtos!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    lSbSQL.Clear()
                    lSbSQL.Append("DELETE")
                    lSbSQL.Append(" FROM Produto")
                    lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)

                    ' The returned count decides success: zero affected rows is reported as a
                    ' failed deletion even though no exception occurred.
                    lTotalExclusao = gConexaoAzure.ExecutaComandoSQLSemRetorno(lSbSQL.ToString, 1000)

                    If lTotalExclusao > 0 Then
                        MessageBox.Show("Foi excluído " & lTotalExclusao & " registro(s) da tabela Produto!", "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        ' The message repeats the count read before the DELETE, since nothing was
                        ' removed.
                        MessageBox.Show("Não foi possível excluir os " & lDvProdutoAzure.Item(0).Item("Quantidade") & " registro(s) da tabela Produto!", "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End If

            ' The Azure view is disposed only after the last message that reads its Quantidade.
            lDvProdutoAzure.Dispose()

            lSbSQL.Clear()
            If lEmpresa.TipoBD = "SQLSERVER" Then
                lSbSQL.Append("SELECT Codigo, Nome, [Codigo de Barra], Unidade, [Tipo de Produto], [Codigo NCM], [Codigo da Aliquota], ")
                lSbSQL.Append("[Tipo de Combustivel], [Codigo do Servico], [Data da Alteracao], [Codigo do Grupo], [Codigo ANP]")
                lSbSQL.Append(" FROM Produto")
                lSbSQL.Append(" ORDER BY Codigo")
                lDvProduto = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ElseIf lEmpresa.TipoBD = "POSTGRESQL" Then
                lSbSQL.Append("SELECT subcodigo AS Codigo, descricao AS Nome, codigo_barras AS ""Codigo de Barra"", unidade AS Unidade, 0 AS ""Tipo de Produto"", codificacao_fiscal AS ""Codigo NCM"", aliquota_estadual AS ""Codigo da Aliquota"", ")
                lSbSQL.Append("'' AS ""Tipo de Combustivel"", 0 AS ""Codigo do Servico"", data_alteracao AS ""Data da Alteracao"", codigo_grupo AS ""Codigo do Grupo""")
                lSbSQL.Append(" FROM produto")
                lSbSQL.Append(" ORDER BY Codigo")
                lDvProduto = lConexaoPostgre.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            End If
            If lDvProduto.Count > 0 Then
                For lI = 0 To lDvProduto.Count - 1
                    lblMensagem.Text = "Aguarde... Importando Produto (" & (lI + 1).ToString & " de " & lDvProduto.Count.ToString & " )"
                    Application.DoEvents()

                    ' False is passed as the second argument, unlike the incremental import, which
                    ' passes True.
                    If Not IncluiProduto(lI, False) Then
                        MessageBox.Show("Não foi possível incluir o Produto Codigo=" & lDvProduto.Item(lI).Item("Codigo"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Next
            End If

            lDvProduto.Dispose()

        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".SgpImportaProdutoCompleto Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".SgpImportaProdutoCompleto Erro desconhecido.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Imports Z-reduction summaries for the period lDataInicial to lDataFinal, both ends
    ''' inclusive, optionally clearing Azure's records for the same period first.
    ''' </summary>
    Private Function SgpImportaReducaoZ() As Boolean
        Dim lDvReducaoZAzure As DataView
        Dim lI As Integer
        Dim lTotalExclusao As Integer

        SgpImportaReducaoZ = False

        Try

            lSbSQL.Clear()
            lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
            lSbSQL.Append("  FROM MovimentoReducaoZ")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            ' Azure dates are formatted with bdEnumAzure and source dates with bdEnumSgp, because
            ' each database receives its own literal format.
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
            lDvReducaoZAzure = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoReducaoZ").Tables(0).DefaultView

            If lDvReducaoZAzure.Item(0).Item("Quantidade") > 0 Then
                If MessageBox.Show("Existe " & lDvReducaoZAzure.Item(0).Item("Quantidade") & " registro(s) na tabela MovimentoReducaoZ!" & vbNewLine & "Deseja Excluí-los antes de importar?", "Exclusão de Reducao Z!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    lSbSQL.Clear()
                    lSbSQL.Append("DELETE")
                    lSbSQL.Append("  FROM MovimentoReducaoZ")
                    lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
                    ' The DELETE uses the same company and date range as the count above, so only
                    ' the period being imported is cleared.
                    lTotalExclusao = gConexaoAzure.ExecutaComandoSQLSemRetorno(lSbSQL.ToString, 1000)

                    If lTotalExclusao > 0 Then
                        MessageBox.Show("Foi excluído " & lTotalExclusao & " registro(s) da tabela  MovimentoReducaoZ!", "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("Não foi possível excluir os " & lDvReducaoZAzure.Item(0).Item("Quantidade") & " registro(s) da tabela MovimentoReducaoZ!", "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End If

            lDvReducaoZAzure.Dispose()

            lSbSQL.Clear()
            ' Unlike the product import, this query runs only against lConexaoSgp, with no TipoBD
            ' branch.
            lSbSQL.Append("SELECT Empresa, Data, Numero, [ECF Numero], [Contagem de Operacao Inicial], ")
            lSbSQL.Append("[Contagem de Operacao Final], [Totalizador Geral Final], [Totalizador Geral Inicial], ")
            lSbSQL.Append("[Cancelamento de Item], [Valor Contabil], Isentas, [Substituicao Tributaria], [ICMS 17], ")
            lSbSQL.Append("[Contador de Reducoes Z], [Observacao 1], [Observacao 2], [ICMS 12], [Contagem de Reinicio de Operacao], ")
            lSbSQL.Append("Desconto, Acrescimo, [Nao Incidencia], [ICMS 3], [ICMS 7], [ICMS 25], [ICMS 13], [ICMS 19]")
            lSbSQL.Append("  FROM Mapa_Resumo")
            ' The source is filtered by gEmpresaBD, the local company code, while Azure rows are
            ' keyed by gEmpresaAzure.
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD)
            lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
            lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
            ' The order by date, then ECF number, then Numero fixes the sequence in which rows are
            ' inserted.
            lSbSQL.Append(" ORDER BY Data, [ECF Numero], Numero")
            lDvReducaoZ = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView
            ' There is no Count check here: with zero rows the bounds are 0 To -1 and the loop
            ' body never runs.
            For lI = 0 To lDvReducaoZ.Count - 1
                lblMensagem.Text = "Aguarde... Importando Reducao Z ( " & (lI + 1).ToString & " de " & lDvReducaoZ.Count.ToString & " )"
                Application.DoEvents()

                If Not IncluiMovimentoReducaoZ(lI) Then
                    MessageBox.Show("Não foi possível incluir a Reducao Z de Numero=" & lDvReducaoZ.Item(lI).Item("Numero"), "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Next

            lDvReducaoZ.Dispose()

        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".SgpImportaReducaoZ Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".SgpImportaReducaoZ Erro desconhecido.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Maps row pI of lDvCliente onto the shared lCliente object, then inserts it. When
    ''' pSeExisteAltera is True and the code already exists in Azure, it updates the row instead. It
    ''' returns True only if that insert or update reports success.
    ''' </summary>
    Private Function IncluiCliente(ByVal pI As Integer, ByVal pSeExisteAltera As Boolean) As Boolean
        Dim lExisteCodigo As Boolean
        lExisteCodigo = False

        IncluiCliente = False

        Try

            lCliente.Empresa = gFuncoesDiversas.gEmpresaAzure
            lCliente.Codigo = lDvCliente.Item(pI).Item("Codigo")
            ' Mid keeps at most the first 40 characters, and a shorter name is kept whole.
            lCliente.Nome = Mid(lDvCliente.Item(pI).Item("Razao Social"), 1, 40)
            lCliente.CNPJ = lDvCliente.Item(pI).Item("CGC")
            ' A CGC shorter than 14 characters is dropped, e.g. 13 characters gives an empty CNPJ.
            If lCliente.CNPJ.Length < 14 Then
                lCliente.CNPJ = ""
            End If
            lCliente.CPF = lDvCliente.Item(pI).Item("CPF")
            ' A CPF longer than 11 characters is blanked, while shorter ones are kept as they are.
            If lCliente.CPF.Length > 11 Then
                lCliente.CPF = ""
            End If
            If IsDBNull(lDvCliente.Item(pI).Item("Inscricao Estadual")) Then
                lCliente.InscricaoEstadual = ""
            Else
                lCliente.InscricaoEstadual = gFuncoesDiversas.RetiraCacacter(lDvCliente.Item(pI).Item("Inscricao Estadual"))
            End If
            lCliente.InscricaoSuframa = ""
            If IsDBNull(lDvCliente.Item(pI).Item("Endereco")) Then
                lCliente.Endereco = ""
            Else
                lCliente.Endereco = Mid(lDvCliente.Item(pI).Item("Endereco"), 1, 40)
            End If
            lCliente.Numero = ""
            lCliente.Complemento = ""
            If IsDBNull(lDvCliente.Item(pI).Item("Bairro")) Then
                lCliente.Bairro = ""
            Else
                lCliente.Bairro = Mid(lDvCliente.Item(pI).Item("Bairro"), 1, 30)
            End If
            ' ToString turns a NULL Cidade or UF into an empty string before ToUpper, so no
            ' IsDBNull check is needed here.
            lCliente.Cidade = lDvCliente.Item(pI).Item("Cidade").ToString.ToUpper
            lCliente.Estado = lDvCliente.Item(pI).Item("UF").ToString.ToUpper
            If IsDBNull(lDvCliente.Item(pI).Item("CEP")) Then
                ' Customers without a CEP get this fixed postal code.
                lCliente.CEP = "74000000"
            Else
                lCliente.CEP = lDvCliente.Item(pI).Item("CEP")
            End If
            lCliente.CodigoPais = "01058"
            If IsDBNull(lDvCliente.Item(pI).Item("Telefone")) Then
                lCliente.Telefone = ""
            Else
                If lDvCliente.Item(pI).Item("Telefone").ToString.Length = 12 Then
                    ' The unmasked value is written back into the DataView row itself, so the
                    ' source row changes along with lCliente.
                    lDvCliente.Item(pI).Item("Telefone") = gFuncoesDiversas.DesmascaraTelefone(lDvCliente.Item(pI).Item("Telefone"))
                End If
                If lDvCliente.Item(pI).Item("Telefone").ToString.Length = 11 Then
                    ' Eleven-character numbers lose their first character, e.g. "06232345678"
                    ' becomes "6232345678". Any other length is copied unchanged.
                    lCliente.Telefone = Mid(lDvCliente.Item(pI).Item("Telefone"), 2, 10)
                Else
                    lCliente.Telefone = lDvCliente.Item(pI).Item("Telefone")
                End If
            End If
            If IsDBNull(lDvCliente.Item(pI).Item("FAX")) Then
                lCliente.Fax = ""
            Else
                ' The fax number follows the same rules as the telephone: values of 12 characters
                ' are unmasked and written back, and values of 11 characters drop their first
                ' character.
                If lDvCliente.Item(pI).Item("FAX").ToString.Length = 12 Then
                    lDvCliente.Item(pI).Item("FAX") = gFuncoesDiversas.DesmascaraTelefone(lDvCliente.Item(pI).Item("FAX"))
                End If
                If lDvCliente.Item(pI).Item("FAX").ToString.Length = 11 Then
                    lCliente.Fax = Mid(lDvCliente.Item(pI).Item("FAX"), 2, 10)
                Else
                    lCliente.Fax = lDvCliente.Item(pI).Item("FAX")
                End If
            End If

            If IsDBNull(lDvCliente.Item(pI).Item("Email")) Then
                lCliente.Email = ""
            Else
                lCliente.Email = lDvCliente.Item(pI).Item("Email")
            End If

            If IsDBNull(lDvCliente.Item(pI).Item("Data da Alteracao")) Then
                ' A missing change date gets a fixed default, parsed by CDate with the current
                ' culture's date format.
                lCliente.DataAlteracao = CDate("01/01/2015")
            Else
                lCliente.DataAlteracao = CDate(lDvCliente.Item(pI).Item("Data da Alteracao"))
            End If

            ' ExisteCodigo is queried only when pSeExisteAltera is True. With False, Incluir is
            ' always attempted, even for codes that already exist.
            If pSeExisteAltera Then
                If lCliente.ExisteCodigo(lCliente.Empresa, lCliente.Codigo) Then
                    lExisteCodigo = True
                End If
            End If

            If lExisteCodigo Then
                If lCliente.Alterar(lCliente.Empresa, lCliente.Codigo) Then
                    IncluiCliente = True
                End If
            Else
                If lCliente.Incluir Then
                    IncluiCliente = True
                End If
            End If

        Catch ex As Exception
            MessageBox.Show(Me.GetType.Name & ".IncluiCliente Erro desconhecido." & vbNewLine & Err.Description, "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The log records only the row index, since lSbSQL is not used by this method.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".IncluiCliente Erro desconhecido.", Err.Description, "pI=" & pI.ToString)
        End Try

    End Function

End Class
