Partial Public Class MenuServidor
    Inherits System.Windows.Forms.Form

    ' [Chave de Acesso] e [Tipo de Operacao] da IntegracaoNuvem: ver o comentário em db/sgp_nuvem.sql.
    Private lSgpMovCupomFiscal As New cSgpMovCupomFiscal
    ''' <summary>
    ''' This field and lSgpMovCupomFiscal keep state between calls. LocalizarNaNuvem loads the cloud
    ''' record into the instance, and the Incluir or Alterar that follows writes whatever the
    ''' instance holds. A lookup and its write must therefore use the same instance, with no other
    ''' lookup in between.
    ''' </summary>
    Private lSgpMovCupomFiscalItem As New cSgpMovCupomFiscalItem

    Private Sub btnIntegracaoAutomatica_Click(sender As System.Object, e As System.EventArgs) Handles btnIntegracaoAutomatica.Click
        ' LoopEmpresaSped lê a lista de empresas no Azure, que fica aberto até o fim do loop.
        If gConexaoAzure.AbreConexao Then
            LoopEmpresaSped("IntegracaoNuvem")
            gConexaoAzure.FechaConexao()
        Else
            ' When the connection fails, the message is shown and the failure logged before End,
            ' and End stops the whole application, not just this handler.
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".btnIntegracaoAutomatica_Click Erro ao conectar com o Azure.", "", "")
            End
        End If
    End Sub

    Private Sub ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ImportaDadosDaNúvemParaBDDoClienteToolStripMenuItem.Click
        ' The import form opens modally. Using disposes it when the dialog closes, so each click
        ' builds a fresh form.
        Using lImporta As New ImportaNuvemParaCliente
            lImporta.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' pChaveAcesso carries five key parts separated by "|@|", and CDate must be able to convert
    ''' the third. Code 3 deletes on the client without consulting the cloud. Codes 1 and 2 first
    ''' load the cloud record, then insert or update it on the client. Any other code or a failed
    ''' lookup returns False. Fewer than five parts or an unparsable date throws, is logged, and
    ''' also returns False.
    ''' </summary>
    Private Function IntegracaoNuvemCupomFiscalCabecalho(ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        Dim lChave() As String = Split(pChaveAcesso, "|@|")
        ' Assigning the function name sets the default False. Unmatched codes and the Catch path
        ' both fall through to it.
        IntegracaoNuvemCupomFiscalCabecalho = False
        Try
            If pTipoOperacao = "3" Then
                Return lSgpMovCupomFiscal.Excluir(lChave(0), lChave(1), CDate(lChave(2)), lChave(3), lChave(4))
            ElseIf LocalizarNaNuvem(Function() lSgpMovCupomFiscal.LocalizarCodigo(lChave(0), lChave(1), CDate(lChave(2)), lChave(3), lChave(4))) Then
                If pTipoOperacao = "1" Then
                    ' Incluir takes no key. It inserts the values that the LocalizarCodigo just
                    ' above loaded into the instance.
                    Return lSgpMovCupomFiscal.Incluir()
                ElseIf pTipoOperacao = "2" Then
                    Return lSgpMovCupomFiscal.Alterar(lChave(0), lChave(1), CDate(lChave(2)), lChave(3), lChave(4))
                End If
            End If
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".IntegracaoNuvemCupomFiscalCabecalho Erro desconhecido.", Err.Description, "pChaveAcesso=" & pChaveAcesso)
        End Try
    End Function

    ''' <summary>
    ''' This follows the same flow as the header function, on the item instance. Only the first five
    ''' key parts are read, so any extra part is ignored.
    ''' </summary>
    Private Function IntegracaoNuvemCupomFiscalItem(ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        Dim lChave() As String = Split(pChaveAcesso, "|@|")
        IntegracaoNuvemCupomFiscalItem = False
        Try
            If pTipoOperacao = "3" Then
                Return lSgpMovCupomFiscalItem.Excluir(lChave(0), lChave(1), CDate(lChave(2)), lChave(3), lChave(4))
            ElseIf LocalizarNaNuvem(Function() lSgpMovCupomFiscalItem.LocalizarCodigo(lChave(0), lChave(1), CDate(lChave(2)), lChave(3), lChave(4))) Then
                If pTipoOperacao = "1" Then
                    Return lSgpMovCupomFiscalItem.Incluir()
                ElseIf pTipoOperacao = "2" Then
                    Return lSgpMovCupomFiscalItem.Alterar(lChave(0), lChave(1), CDate(lChave(2)), lChave(3), lChave(4))
                End If
            End If
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".IntegracaoNuvemCupomFiscalItem Erro desconhecido.", Err.Description, "pChaveAcesso=" & pChaveAcesso)
        End Try
    End Function

    Private Function IntegracaoNuvemProduto(ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        ' Produto is keyed by the single column Codigo, so pChaveAcesso must have one part, which
        ' is converted to that column's type.
        Return IntegracaoNuvemTabela("Produto", pChaveAcesso, pTipoOperacao, "Codigo")
    End Function

    Private Function IntegracaoNuvemEntradaProdutoCabecalho(ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        ' The key parts must arrive in this column order, for example
        ' empresa|@|fornecedor|@|documento|@|serie|@|modelo.
        Return IntegracaoNuvemTabela("EntradaProdutoCabecalho", pChaveAcesso, pTipoOperacao, "Empresa", "Codigo do Fornecedor", "Numero do Documento", "Serie", "Modelo")
    End Function

    Private Function IntegracaoNuvemEntradaProdutoItem(ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        ' This is the header key plus Ordem, so pChaveAcesso needs six parts.
        Return IntegracaoNuvemTabela("EntradaProdutoItem", pChaveAcesso, pTipoOperacao, "Empresa", "Codigo do Fornecedor", "Numero do Documento", "Serie", "Modelo", "Ordem")
    End Function

    Private Function IntegracaoNuvemEntradaCombustivel(ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        ' The Data part goes through Convert.ChangeType to the column's date type, so it must
        ' parse in the current culture.
        Return IntegracaoNuvemTabela("Entrada_Combustivel_LMC", pChaveAcesso, pTipoOperacao, "Empresa", "Data", "Numero da Nota", "Tipo de Combustivel")
    End Function

    ''' <summary>
    ''' As classes cSgp* leem pelo gConnSgp: apontado por um instante para o sgp_nuvem, a própria
    ''' classe localiza o registro da nuvem e fica com os valores dele para gravar no BD do cliente.
    ''' </summary>
    Private Function LocalizarNaNuvem(ByVal pLocalizar As Func(Of Boolean)) As Boolean
        ' The connection the cSgp* classes normally read through is kept here so it can be put
        ' back afterwards.
        Dim lConnSgp As OleDb.OleDbConnection = gBdFuncoesDiversas.gConnSgp
        ' While swapped, every reader of gConnSgp sees the cloud. pLocalizar should therefore only
        ' do the lookup.
        gBdFuncoesDiversas.gConnSgp = gBdFuncoesDiversas.gConnSgpNuvem
        Try
            Return pLocalizar()
        Finally
            ' Finally restores the original connection even when the lookup throws, so the client
            ' writes that follow don't go to the cloud.
            gBdFuncoesDiversas.gConnSgp = lConnSgp
        End Try
    End Function

    ''' <summary>
    ''' Para as tabelas que nenhuma classe cSgp* grava: pColunas são as colunas da chave, na ordem das
    ''' partes de pChaveAcesso. Copia o registro inteiro do sgp_nuvem (1 inclui, 2 altera) ou exclui o
    ''' do cliente (3). Retorna False quando o registro não é encontrado.
    ''' </summary>
    Private Function IntegracaoNuvemTabela(ByVal pTabela As String, ByVal pChaveAcesso As String, ByVal pTipoOperacao As String, ByVal ParamArray pColunas() As String) As Boolean
        Dim lChave() As String = Split(pChaveAcesso, "|@|")
        ' This builds one positional ? per key column. For example, columns Empresa and Data give
        ' " WHERE [Empresa] = ? AND [Data] = ?". OleDb binds by position, so lValores must follow
        ' the order of pColunas.
        Dim lCondicao As String = " WHERE [" & Join(pColunas, "] = ? AND [") & "] = ?"
        Dim lDsNuvem As New DataSet
        Dim lComando As String
        IntegracaoNuvemTabela = False
        Try
            ' A leitura vazia dá o tipo de cada coluna da chave, para passar cada parte como parâmetro.
            Dim lTipos As DataColumnCollection = lConexaoSgp.MontaDS("SELECT * FROM " & pTabela & " WHERE 1 = 0").Tables(0).Columns
            ' Key part i is converted to the type of column pColunas(i). Too few parts throws and
            ' is logged. Extra parts are ignored.
            Dim lValores() As Object = pColunas.Select(Function(c, i) Convert.ChangeType(lChave(i), lTipos(c).DataType)).ToArray
            If pTipoOperacao = "3" Then
                ' This deletes on the client only. It returns True when at least one row was
                ' removed, so deleting an already missing record gives False.
                Return ComandoSgp("DELETE FROM " & pTabela & lCondicao, gBdFuncoesDiversas.gConnSgp, lValores).ExecuteNonQuery > 0
            End If
            ' The full cloud row is read with the same key values.
            Call New OleDb.OleDbDataAdapter(ComandoSgp("SELECT * FROM " & pTabela & lCondicao, gBdFuncoesDiversas.gConnSgpNuvem, lValores)).Fill(lDsNuvem)
            If lDsNuvem.Tables(0).Rows.Count = 0 Then Return False
            ' Names are bracketed because many columns contain spaces. Only the first row found is
            ' copied.
            Dim lColunas() As String = lDsNuvem.Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) "[" & c.ColumnName & "]").ToArray
            Dim lRegistro() As Object = lDsNuvem.Tables(0).Rows(0).ItemArray
            If pTipoOperacao = "1" Then
                ' For example, columns A, B and C give INSERT INTO T ( [A], [B], [C] ) VALUES ( ?,
                ' ?, ? ), bound to lRegistro in the same column order.
                lComando = "INSERT INTO " & pTabela & " ( " & Join(lColunas, ", ") & " ) VALUES ( " & String.Join(", ", lColunas.Select(Function(c) "?")) & " )"
                Return ComandoSgp(lComando, gBdFuncoesDiversas.gConnSgp, lRegistro).ExecuteNonQuery > 0
            ElseIf pTipoOperacao = "2" Then
                ' Join yields "[A] = ?, [B] = ?, [C] = ?" followed by the key condition. The
                ' parameters are therefore the row values followed by the key values, which is why
                ' lRegistro is concatenated with lValores. Any code other than 1, 2 or 3 returns
                ' False.
                lComando = "UPDATE " & pTabela & " SET " & Join(lColunas, " = ?, ") & " = ?" & lCondicao
                Return ComandoSgp(lComando, gBdFuncoesDiversas.gConnSgp, lRegistro.Concat(lValores).ToArray).ExecuteNonQuery > 0
            End If
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".IntegracaoNuvemTabela Erro desconhecido.", Err.Description, pTabela & " pChaveAcesso=" & pChaveAcesso)
        End Try
    End Function

    Private Function ComandoSgp(ByVal pSQL As String, ByVal pConexao As OleDb.OleDbConnection, ByVal pValores() As Object) As OleDb.OleDbCommand
        ' Every parameter is named "?" and added in array order, because OleDb matches
        ' placeholders by position. The command is returned unexecuted on whichever connection was
        ' passed.
        ComandoSgp = New OleDb.OleDbCommand(pSQL, pConexao)
        For Each lValor As Object In pValores
            ComandoSgp.Parameters.AddWithValue("?", lValor)
        Next
    End Function

End Class
