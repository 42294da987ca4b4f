Partial Public Class ImportaNuvemParaCliente
    Inherits System.Windows.Forms.Form

#Region "Declaração de Variaveis Globais"
#End Region

#Region "Subs e Funcoes Privadas"
    ''' <summary>
    ''' Deletes and then rebuilds the cloud MovimentoCartao rows for the chosen date range. It first
    ''' offers to delete the rows that already exist there. Then, for each card administrator that
    ''' is not the company's own card, it reads four groups of local rows: debit and credit
    ''' settlements, then debit and credit movements. Each row is handed to IncluiMovimentoCartao.
    ''' The result is True once every administrator has been processed, even if single rows failed.
    ''' It is False only when an exception is caught.
    ''' </summary>
    Private Function SgpImportaMovimentoCartao() As Boolean
        Try

            Dim lDv As DataView
            Dim lAdm As Short
            Dim lMovimento As Integer
            ' Holds the count that the DELETE reports. It stays 0 when the user declines the
            ' deletion.
            Dim lExcluido As Integer = 0

#Region "Exclusão dos Movimentos de Cartão"

            ' Sets the return value to False up front, so an exception thrown anywhere below makes
            ' the function return False.
            SgpImportaMovimentoCartao = False

            ' lSbSQL is the shared builder that every query here reuses. Each statement must start
            ' with Clear, and the Catch block logs whatever text it last held.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT COUNT(1) AS Quantidade")
            lSbSQL.Append("  FROM MovimentoCartao")
            lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
            lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
            ' The user's free-text filter is appended verbatim as an extra AND condition. It
            ' therefore has to be valid SQL against the MovimentoCartao columns; an empty box adds
            ' nothing.
            If txtParcial.Text <> "" Then
                lSbSQL.Append(" AND ")
                lSbSQL.Append(txtParcial.Text)
                lSbSQL.Append(" ")
            End If

            ' COUNT always yields exactly one row, even with no matches, so reading lDv(0) is
            ' valid here.
            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCartao").Tables(0).DefaultView

            If lDv(0).Item("Quantidade") > 0 Then
                ' The default button is No (Button2), so pressing Enter keeps the existing rows
                ' and the import then runs on top of them.
                If MessageBox.Show(String.Format("Existe {0}{1}{2}{3}", lDv(0).Item("Quantidade"), " registro(s) na tabela MovimentoCartao!", vbCrLf, "Deseja Excluí-los antes de importar?"), _
                    "Exclusão de MovimentoCartao!", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then

                    ' Repeats the company, date and partial-filter conditions of the count query
                    ' exactly, so the rows deleted are the ones the user was just told about.
                    lSbSQL.Clear()
                    lSbSQL.Append("DELETE")
                    lSbSQL.Append("  FROM MovimentoCartao")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumAzure))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumAzure))
                    If txtParcial.Text <> "" Then
                        lSbSQL.Append(" AND ")
                        lSbSQL.Append(txtParcial.Text)
                        lSbSQL.Append(" ")
                    End If

                    ' The returned value is treated as the number of deleted rows. For example, 0
                    ' after a count of 12 takes the error branch below.
                    lExcluido = gConexaoAzure.ExecutaComandoSQLSemRetorno(lSbSQL.ToString, 1000)

                    If lExcluido > 0 Then
                        MessageBox.Show(String.Format("Foi excluído {0}{1}", lExcluido, " registro(s) da tabela MovimentoCartao!"), _
                            "Registros Excluídos com Sucesso!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        ' lDv still holds the count query here, because it is only reassigned to
                        ' the administrator list further down.
                        MessageBox.Show(String.Format("Não foi possível excluir os {0}{1}", lDv(0).Item("Quantidade"), " registro(s) da tabela MovimentoCartao!"), _
                            "Erro ao Excluir Registros!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End If
            End If

#End Region

#Region "Inclusão Baixas de Cartão Débito e Dinheiro Eletrônico"
            ' Lists the card administrators in the cloud database. The Codigo of each one is
            ' stored on every imported row, and its debit and credit card codes select the local
            ' rows.
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, [Codigo Cartao Debito], [Codigo Cartao Credito]")
            lSbSQL.Append("  FROM AdministradoraCartao")
            lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaAzure.ToString)
            ' Only administrators whose [Cartao Proprio] is False are imported. The boolean
            ' literal is formatted for the cloud database.
            lSbSQL.AppendFormat("   AND [Cartao Proprio] = {0}", gFuncoesDiversas.PreparaBooleano(False, gBdFuncoesDiversas.bdEnumAzure))
            If txtParcial.Text <> "" Then
                lSbSQL.Append(" AND ")
                ' The partial filter names the MovimentoCartao column [Codigo da ADM], which
                ' corresponds to Codigo in AdministradoraCartao. So "[Codigo da ADM] = 5" becomes
                ' "Codigo = 5" and limits the administrators instead. Any other filter text is
                ' applied as typed.
                If txtParcial.Text.Contains("[Codigo da ADM]") Then
                    lSbSQL.Append(txtParcial.Text.Replace("[Codigo da ADM]", "Codigo"))
                Else
                    lSbSQL.Append(txtParcial.Text)
                End If
                lSbSQL.Append(" ")
            End If
            ' Ordering by Codigo makes administrators import in a stable sequence, and the
            ' progress label follows that order.
            lSbSQL.Append(" ORDER BY Codigo")
            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "AdministradoraCartao").Tables(0).DefaultView

            If lDv.Count > 0 Then
                ' lAdm is a Short, so this loop handles at most 32,768 administrator rows.
                For lAdm = 0 To lDv.Count - 1

                    ' DoEvents after each label change lets the form repaint during the long
                    ' blocking loops. While it runs, other queued UI events are processed too.
                    lblMensagem.Text = String.Concat("Aguarde... Lendo Baixa_Cartao_Debito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    lSbSQL.Append("[Valor Administrativo], [Numero do Movimento do Caixa], [Numero do Movimento do Caixa Baixa], ")
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, [Data da Baixa] ")
                    lSbSQL.Append("  FROM Baixa_Cartao_Credito")
                    ' Local reads use gEmpresaBD and dates formatted for the local database
                    ' (bdEnumSgp). The cloud side uses gEmpresaAzure and bdEnumAzure, so each side
                    ' gets its own company number and date syntax.
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    ' Selects local rows by the administrator's debit card code. Rows whose card
                    ' code matches no listed administrator are never imported.
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    ' The sort order decides the order in which rows reach IncluiMovimentoCartao
                    ' and the sequence shown in the progress counter.
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    ' lDvMovimentoCartao is shared with IncluiMovimentoCartao, which receives only
                    ' a row index. The view must therefore be loaded before each loop, and it is
                    ' replaced by each of the four queries.
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Baixa Debito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        ' The administrator's cloud Codigo and False accompany each debit-code
                        ' row. A failure only shows the row's date, period and launch number, and
                        ' the loop carries on with the next row.
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), False) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Baixa_Cartao_Credito - Débito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

                    lblMensagem.Text = String.Concat("Aguarde... Lendo Baixa_Cartao_Credito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    lSbSQL.Append("[Valor Administrativo], [Numero do Movimento do Caixa], [Numero do Movimento do Caixa Baixa], ")
                    ' Unlike the debit settlement query, this one returns Null for [Data da
                    ' Baixa], so the column set stays identical while no settlement date is
                    ' carried over.
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, Null AS [Data da Baixa] ")
                    lSbSQL.Append("  FROM Baixa_Cartao_Credito")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Baixa Credito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        ' The same call as for debit rows, but with True for rows selected by the
                        ' credit card code.
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), True) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Baixa_Cartao_Credito - Crédito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

