' Collects the participant codes and product codes that have movement in the period chosen on the
' form, and offers two lookups used while writing note records. Every query is built in the shared
' lSbSQL builder, run through gConexaoAzure.MontaDS and read row by row from the default view of
' the first returned table. Each query keeps only rows of the current company, and also company 78
' when that company is 77. Dates must fall between txtDataInicial and txtDataFinal, or also in the
' lDataExtemporaneaInicial to lDataExtemporaneaFinal range when that start is not "01/01/0001".
' Errors are not rethrown: they set lErroGerarArquivo and are logged with the query text, so
' callers must check that flag.
Imports BrabeRio
Imports System.Text
Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears lListaParticipante and refills it with the distinct participant codes of
    ''' non-cancelled note headers whose model is neither "2D" nor "02". It then appends the
    ''' distinct [Codigo da ADM] values from MovimentoCartao for the same companies and dates. The
    ''' two sets share one list and are not checked against each other, so a code found in both
    ''' queries is added twice.
    ''' </summary>
    Private Sub PreparaParticipanteMovimento()
        Dim lDV As New DataView
        Dim lIndice As Short
        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo do Participante]")
            lSbSQL.Append("  FROM MovimentoNotaFiscalCabecalho")
            ' Company 77 also reads the rows stored under company 78. Every query in this file
            ' repeats the same rule, so a change here must be made in all of them.
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            ' With the extemporaneous start set, a row passes when it lies in either range, and a
            ' row lying between the two ranges is left out. With the start at "01/01/0001", only
            ' the form's range applies.
            If Not lDataExtemporaneaInicial = "01/01/0001" Then
                ' CDate parses the text boxes on every query, so text that is not a date throws
                ' and ends up in the Catch.
                lSbSQL.Append("   AND (([Data da Entrada ou Saida] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("        AND [Data da Entrada ou Saida] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure) & ")")
                lSbSQL.Append("        OR ([Data da Entrada ou Saida] >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("        AND [Data da Entrada ou Saida] <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
            Else
                lSbSQL.Append("   AND [Data da Entrada ou Saida] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Data da Entrada ou Saida] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            End If
            lSbSQL.Append("   AND [Codigo do Modelo] <> " & gFuncoesDiversas.PreparaTexto("2D", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] <> " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            ' Grouping gives each participant once per query, and ordering keeps this first part
            ' of the list sorted.
            lSbSQL.Append(" GROUP BY [Codigo do Participante]")
            lSbSQL.Append(" ORDER BY [Codigo do Participante]")

            lDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView

            ' The list is cleared only here, so the card query below appends to these results
            ' rather than replacing them.
            lListaParticipante.Clear()
            If lDV.Count > 0 Then
                For lIndice = 0 To CShort(lDV.Count - 1)
                    lListaParticipante.Add(CInt(lDV(lIndice).Item("Codigo do Participante")))
                Next
            End If
            lDV.Dispose()

            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo da ADM]")
            lSbSQL.Append("  FROM MovimentoCartao")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            If Not lDataExtemporaneaInicial = "01/01/0001" Then
                lSbSQL.Append("   AND (([Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("        AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure) & ")")
                lSbSQL.Append("        OR ([Data de Emissao] >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("        AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
            Else
                lSbSQL.Append("   AND [Data de Emissao] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Data de Emissao] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            End If
            lSbSQL.Append(" GROUP BY [Codigo da ADM]")
            lSbSQL.Append(" ORDER BY [Codigo da ADM]")
            lDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCartao").Tables(0).DefaultView
            If lDV.Count > 0 Then
                For lIndice = 0 To CShort(lDV.Count - 1)
                    lListaParticipante.Add(CInt(lDV(lIndice).Item("Codigo da ADM")))
                Next
            End If
            lDV.Dispose()
        Catch ex As Exception
            ' On failure the list keeps whatever was added before the error.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".PreparaParticipanteMovimento Erro não identificado.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds lListaProduto from note items in the period, then appends products from coupon
    ''' items, inventory and nozzle movement when the matching check boxes are ticked. Only the note
    ''' item part removes repeats; the optional parts are appended as they come, so a product
    ''' present in several sources appears several times.
    ''' </summary>
    Private Sub PreparaProdutoMovimento()
        Dim lDV As New DataView
        Dim lIndice As Short
        Dim lProdutoComp As Short
        ' Holds the last product code added from the note items. Because rows arrive ordered by
        ' product, comparing against it is enough to add each product once even when it has
        ' several model and Saida rows.
        lProdutoComp = 0
        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT [Codigo do Produto], [Codigo do Modelo], Saida")
            lSbSQL.Append("  FROM MovimentoNotaFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            If Not lDataExtemporaneaInicial = "01/01/0001" Then
                lSbSQL.Append("   AND (([Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("        AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure) & ")")
                lSbSQL.Append("        OR ([Data da Entrada] >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("        AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
            Else
                lSbSQL.Append("   AND [Data da Entrada] >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND [Data da Entrada] <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
            End If
            lSbSQL.Append("   AND [Codigo do Modelo] <> " & gFuncoesDiversas.PreparaTexto("2D", gFuncoesDiversas.bdEnumAzure))
            ' Outgoing items with model "55" are read too: the loop below keeps only their fuel
            ' products. "2D" and the models in the NOT IN list are left out.
            lSbSQL.Append("   AND [Codigo do Modelo] NOT IN ( " & gFuncoesDiversas.PreparaTexto("06", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("08", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("21", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("22", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("28", gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(", " & gFuncoesDiversas.PreparaTexto("29", gFuncoesDiversas.bdEnumAzure) & " )")
            ' One row per product, model and Saida combination, which is why the loop below may
            ' see the same product on consecutive rows.
            lSbSQL.Append(" GROUP BY [Codigo do Produto], [Codigo do Modelo], Saida")
            lSbSQL.Append(" ORDER BY [Codigo do Produto], [Codigo do Modelo], Saida")
            lDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView
            lListaProduto.Clear()
            If lDV.Count > 0 Then
                For lIndice = 0 To CShort(lDV.Count - 1)
                    ' Outgoing model "55" rows add the product only if it is registered and has a
                    ' non-blank TipoCombustivel. For example, product 10 with rows ("01", False)
                    ' and ("55", True) is added on the first row, and the second row is skipped
                    ' because lProdutoComp is already 10. A product seen only as outgoing "55" and
                    ' without a fuel type is not added, and lProdutoComp stays unchanged.
                    If lDV(lIndice).Item("Codigo do Modelo") = "55" And lDV(lIndice).Item("Saida") = True Then
                        If Not lProdutoComp = lDV(lIndice).Item("Codigo do Produto") Then
                            ' The lookup passes only the current company, not 78, and narrows the
                            ' code to Short.
                            If lProduto.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, CShort(lDV(lIndice).Item("Codigo do Produto"))) Then
                                If Not lProduto.TipoCombustivel.Trim = "" Then
                                    lProdutoComp = lDV(lIndice).Item("Codigo do Produto")
                                    lListaProduto.Add(CInt(lDV(lIndice).Item("Codigo do Produto")))
                                End If
                            End If
                        End If
                    Else
                        ' Every other model adds the product unconditionally, once per run of
                        ' equal codes.
                        If Not lProdutoComp = lDV(lIndice).Item("Codigo do Produto") Then
                            lProdutoComp = lDV(lIndice).Item("Codigo do Produto")
                            lListaProduto.Add(CInt(lDV(lIndice).Item("Codigo do Produto")))
                        End If
                    End If
                Next
            End If
            lDV.Dispose()
            ' Coupon items are read only when coupon generation is ticked, and only those whose
            ' item is not cancelled.
            If Me.chkbGeraCupom.Checked Then
                lSbSQL.Clear()
                lSbSQL.Append("SELECT [Codigo do Produto]")
                lSbSQL.Append("  FROM MovimentoCupomFiscalItem")
                If gFuncoesDiversas.gEmpresaAzure = 77 Then
                    lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("    OR Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                End If
                If Not lDataExtemporaneaInicial = "01/01/0001" Then
                    lSbSQL.Append("   AND ((Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure) & ")")
                    lSbSQL.Append("        OR (Data >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
                Else
                    lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                End If
                lSbSQL.Append("   AND [Item Cancelado] = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append(" GROUP BY [Codigo do Produto]")
                lSbSQL.Append(" ORDER BY [Codigo do Produto]")
                lDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoCupomFiscalItem").Tables(0).DefaultView
                If lDV.Count > 0 Then
                    For lIndice = 0 To CShort(lDV.Count - 1)
                        lListaProduto.Add(CInt(lDV(lIndice).Item("Codigo do Produto")))
                    Next
                End If
                lDV.Dispose()
            End If
            ' Inventory does not use the period: it takes the products counted on the exact date
            ' lDataInventario with a positive quantity.
            If Me.chkbGeraInventario.Checked Then
                lSbSQL.Clear()
                lSbSQL.Append("SELECT Codigo")
                lSbSQL.Append(" FROM ProdutoInventario")
                If gFuncoesDiversas.gEmpresaAzure = 77 Then
                    lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("    OR Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                End If
                lSbSQL.Append("   AND Data = " & gFuncoesDiversas.PreparaData(Me.lDataInventario, gFuncoesDiversas.bdEnumAzure))
                lSbSQL.Append("   AND Quantidade > 0")
                lSbSQL.Append(" GROUP BY Codigo")
                lSbSQL.Append(" ORDER BY Codigo")
                lDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "ProdutoInventario").Tables(0).DefaultView
                If lDV.Count > 0 Then
                    For lIndice = 0 To CShort(lDV.Count - 1)
                        lListaProduto.Add(CInt(lDV(lIndice).Item("Codigo")))
                    Next
                End If
                lDV.Dispose()
            End If
            ' Nozzle movement is read only when the LMC option is ticked, with the same company
            ' and date rules as the other queries.
            If Me.chkbGeraLMC.Checked Then
                lSbSQL.Clear()
                lSbSQL.Append("SELECT [Codigo do Produto]")
                lSbSQL.Append("  FROM MovimentoBico")
                If gFuncoesDiversas.gEmpresaAzure = 77 Then
                    lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                    lSbSQL.Append("    OR Empresa = 78 )")
                Else
                    lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                End If
                If Not lDataExtemporaneaInicial = "01/01/0001" Then
                    lSbSQL.Append("   AND ((Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure) & ")")
                    lSbSQL.Append("        OR (Data >= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaInicial, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("        AND Data <= " & gFuncoesDiversas.PreparaData(lDataExtemporaneaFinal, gFuncoesDiversas.bdEnumAzure) & "))")
                Else
                    lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(Me.txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
                End If
                lSbSQL.Append(" GROUP BY [Codigo do Produto]")
                lSbSQL.Append(" ORDER BY [Codigo do Produto]")
                lDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoBico").Tables(0).DefaultView
                If lDV.Count > 0 Then
                    For lIndice = 0 To CShort(lDV.Count - 1)
                        lListaProduto.Add(CInt(lDV(lIndice).Item("Codigo do Produto")))
                    Next
                End If
                lDV.Dispose()
            End If
        Catch ex As Exception
            ' A failure in any step stops the remaining sources, leaving lListaProduto partly
            ' filled.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".PreparaProdutoMovimento Erro não identificado.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the coupon numbers linked to one NF-e number in lDsMovimentoNFeCupom as a
    ''' comma-separated string, or "" when none are linked. It reads the already loaded dataset
    ''' instead of querying the database, so that dataset must be filled before this is called.
    ''' </summary>
    Private Function MontaStringNFeCupom(ByVal pNumeroNFe As Integer)
        Dim lRetorno As String
        Dim lDV As DataView
        Dim lIndice As Integer
        lRetorno = ""
        ' This is the table's own DefaultView, so the RowFilter set below stays on the shared
        ' dataset after return until someone changes it.
        lDV = lDsMovimentoNFeCupom.Tables(0).DefaultView
        ' Reuses the shared lSbSQL builder to hold the filter text, which wipes any query being
        ' built there.
        lSbSQL.Clear()
        lSbSQL.Append("Numero = ")
        ' The number is compared as quoted text, so Numero is matched as a string column.
        lSbSQL.Append(gFuncoesDiversas.PreparaTexto(CStr(pNumeroNFe), gFuncoesDiversas.bdEnumAzure))
        lDV.RowFilter = lSbSQL.ToString
        If lDV.Count > 0 Then
            For lIndice = 0 To lDV.Count - 1
                ' Commas go only between entries. For example, rows 101, 102 and 105 give
                ' "101,102,105".
                If Not lRetorno = "" Then
                    lRetorno = lRetorno & ","
                End If
                lRetorno = lRetorno & lDV(lIndice).Item("Numero do Cupom").ToString
            Next
        End If
        Return lRetorno
    End Function

    ''' <summary>
    ''' Checks whether one outgoing, non-cancelled note, found by emission date, model, series,
    ''' number and participant, has only items with CFOP "5929" or "6929". It returns True only when
    ''' at least one item is found and all items match, and False when nothing is found or any item
    ''' has another CFOP.
    ''' </summary>
    Private Function NFeSaidaPorCupom(ByVal pData As DateTime, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer) As Boolean
        Dim lDV As New DataView
        Dim lIndice As Short
        Dim lRetorno As Boolean
        lRetorno = False
        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT CFOP")
            lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
            If gFuncoesDiversas.gEmpresaAzure = 77 Then
                lSbSQL.Append(" WHERE ( Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
                lSbSQL.Append("    OR Empresa = 78 )")
            Else
                lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            End If
            ' Matches the exact emission date, unlike the range filters in the other methods.
            lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
            lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
            lDV = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView
            ' A matching item sets True, and the first item with any other CFOP sets False and
            ' stops the loop. For example, items 5929 and 6929 give True, while 5929 followed by
            ' any other value gives False.
            If lDV.Count > 0 Then
                For lIndice = 0 To CShort(lDV.Count - 1)
                    If lDV(lIndice).Item("CFOP") = "5929" Or lDV(lIndice).Item("CFOP") = "6929" Then
                        lRetorno = True
                    Else
                        lRetorno = False
                        Exit For
                    End If
                Next
            End If
            lDV.Dispose()
        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".NFeSaidaPorCupom Erro não identificado.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try
        ' A failed query leaves the result False and sets lErroGerarArquivo.
        Return lRetorno
    End Function

End Class
