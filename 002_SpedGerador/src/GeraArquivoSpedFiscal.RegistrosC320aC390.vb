Imports System.Text
Imports BrabeRio
Imports SpedGerador.mGeradorFuncoesDiversas
Imports System.IO
Partial Public Class GeraArquivoSpedFiscal
   Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

   ''' <summary>
   ''' Writes one C320 line per CST, CFOP and rate group of the day's non-cancelled model 02 output
   ''' items, and adds the qualifying ICMS to lVlTotDebitos.
   ''' </summary>
   Private Sub GeraRegistroC320(ByVal pData As Date)

      Dim lRegistro As Short
      Dim lDVMovimento As New DataView

      ' DoEvents lets the label repaint so progress shows while the query runs.
      lblMensagem.Text = "Aguarde... Gerando Registro C320 (" & Format(pData, "dd/MM/yyyy") & ")"
      Application.DoEvents()
      Try

         ' lSbSQL is a builder shared by all the Gera methods, and each one clears it before use.
         ' The query text must therefore be complete before MontaDS runs, and before any other
         ' Gera method is called.
         lSbSQL.Clear()
         ' The aliases VL_OPR, VL_BC_ICMS, VL_ICMS and VL_RED_BC are read back by name in the loop
         ' below, so renaming one here means renaming every read of it.
         lSbSQL.Append("SELECT [CST do ICMS], CFOP, [Aliquota ICMS], ")
         lSbSQL.Append("SUM([Valor Total]) AS VL_OPR, ")
         lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
         lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
         ' SUM(0) adds a zero column to each group, so every row has a VL_RED_BC field for the
         ' loop to read.
         lSbSQL.Append("SUM(0) AS VL_RED_BC")
         lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
         ' Each filter value passes through a gFuncoesDiversas helper together with bdEnumAzure,
         ' and the returned text is joined straight into the WHERE clause. Items are matched on
         ' their own emission date.
         lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
         lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
         ' Grouping by the three keys gives one row, and so one C320 line, per distinct
         ' combination. For example, two items with CST 00, CFOP 5102 and rate 18 plus one item
         ' with rate 12 give two lines.
         lSbSQL.Append(" GROUP BY [CST do ICMS], CFOP, [Aliquota ICMS]")
         lSbSQL.Append(" ORDER BY [CST do ICMS], CFOP, [Aliquota ICMS]")
         ' MontaDS runs the finished text, and the default view of its first table is then walked
         ' by position.
         lDVMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView
         ' With no rows, nothing is written and the counters stay unchanged.
         If lDVMovimento.Count > 0 Then
            For lRegistro = 0 To lDVMovimento.Count - 1

               ' lLinha is also a shared builder. It is cleared at the start of each line, so a
               ' line exists only between Clear and WriteLine.
               lLinha.Clear()
               lLinha.Append("|C320|")
               ' CST and CFOP are written exactly as the database returns them, with no padding,
               ' whereas C390 pads the CST to three digits.
               lLinha.Append(lDVMovimento.Item(lRegistro)("CST do ICMS"))
               lLinha.Append("|")
               lLinha.Append(lDVMovimento.Item(lRegistro)("CFOP"))
               lLinha.Append("|")
               ' At least one integer digit, exactly three decimals and no grouping, so 18 becomes
               ' 18.000. The decimal separator follows the current culture.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Aliquota ICMS"), "#########0.000"))
               lLinha.Append("|")

               ' These are set to zero explicitly because a Dim inside a VB loop body with no
               ' initializer keeps its value from the previous pass.
               Dim lVlDespAcessOper, lVlFrete As Decimal
               lVlDespAcessOper = 0
               lVlFrete = 0

               ' The added terms are zero, so the field equals the summed item value of the group.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_OPR") + lVlDespAcessOper + lVlFrete, "#########0.00"))
               lLinha.Append("|")
               ' Two decimals with no grouping, so 1234.5 is written as 1234.50.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_BC_ICMS"), "#########0.00"))
               lLinha.Append("|")

               ' Only ICMS from CFOPs starting with 5 or 6, or equal to 1605, is added to the
               ' debit total, and 5605 is left out. For example, 5102 and 1605 count, while 1102
               ' and 5605 do not.
               If (Mid(lDVMovimento.Item(lRegistro)("CFOP"), 1, 1) = "5" Or Mid(lDVMovimento.Item(lRegistro)("CFOP"), 1, 1) = "6") Or lDVMovimento.Item(lRegistro)("CFOP") = "1605" Then
                  If lDVMovimento.Item(lRegistro)("CFOP") <> "5605" Then
                     ' lVlTotDebitos only grows here, so each qualifying group adds its summed
                     ' ICMS once. For example, two groups with CFOP 5102 and ICMS 10.00 and 4.50
                     ' add 14.50.
                     lVlTotDebitos += lDVMovimento.Item(lRegistro)("VL_ICMS")
                  End If
               End If

               ' The ICMS field is written for every group, whether or not its value was added to
               ' the debit total.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_ICMS"), "#########0.00"))
               lLinha.Append("|")

               Dim lVlRedBC As Decimal
               lVlRedBC = 0
               ' VL_RED_BC comes from SUM(0) and lVlRedBC is zero, so this field is always written
               ' as zero.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_RED_BC") + lVlRedBC, "#########0.00"))

               ' Leaves the last field empty, and the next pipe closes the line.
               lLinha.Append("|")

               lLinha.Append("|")

               ' Each line is written as soon as it is built, so the order in the file follows the
               ' ORDER BY on CST, CFOP and rate.
               lArquivoGravacao.WriteLine(lLinha.ToString)

               ' The block-wide count and the per-record count rise together, once for each line
               ' written.
               lTotalBlocoC += 1
               lTotalC320 += 1
            Next
         End If
         lDVMovimento.Dispose()
         lDVMovimento = Nothing

      Catch ex As Exception
         ' Any error sets the flag, logs the failure with the current query text and skips the
         ' remaining rows. Lines already written stay in the file, and the counters keep their
         ' increments.
         lErroGerarArquivo = True
         gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC320" & " Erro ao gerar registro C320.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
      End Try

   End Sub

   ''' <summary>
   ''' Writes one C321 line per product with the day's summed quantity, values and taxes for
   ''' non-cancelled model 02 output items.
   ''' </summary>
   Private Sub GeraRegistroC321(ByVal pData As Date)

		Dim lRegistro As Short
		Dim lDVMovimento As New DataView

		lblMensagem.Text = "Aguarde... Gerando Registro C321 (" & Format(pData, "dd/MM/yyyy") & ")"
		Application.DoEvents()
		Try

			lSbSQL.Clear()
         ' Grouping is by product only, so the same product sold under different CSTs or rates is
         ' summed into one line.
         lSbSQL.Append("SELECT [Codigo do Produto], ")
         lSbSQL.Append("SUM(Quantidade) AS QTD, ")
         lSbSQL.Append("SUM([Valor Total]) AS VL_ITEM, ")
         lSbSQL.Append("SUM([Valor Desconto]) AS VL_DESC, ")
         lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
         lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
         lSbSQL.Append("SUM([Valor PIS]) AS VL_PIS, ")
         lSbSQL.Append("SUM([Valor COFINS]) AS VL_COFINS ")
         lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
         lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
         lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append(" GROUP BY [Codigo do Produto]")
         lSbSQL.Append(" ORDER BY [Codigo do Produto]")
         lDVMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView
         If lDVMovimento.Count > 0 Then
            For lRegistro = 0 To lDVMovimento.Count - 1

               lLinha.Clear()
               lLinha.Append("|C321|")
               ' The product code is written as stored, and the same value is the key passed to
               ' LocalizarCodigo below.
               lLinha.Append(lDVMovimento.Item(lRegistro)("Codigo do Produto"))
               lLinha.Append("|")
               ' Quantities keep three decimals, values keep two.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("QTD"), "#########0.000"))
               lLinha.Append("|")

				' When the product is not found, the unit field gets a marker instead, so the
				' field count and the order of the later fields stay the same.
				If lProduto.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lDVMovimento.Item(lRegistro)("Codigo do Produto")) Then
					' Unidade is read only after LocalizarCodigo returns True for this row's code.
					lLinha.Append(lProduto.Unidade)
					lLinha.Append("|")
				Else
					lLinha.Append("**ERRO**|")
				End If

				' The summed item total and the summed discount are written as separate fields,
				' and neither is subtracted from the other here.
				lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_ITEM"), "#########0.00"))
               lLinha.Append("|")
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_DESC"), "#########0.00"))
               lLinha.Append("|")
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_BC_ICMS"), "#########0.00"))
               lLinha.Append("|")
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_ICMS"), "#########0.00"))
               lLinha.Append("|")
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_PIS"), "#########0.00"))
               lLinha.Append("|")
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_COFINS"), "#########0.00"))
               lLinha.Append("|")

               lArquivoGravacao.WriteLine(lLinha.ToString)

               lTotalBlocoC += 1
               lTotalC321 += 1
            Next
         End If
         lDVMovimento.Dispose()
         lDVMovimento = Nothing

      Catch ex As Exception
         ' Failures are handled as in C320, with this method's name in the log text.
         lErroGerarArquivo = True
         gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC321" & " Erro ao gerar registro C321.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
      End Try

   End Sub

   ''' <summary>
   ''' Writes one C350 line per non-cancelled model 02 output note of the day, each one followed by
   ''' its item lines.
   ''' </summary>
   Private Sub GeraRegistroC350(ByVal pData As Date)

      Dim lRegistro As Short
      Dim lDVMovimento As New DataView


      lblMensagem.Text = "Aguarde... Gerando Registro C350 (" & Format(pData, "dd/MM/yyyy") & ")"
      Application.DoEvents()
      Try

         lSbSQL.Clear()
         ' This query reads note headers, not items. Each row's emission date, model, series,
         ' number and participant are then passed to C370 to select that note's items.
         lSbSQL.Append("SELECT Serie, Numero, [Data da Entrada ou Saida], [Valor Produtos], [Valor Total], [Valor Desconto], ")
         lSbSQL.Append("[Valor PIS], [Valor COFINS], [Codigo do Modelo], [Codigo do Participante], [Data da Emissao]")
         lSbSQL.Append(" FROM MovimentoNotaFiscalCabecalho")
         lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure)
         ' Notes are selected by entry or exit date, but C370 and C390 later receive the note's
         ' emission date, and the two dates need not be equal.
         lSbSQL.Append("   AND [Data da Entrada ou Saida] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
         ' Within the day, notes are ordered by series and then by number.
         lSbSQL.Append(" ORDER BY [Data da Entrada ou Saida], Serie, Numero")
         lDVMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalCabecalho").Tables(0).DefaultView
			If lDVMovimento.Count > 0 Then
				For lRegistro = 0 To lDVMovimento.Count - 1
					lLinha.Clear()
					lLinha.Append("|C350|")
					lLinha.Append(lDVMovimento.Item(lRegistro)("Serie"))
					lLinha.Append("|")
					' Empty field between series and number.
					lLinha.Append("|")
					' Series and number are written without any formatting.
					lLinha.Append(lDVMovimento.Item(lRegistro)("Numero"))
					lLinha.Append("|")
					' Eight digits, day first, with no separators.
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Data da Entrada ou Saida"), "ddMMyyyy"))
					lLinha.Append("|")
					' Empty field after the date.
					lLinha.Append("|")
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Valor Produtos"), "#########0.00"))
					lLinha.Append("|")
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Valor Total"), "#########0.00"))
					lLinha.Append("|")
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Valor Desconto"), "#########0.00"))
					lLinha.Append("|")
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Valor PIS"), "#########0.00"))
					lLinha.Append("|")
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Valor COFINS"), "#########0.00"))
					lLinha.Append("|")
					' Leaves the closing field empty and ends the line.
					lLinha.Append("|")

					' Write this note's line before calling C370 and C390, because both clear and
					' refill the shared lLinha and lSbSQL buffers.
					lArquivoGravacao.WriteLine(lLinha.ToString)

					' Both counters rise once for the C350 line. C370 adds its own lines to the
					' block count separately.
					lTotalBlocoC += 1
					lTotalC350 += 1

					' C370 runs inside this loop, so each note's item lines follow its own C350
					' line. The row values are passed as objects, and pCodigoParticipante is an
					' Integer. A null participant therefore fails conversion here, and the Catch
					' below ends the loop for the remaining notes.
					GeraRegistroC370(lDVMovimento.Item(lRegistro)("Data da Emissao"), lDVMovimento.Item(lRegistro)("Codigo do Modelo"), lDVMovimento.Item(lRegistro)("Serie"), lDVMovimento.Item(lRegistro)("Numero"), lDVMovimento.Item(lRegistro)("Codigo do Participante"))
					' C390 receives the same emission date, so its lines come after this note's
					' item lines and before the next note's C350 line.
					GeraRegistroC390(lDVMovimento.Item(lRegistro)("Data da Emissao"))

				Next
			End If
		lDVMovimento.Dispose()
		lDVMovimento = Nothing

      Catch ex As Exception
         ' C370 and C390 catch their own errors, so their failures do not stop this loop. Both
         ' also reuse lSbSQL, so an error raised here after the first note may log their query
         ' text rather than the header query.
         lErroGerarArquivo = True
         gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC350" & " Erro ao gerar registro C350.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
      End Try

   End Sub

   ''' <summary>
   ''' Writes the item lines of one note, in the order of Ordem, matched by model, series, number
   ''' and participant.
   ''' </summary>
   Private Sub GeraRegistroC370(ByVal pData As Date, ByVal pCodigoModelo As String, ByVal pSerie As String, ByVal pNumero As String, ByVal pCodigoParticipante As Integer)

      Dim lRegistro As Short
      Dim lDVMovimento As New DataView


      lblMensagem.Text = "Aguarde... Gerando Registro C370 (" & Format(pData, "dd/MM/yyyy") & ")"
      Application.DoEvents()
      Try

			lSbSQL.Clear()
			' Only order, product, quantity, total and discount are written, and no tax values
			' appear on a C370 line.
			lSbSQL.Append("SELECT Ordem, [Codigo do Produto], Quantidade, [Valor Total], [Valor Desconto] ")
			lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
			lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure)
			lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
			' An item must match the note on model, series, number and participant, as well as on
			' emission date and the output, non-cancelled and model 02 filters. pNumero is
			' compared as text.
			lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gFuncoesDiversas.bdEnumAzure))
			lSbSQL.Append("   AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gFuncoesDiversas.bdEnumAzure))
			lSbSQL.Append("   AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gFuncoesDiversas.bdEnumAzure))
			lSbSQL.Append("   AND [Codigo do Participante] = " & pCodigoParticipante.ToString)
			lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
			lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
			lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
			' Ordering by Ordem keeps the lines in the note's own item sequence.
			lSbSQL.Append(" ORDER BY Ordem")
			lDVMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView
			If lDVMovimento.Count > 0 Then
				For lRegistro = 0 To lDVMovimento.Count - 1
					lLinha.Clear()
					lLinha.Append("|C370|")
					' Ordem is written exactly as returned, with no padding.
					lLinha.Append(lDVMovimento.Item(lRegistro)("Ordem"))
					lLinha.Append("|")
					lLinha.Append(lDVMovimento.Item(lRegistro)("Codigo do Produto"))
					lLinha.Append("|")
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Quantidade"), "#########0.000"))
					lLinha.Append("|")


					If lProduto.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, lDVMovimento.Item(lRegistro)("Codigo do Produto")) Then
						lLinha.Append(lProduto.Unidade)
						lLinha.Append("|")
					Else
						lLinha.Append("**ERRO**|")
					End If

					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Valor Total"), "#########0.00"))
					lLinha.Append("|")
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Valor Desconto"), "#########0.00"))
					lLinha.Append("|")

					' The line is written before the counters change, so the counters reflect only
					' lines actually written.
					lArquivoGravacao.WriteLine(lLinha.ToString)

					lTotalBlocoC += 1
					lTotalC370 += 1
				Next
			End If
			lDVMovimento.Dispose()
			lDVMovimento = Nothing

		Catch ex As Exception
			' A failure here only sets the flag and logs it. Control then returns to C350, which
			' goes on to call C390 for the same note.
			lErroGerarArquivo = True
         gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC370" & " Erro ao gerar registro C370.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
      End Try

   End Sub

	''' <summary>
	''' Writes the C390 lines with the same grouping and debit rule as C320.
	''' </summary>
	Private Sub GeraRegistroC390(ByVal pData As Date)

		Dim lRegistro As Short
		Dim lDVMovimento As New DataView

		' Unlike the other methods, this message does not include the date.
		lblMensagem.Text = "Aguarde... Gerando Registro C390"
		Application.DoEvents()
		Try

         lSbSQL.Clear()
         ' The query text is the same as in C320, so for a given date both methods produce the
         ' same groups and sums.
         lSbSQL.Append("SELECT [CST do ICMS], CFOP, [Aliquota ICMS], ")
         lSbSQL.Append("SUM([Valor Total]) AS VL_OPR, ")
         lSbSQL.Append("SUM([Valor BC ICMS]) AS VL_BC_ICMS, ")
         lSbSQL.Append("SUM([Valor ICMS]) AS VL_ICMS, ")
         lSbSQL.Append("SUM(0) AS VL_RED_BC")
         lSbSQL.Append(" FROM MovimentoNotaFiscalItem")
         lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
         lSbSQL.Append("   AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto("02", gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Saida = " & gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append("   AND Cancelada = " & gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
         lSbSQL.Append(" GROUP BY [CST do ICMS], CFOP, [Aliquota ICMS]")
         lSbSQL.Append(" ORDER BY [CST do ICMS], CFOP, [Aliquota ICMS]")
			lDVMovimento = gConexaoAzure.MontaDS(lSbSQL.ToString, "MovimentoNotaFiscalItem").Tables(0).DefaultView
			If lDVMovimento.Count > 0 Then
				For lRegistro = 0 To lDVMovimento.Count - 1

               lLinha.Clear()
               lLinha.Append("|C390|")
					' Pads a numeric CST to three digits, so 60 is written as 060.
					lLinha.Append(Format(lDVMovimento.Item(lRegistro)("CST do ICMS"), "000"))
               lLinha.Append("|")
               lLinha.Append(lDVMovimento.Item(lRegistro)("CFOP"))
               lLinha.Append("|")

               ' A rate of zero or less leaves the rate field empty, while C320 always writes it.
               If lDVMovimento.Item(lRegistro)("Aliquota ICMS") > 0 Then
                  lLinha.Append(Format(lDVMovimento.Item(lRegistro)("Aliquota ICMS"), "#########0.000"))
               End If

               lLinha.Append("|")

               Dim lVlDespAcessOper, lVlFrete As Decimal
               lVlDespAcessOper = 0
               lVlFrete = 0

               ' The value is derived as in C320, so the operation field equals the group's summed
               ' item value.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_OPR") + lVlDespAcessOper + lVlFrete, "#########0.00"))
               lLinha.Append("|")
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_BC_ICMS"), "#########0.00"))
               lLinha.Append("|")

               If (Mid(lDVMovimento.Item(lRegistro)("CFOP"), 1, 1) = "5" Or Mid(lDVMovimento.Item(lRegistro)("CFOP"), 1, 1) = "6") Or lDVMovimento.Item(lRegistro)("CFOP") = "1605" Then
                  If lDVMovimento.Item(lRegistro)("CFOP") <> "5605" Then
                     ' This adds into the same lVlTotDebitos that C320 updates, using the same
                     ' CFOP rule, so every call with a qualifying group raises the shared total
                     ' again.
                     lVlTotDebitos += lDVMovimento.Item(lRegistro)("VL_ICMS")
                  End If
               End If

               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_ICMS"), "#########0.00"))
               lLinha.Append("|")

               Dim lVlRedBC As Decimal
               lVlRedBC = 0
               ' As in C320, the query's zero column plus a zero local means this field is written
               ' as zero.
               lLinha.Append(Format(lDVMovimento.Item(lRegistro)("VL_RED_BC") + lVlRedBC, "#########0.00"))

               lLinha.Append("|")

               lLinha.Append("|")

               ' Each line is written at once, following the CST, CFOP and rate order of the
               ' query.
               lArquivoGravacao.WriteLine(lLinha.ToString)

               lTotalBlocoC += 1
               lTotalC390 += 1

            Next
			End If

			lDVMovimento.Dispose()
			lDVMovimento = Nothing

		Catch ex As Exception
			' Failures are handled as in C320. Control then returns to C350, which moves on to the
			' next note.
			lErroGerarArquivo = True
			gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistroC390" & " Erro ao gerar registro C390.", Err.Description, "lSbSQ=" & lSbSQL.ToString)
		End Try

	End Sub

End Class