#End Region

#Region "Inclusão Movimento Cartão de Débito e Dinheiro Eletrônico"

                    ' This group and the next run inside the same administrator loop, after both
                    ' settlement groups. Each administrator therefore contributes up to four reads
                    ' in a fixed order.
                    lblMensagem.Text = String.Concat("Aguarde... Lendo Movimento_Cartao_Credito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    ' Movement rows have no settlement data, so [Valor Administrativo] and [Numero
                    ' do Movimento do Caixa Baixa] are returned as 0 and [Data da Baixa] as Null.
                    ' This keeps the column layout the same as the settlement queries, so one
                    ' include routine serves all four groups.
                    lSbSQL.Append("0 AS [Valor Administrativo], [Numero do Movimento do Caixa], 0 AS [Numero do Movimento do Caixa Baixa], ")
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, Null AS [Data da Baixa] ")
                    lSbSQL.Append("  FROM Movimento_Cartao_Credito")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Debito").ToString)
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    ' If the query returns no rows, Count - 1 is -1 and the loop body never runs.
                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Movimento Debito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), False) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Movimento_Cartao_Credito - Débito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

                    lblMensagem.Text = String.Concat("Aguarde... Lendo Movimento_Cartao_Credito... Codigo: ", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    Application.DoEvents()

                    lSbSQL.Clear()
                    lSbSQL.Append("SELECT [Data de Emissao], Periodo, [Tipo do Movimento], [Numero do Lancamento], ")
                    lSbSQL.Append("[Data do Vencimento], Valor, [Numero do Cartao], Nome, [Taxa Administrativa], ")
                    lSbSQL.Append("0 AS [Valor Administrativo], [Numero do Movimento do Caixa], 0 AS [Numero do Movimento do Caixa Baixa], ")
                    lSbSQL.Append("[Numero da Ilha], Autorizacao, NSU, Null AS [Data da Baixa] ")
                    lSbSQL.Append("  FROM Movimento_Cartao_Credito")
                    lSbSQL.AppendFormat(" WHERE Empresa = {0}", gFuncoesDiversas.gEmpresaBD.ToString)
                    lSbSQL.AppendFormat("   AND [Data de Emissao] >= {0}", gFuncoesDiversas.PreparaData(lDataInicial, gBdFuncoesDiversas.bdEnumSgp))
                    lSbSQL.AppendFormat("   AND [Data de Emissao] <= {0}", gFuncoesDiversas.PreparaData(lDataFinal, gBdFuncoesDiversas.bdEnumSgp))
                    ' Second movement read for the same administrator, this time by its credit
                    ' card code. For example, an administrator with debit code 3 and credit code 4
                    ' reads movements for card 3 here first and then card 4.
                    lSbSQL.AppendFormat("   AND [Codigo do Cartao] = {0}", lDv(lAdm).Item("Codigo Cartao Credito").ToString)
                    lSbSQL.Append(" ORDER BY [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento]")
                    lDvMovimentoCartao = lConexaoSgp.MontaDS(lSbSQL.ToString).Tables(0).DefaultView

                    For lMovimento = 0 To lDvMovimentoCartao.Count - 1
                        lblMensagem.Text = String.Concat("Aguarde... Importando MovimentoCartao (Movimento Credito) ( ", CStr(lMovimento + 1).ToString, " de ", lDvMovimentoCartao.Count.ToString, " )")
                        Application.DoEvents()
                        ' Movement rows selected by the credit card code pass True, matching the
                        ' settlement credit group.
                        If Not IncluiMovimentoCartao(lMovimento, lDv(lAdm).Item("Codigo"), True) Then
                            MessageBox.Show(String.Format("{0}{1}{2}{3}{4}{5}{6}{7}", "Não foi possível incluir o MovimentoCartao" & vbCrLf & "Origem: Movimento_Cartao_Credito - Crédito." & vbCrLf & "Data=", lDvMovimentoCartao(lMovimento).Item("Data de Emissao"), vbCrLf, "Periodo=", lDvMovimentoCartao(lMovimento).Item("Periodo"), vbCrLf, "Número do Lançamento=", lDvMovimentoCartao(lMovimento).Item("Numero do Lancamento")), _
                                "Erro de Integridade", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If
                    Next

#End Region

                Next

                ' Runs only when at least one administrator was listed, which is the only case in
                ' which the loops assigned lDvMovimentoCartao.
                lDvMovimentoCartao.Dispose()
            End If
            lDv.Dispose()
            ' Reached after all administrators, even when individual rows failed to be included or
            ' the deletion reported nothing removed.
            Return True

        Catch ex As Exception
            ' Any unexpected error stops the whole import at that point. Rows already included
            ' stay in place, and the function returns the False set at the start.
            MessageBox.Show(String.Concat(Me.GetType.Name, ".SgpImportaMovimentoCartao Erro desconhecido." & vbCrLf & Err.Description), "Erro Desconhecido.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The log records the text last built in lSbSQL, which usually identifies the query
            ' that was running or had just run when the error occurred.
            gFuncoesDiversas.CriaLog(String.Concat(Me.GetType.Name, ".SgpImportaMovimentoCartao Erro desconhecido."), Err.Description, String.Concat("lSbSQL=", lSbSQL.ToString))
        End Try
    End Function

#End Region

End Class
