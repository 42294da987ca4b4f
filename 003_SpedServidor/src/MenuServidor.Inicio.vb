' Loads a company picker for the server menu and runs company-scoped work off global company
' values. On load, the Azure connection is opened, the combo is filled with companies marked as
' posto or conveniencia, and the first company's codes are copied into globals before the
' connection is closed. DefineEmpresa copies a company's codes into the globals. LoopEmpresaSped
' calls it for each posto company before running the import for that company. IntegracaoNuvem
' reads pending IntegracaoNuvem rows for the current gEmpresaBD and sends each row to a per-table
' handler, marking it integrated on success. So the globals must be set before IntegracaoNuvem
' runs.
Imports System.Windows.Forms.ToolStripMenuItem
Imports BrabeRio


Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form


    Private Sub MenuServidor_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

    End Sub

    ''' <summary>
    ''' The connection stays open from AbreConexao through the combo query, PreencheGridTabela and
    ''' the company lookup, and is closed only after them.
    ''' </summary>
    Private Sub MenuServidor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The window title ends with the version held in gVersaoSped.
        Text = "Menu Sped Fiscal (Servidor) " & gFuncoesDiversas.gVersaoSped
        PreparaData()

        If gConexaoAzure.AbreConexao() Then
            ' In SQL Server, a NULL [Nome Fantasia] or [Razao Social] would turn the whole concatenated
            ' Nome into NULL under the default concatenation setting, so ISNULL replaces it with ''.
            lSQL = "SELECT Codigo, ISNULL([Razao Social], '') + ' (' + ISNULL([Nome Fantasia], '') + ')' AS Nome"
            lSQL += " FROM Empresa"
            ' The two flags are joined with OR, so a company marked as either posto or
            ' conveniencia is listed. The true value is formatted by PreparaBooleano for the Azure
            ' database.
            lSQL += " WHERE [Tipo de Empresa Posto] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)
            lSQL += " OR [Tipo de Empresa Conveniencia] = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure)
            lSQL += " ORDER BY Nome"

            ' The combo shows the composed Nome, sorted by it, while SelectedValue carries the
            ' numeric Codigo used below.
            cboEmpresa.DisplayMember = "Nome"
            cboEmpresa.ValueMember = "Codigo"
            cboEmpresa.DataSource = gConexaoAzure.MontaDS(lSQL, "Cliente").Tables(0).DefaultView

        Else
            ' Without a connection the error is shown and logged, then End stops the whole
            ' application, so nothing after this block runs.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".Menu_Load Erro ao conectar com o Azure.", "", "")
            End
        End If

        PreencheGridTabela()
        ' Only a positive selected code leads to a lookup. CShort limits it to the Int16 range.
        If cboEmpresa.SelectedValue > 0 Then
            If lEmpresa.LocalizarCodigo(CShort(cboEmpresa.SelectedValue)) Then
                ' Unlike DefineEmpresa, this path leaves gEmpresaRazaoSocial unchanged.
                gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
                gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
            End If
        End If
        gConexaoAzure.FechaConexao()

        ' Focus starts in txtCodigo rather than in the company combo.
        Me.ActiveControl = txtCodigo

    End Sub

    ''' <summary>
    ''' Returns True only when LocalizarCodigo finds the code. Only then are the three globals
    ''' overwritten with lEmpresa's values. For example, a found code 3 sets gEmpresaAzure from
    ''' lEmpresa.Codigo and gEmpresaBD from lEmpresa.CodigoBD. On a miss, the globals and the False
    ''' result are left as they were.
    ''' </summary>
    Private Function DefineEmpresa(ByVal pCodigo As Int16) As Boolean
        Dim lRetorno As Boolean = False
        If lEmpresa.LocalizarCodigo(pCodigo) Then
            gFuncoesDiversas.gEmpresaAzure = lEmpresa.Codigo
            gFuncoesDiversas.gEmpresaBD = lEmpresa.CodigoBD
            gFuncoesDiversas.gEmpresaRazaoSocial = lEmpresa.RazaoSocial
            lRetorno = True
        End If

        Return lRetorno
    End Function

    Private Sub IntegracaoNuvem()
        Try
            '===========================================
            '===== Integração com Banco de DAdos SqlServer da Nuvem
            lSQL = "SELECT Data, [Nome da Tabela], [Chave de Acesso], [Tipo de Operacao]"
            lSQL += " FROM IntegracaoNuvem"
            ' gEmpresaBD is concatenated straight into the filter, so DefineEmpresa (or the load
            ' handler) must have set it first.
            lSQL += " WHERE Empresa = " & gFuncoesDiversas.gEmpresaBD
            ' Rows whose [Integrado Em] is NULL are the pending ones. Sorting by Data, then [Tipo
            ' de Operacao], replays changes in the order they were recorded.
            lSQL += "   AND [Integrado Em] IS NULL"
            lSQL += " ORDER BY Data, [Tipo de Operacao]"
            Dim lComando As DataView = lConexaoSgpNuvem.MontaDS(lSQL).Tables(0).DefaultView
            ' An empty result gives 0 To -1, so the loop body never runs. The Int16 counter caps
            ' the loop at 32767 rows.
            For iCx As Int16 = 0 To lComando.Count - 1
                ' Every branch follows the same pattern. When the table's handler returns True,
                ' DefineIntegrado is given the row's five key values (company, Data, table, key,
                ' operation). Any failure shows a blocking message box and moves on to the next
                ' row.
                If lComando.Item(iCx)("Nome da Tabela") = "MovimentoCupomFiscal" Then
                    If IntegracaoNuvemCupomFiscalCabecalho(lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                        If Not lIntegracaoNuvem.DefineIntegrado(gFuncoesDiversas.gEmpresaBD, lComando.Item(iCx)("Data"), lComando.Item(iCx)("Nome da Tabela"), _
                                                                            lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                            MessageBox.Show("Não foi possível integrar o registro IntegracaoNuvem!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    Else
                        ' A row whose handler fails is not marked, so it still has a NULL
                        ' [Integrado Em] and is selected again on the next run.
                        MessageBox.Show("Não foi possível localizar o registro IntegracaoNuvem para integrar!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                ElseIf lComando.Item(iCx)("Nome da Tabela") = "MovimentoCupomFiscalItem" Then
                    If IntegracaoNuvemCupomFiscalItem(lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                        If Not lIntegracaoNuvem.DefineIntegrado(gFuncoesDiversas.gEmpresaBD, lComando.Item(iCx)("Data"), lComando.Item(iCx)("Nome da Tabela"), _
                                                                            lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                            MessageBox.Show("Não foi possível integrar o registro IntegracaoNuvem!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    Else
                        MessageBox.Show("Não foi possível localizar o registro IntegracaoNuvem para integrar!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                ElseIf lComando.Item(iCx)("Nome da Tabela") = "Produto" Then
                    If IntegracaoNuvemProduto(lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                        If Not lIntegracaoNuvem.DefineIntegrado(gFuncoesDiversas.gEmpresaBD, lComando.Item(iCx)("Data"), lComando.Item(iCx)("Nome da Tabela"), _
                                                                            lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                            MessageBox.Show("Não foi possível integrar o registro IntegracaoNuvem!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    Else
                        MessageBox.Show("Não foi possível localizar o registro IntegracaoNuvem para integrar!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If


                ElseIf lComando.Item(iCx)("Nome da Tabela") = "EntradaProdutoCabecalho" Then
                    If IntegracaoNuvemEntradaProdutoCabecalho(lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                        If Not lIntegracaoNuvem.DefineIntegrado(gFuncoesDiversas.gEmpresaBD, lComando.Item(iCx)("Data"), lComando.Item(iCx)("Nome da Tabela"), _
                                                                            lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                            MessageBox.Show("Não foi possível integrar o registro IntegracaoNuvem!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    Else
                        MessageBox.Show("Não foi possível localizar o registro IntegracaoNuvem para integrar!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If


                ElseIf lComando.Item(iCx)("Nome da Tabela") = "EntradaProdutoItem" Then
                    If IntegracaoNuvemEntradaProdutoItem(lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                        If Not lIntegracaoNuvem.DefineIntegrado(gFuncoesDiversas.gEmpresaBD, lComando.Item(iCx)("Data"), lComando.Item(iCx)("Nome da Tabela"), _
                                                                            lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                            MessageBox.Show("Não foi possível integrar o registro IntegracaoNuvem!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    Else
                        MessageBox.Show("Não foi possível localizar o registro IntegracaoNuvem para integrar!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                ElseIf lComando.Item(iCx)("Nome da Tabela") = "Entrada_Combustivel_LMC" Then
                    If IntegracaoNuvemEntradaCombustivel(lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                        If Not lIntegracaoNuvem.DefineIntegrado(gFuncoesDiversas.gEmpresaBD, lComando.Item(iCx)("Data"), lComando.Item(iCx)("Nome da Tabela"), _
                                                                            lComando.Item(iCx)("Chave de Acesso"), lComando.Item(iCx)("Tipo de Operacao")) Then
                            MessageBox.Show("Não foi possível integrar o registro IntegracaoNuvem!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End If

                    Else
                        MessageBox.Show("Não foi possível localizar o registro IntegracaoNuvem para integrar!", "Erro ao Integrar Registro.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                Else
                    ' Rows naming any other table are only reported. They stay pending and
                    ' reappear on every later run.
                    MessageBox.Show("Tabela=" & lComando.Item(iCx)("Nome da Tabela") & vbNewLine & "Não Identificada!", _
                                    "Tabela desconhacida para Integração.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            Next

            ' Disposal is skipped when an exception jumps to the Catch block.
            lComando.Dispose()

        Catch ex As Exception
            ' Any exception ends the whole pass. The remaining rows wait for the next call, and
            ' the last SQL text is logged with the error.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".SgpIntegracaoNuvem Erro desconhecido.", Err.Description, "lSQL=" & lSQL)
        End Try
    End Sub


    ''' <summary>
    ''' Unlike the load combo, only posto companies are selected here, ordered by Codigo.
    ''' pTipoImportacao is passed unchanged to LoopImportaDoSgp for each company.
    ''' </summary>
    Private Sub LoopEmpresaSped(ByVal pTipoImportacao As String)
        Try
            lSQL = "SELECT Codigo, [Nome Fantasia]"
            lSQL += " FROM Empresa"
            lSQL += " WHERE [Tipo de Empresa Posto] = " & gFuncoesDiversas.PreparaBooleano(True, gBdFuncoesDiversas.bdEnumAzure)
            lSQL += " ORDER BY Codigo"
            Dim lComando As DataView = gConexaoAzure.MontaDS(lSQL, "Empresa").Tables(0).DefaultView
            For iCx As Int16 = 0 To lComando.Count - 1
                ' If the lookup fails, the global company values keep the previous iteration's
                ' company, so the import is skipped for this code.
                If DefineEmpresa(lComando.Item(iCx)("Codigo")) Then
                    ' LoopImportaDoSgp runs after DefineEmpresa has set the globals for this
                    ' company.
                    LoopImportaDoSgp(pTipoImportacao)
                End If
            Next
            lComando.Dispose()

        Catch ex As Exception
            ' An exception stops the loop, so companies after the failing one are not imported in
            ' this call.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".LoopEmpresaSped Erro desconhecido.", Err.Description, "")
        End Try
    End Sub


End Class
