Imports System.Text
Imports System.IO
Partial Public Class GeraArquivoSpedFiscal
    Inherits System.Windows.Forms.Form

#Region "Variaveis"

#End Region

#Region "Geracao do Arquivo"

    ''' <summary>
    ''' Writes one 1300 line per fuel type for pData, holding that type's daily stock balance, and
    ''' then descends into its tanks. The fuel types come from the unfiltered default view of
    ''' lDsTipoCombustivel. Volumes come from three other views, each filtered by date and fuel
    ''' type.
    ''' </summary>
    Private Sub GeraRegistro1300(ByVal pData As Date)
        Dim ic As Int16
        Dim lDvMovimentoBicoTanque As DataView
        Dim lDvVolumeSaidaDataCombustivel As DataView
        Dim lDvMedicaoCombustivelTipoInicial As DataView
        Dim lDvMedicaoCombustivelTipoFinal As DataView
        Dim lDvVolumeRecebidoDataCombustivel As DataView
        Dim lEstoqueInicial, lCompras, lEstoqueEscritural As Decimal
        Dim lVendas, lPerdas, lSobras, lEstoqueFinal, lEstoqueAuxiliar, lDiferenca As Decimal

        lDvMovimentoBicoTanque = lDsTipoCombustivel.Tables(0).DefaultView
        lDvVolumeSaidaDataCombustivel = lDsVolumeSaidaDataCombustivel.Tables(0).DefaultView
        ' Both variables hold the same DefaultView instance, so applying a RowFilter through one
        ' also filters the other. Opening stock is filtered on pData and closing stock on pData
        ' plus one day, which means opening stock must be read before the closing filter is
        ' applied.
        lDvMedicaoCombustivelTipoInicial = lDsMedicaoCombustivelTipo.Tables(0).DefaultView
        lDvMedicaoCombustivelTipoFinal = lDsMedicaoCombustivelTipo.Tables(0).DefaultView
        lDvVolumeRecebidoDataCombustivel = lDsVolumeRecebidoDataCombustivel.Tables(0).DefaultView

        ' The label update plus DoEvents keeps the form repainting during a long generation run.
        lblMensagem.Text = "Aguarde... Gerando Registro 1300 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            'Data,Tipo de Combustivel,Codigo do Tanque,Codigo do Produto,Litros,Total.
            If lDvMovimentoBicoTanque.Count > 0 Then
                ' ic is an Int16, so row indexes can only go up to 32767.
                For ic = 0 To lDvMovimentoBicoTanque.Count - 1
                    ' The filter is rebuilt on every pass because the nested GeraRegistro1310 call
                    ' clears and reuses lSbSQL and lLinha.
                    lSbSQL.Clear()
                    lSbSQL.Append("Data = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Tipo de Combustivel] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(CType(lDvMovimentoBicoTanque(ic)("Tipo de Combustivel"), String), gFuncoesDiversas.bdEnumAzure))
                    ' One filter string, date plus fuel type, serves the sales,
                    ' opening-measurement and receipts views.
                    lDvVolumeSaidaDataCombustivel.RowFilter = lSbSQL.ToString
                    lDvMedicaoCombustivelTipoInicial.RowFilter = lSbSQL.ToString
                    lDvVolumeRecebidoDataCombustivel.RowFilter = lSbSQL.ToString

                    ' Only the first matching row's Total is used. When no row matches, the value
                    ' is taken as zero.
                    If lDvMedicaoCombustivelTipoInicial.Count > 0 Then
                        lEstoqueInicial = CType(lDvMedicaoCombustivelTipoInicial(0)("Total"), Decimal)
                    Else
                        lEstoqueInicial = 0
                    End If

                    ' Closing stock is the measurement dated the next day, read through the same
                    ' view as the opening stock. It must come after lEstoqueInicial has been read.
                    lSbSQL.Clear()
                    lSbSQL.Append("Data = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaData(pData.AddDays(1), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Tipo de Combustivel] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(CType(lDvMovimentoBicoTanque(ic)("Tipo de Combustivel"), String), gFuncoesDiversas.bdEnumAzure))
                    lDvMedicaoCombustivelTipoFinal.RowFilter = lSbSQL.ToString

                    If lDvVolumeRecebidoDataCombustivel.Count > 0 Then
                        lCompras = CType(lDvVolumeRecebidoDataCombustivel(0)("Total"), Decimal)
                    Else
                        lCompras = 0
                    End If
                    ' Available stock is the opening stock plus purchases. For example, 1000 + 500
                    ' = 1500.
                    lEstoqueAuxiliar = lEstoqueInicial + lCompras

                    If lDvVolumeSaidaDataCombustivel.Count > 0 Then
                        lVendas = CType(lDvVolumeSaidaDataCombustivel(0)("Total"), Decimal)
                    Else
                        lVendas = 0
                    End If
                    ' Book stock is available stock minus sales. For example, 1500 - 1200 = 300.
                    lEstoqueEscritural = lEstoqueAuxiliar - lVendas
                    lPerdas = 0
                    lSobras = 0
                    If lDvMedicaoCombustivelTipoFinal.Count > 0 Then
                        lEstoqueFinal = CType(lDvMedicaoCombustivelTipoFinal(0)("Total"), Decimal)
                    Else
                        lEstoqueFinal = 0
                    End If
                    ' The gap between measured and book stock becomes either a loss or a gain. For
                    ' example, a closing stock of 280 against 300 gives -20, so lPerdas = 20 and
                    ' lSobras = 0. A closing stock of 310 gives lSobras = 10. A gap of exactly
                    ' zero goes to lSobras, which leaves both at 0.
                    lDiferenca = lEstoqueFinal - lEstoqueEscritural
                    If lDiferenca < 0 Then
                        lPerdas = -lDiferenca
                    Else
                        lSobras = lDiferenca
                    End If


                    ' The line carries the product code, the date as ddMMyyyy, and eight volume
                    ' fields in this fixed order: opening, purchases, available, sales, book,
                    ' losses, gains, closing.
                    lLinha.Clear()
                    lLinha.Append("|1300|")
                    lLinha.Append(lDvMovimentoBicoTanque(ic)("Codigo do Produto"))
                    lLinha.Append("|")
                    lLinha.Append(Format(pData, "ddMMyyyy"))
                    lLinha.Append("|")
                    ' When the zeroed-LMC checkbox is set, all eight fields become the literal
                    ' text "0,000" while the computed values still drive the write test below.
                    ' Format with no style argument returns the string unchanged.
                    If chkbGeraLmcZerado.Checked = True Then
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                    Else
                        ' The "#########0.000" pattern always prints three decimals. The decimal
                        ' separator follows the current culture.
                        lLinha.Append(Format(lEstoqueInicial, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lCompras, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lEstoqueAuxiliar, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lVendas, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lEstoqueEscritural, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lPerdas, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lSobras, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lEstoqueFinal, "#########0.000"))
                        lLinha.Append("|")
                    End If
                    ' A fuel type is skipped entirely, children included, when all of its stock
                    ' and movement values are zero. Losses and gains do not count toward this
                    ' test.
                    If lEstoqueInicial <> 0 Or lCompras <> 0 Or lEstoqueAuxiliar <> 0 Or lVendas <> 0 Or lEstoqueEscritural <> 0 Or lEstoqueFinal <> 0 Then
                        lArquivoGravacao.WriteLine(lLinha.ToString)
                        lTotalBloco1 += 1
                        lTotal1300 += 1
                        ' Child 1310 lines are written right after their parent 1300 line, so they
                        ' stay grouped under it in the file.
                        GeraRegistro1310(pData, CType(lDvMovimentoBicoTanque(ic)("Tipo de Combustivel"), String))
                    End If

                    ' The label is reset here because the nested calls replaced its text with
                    ' their own progress message.
                    lblMensagem.Text = "Aguarde... Gerando Registro 1300 (" & Format(pData, "dd/MM/yyyy") & ")"
                    Application.DoEvents()
                Next
            End If

        Catch ex As Exception
            ' An error stops only the remaining fuel types of this call. lSbSQL is logged as it
            ' stands, which may be a filter built by a nested call.
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1300 Erro ao gerar registro 1300.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one 1310 line per tank that has movement for pData and pTipoCombustivel, and calls
    ''' GeraRegistro1320 for each tank. The balance is the same as in 1300, but at tank level, and
    ''' sales come from the movement row itself.
    ''' </summary>
    Private Sub GeraRegistro1310(ByVal pData As Date, ByVal pTipoCombustivel As String)
        Dim ic As Int16
        Dim lDvMovimentoBicoTanque As DataView
        Dim lDvMedicaoCombustivelTipoInicial As DataView
        Dim lDvMedicaoCombustivelTipoFinal As DataView
        Dim lDvVolumeRecebidoDataCombustivel As DataView
        Dim lEstoqueInicial, lCompras, lEstoqueEscritural As Decimal
        Dim lVendas, lPerdas, lSobras, lEstoqueFinal, lEstoqueAuxiliar, lDiferenca As Decimal

        ' The opening and closing measurement variables again share one DefaultView, so the same
        ' rule applies: read opening stock, then refilter for the next day.
        lDvMovimentoBicoTanque = lDsMovimentoBicoTanque.Tables(0).DefaultView
        lDvMedicaoCombustivelTipoInicial = lDsMedicaoCombustivelTipoTanque.Tables(0).DefaultView
        lDvMedicaoCombustivelTipoFinal = lDsMedicaoCombustivelTipoTanque.Tables(0).DefaultView
        lDvVolumeRecebidoDataCombustivel = lDsVolumeRecebidoDataCombustivelTanque.Tables(0).DefaultView

        lblMensagem.Text = "Aguarde... Gerando Registro 1310 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            'Data,Tipo de Combustivel,Codigo do Tanque,Litros, Total.
            lSbSQL.Clear()
            lSbSQL.Append("Data = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" AND [Tipo de Combustivel] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gFuncoesDiversas.bdEnumAzure))
            ' This filter on the movement view sets the list of tanks to walk. It stays in place
            ' during the loop, because later filters go to other views.
            lDvMovimentoBicoTanque.RowFilter = lSbSQL.ToString
            If lDvMovimentoBicoTanque.Count > 0 Then
                For ic = 0 To lDvMovimentoBicoTanque.Count - 1
                    lSbSQL.Clear()
                    lSbSQL.Append("Data = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Tipo de Combustivel] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Codigo do Tanque] = ")
                    ' The tank code is appended unquoted, so the filter treats it as a number.
                    lSbSQL.Append(lDvMovimentoBicoTanque(ic)("Codigo do Tanque").ToString)
                    lDvMedicaoCombustivelTipoInicial.RowFilter = lSbSQL.ToString
                    lDvVolumeRecebidoDataCombustivel.RowFilter = lSbSQL.ToString

                    If lDvMedicaoCombustivelTipoInicial.Count > 0 Then
                        lEstoqueInicial = CType(lDvMedicaoCombustivelTipoInicial(0)("Total"), Decimal)
                    Else
                        lEstoqueInicial = 0
                    End If

                    ' The closing measurement filter uses pData plus one day on the shared view,
                    ' after lEstoqueInicial has already been taken.
                    lSbSQL.Clear()
                    lSbSQL.Append("Data = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaData(pData.AddDays(1), gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Tipo de Combustivel] = ")
                    lSbSQL.Append(gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gFuncoesDiversas.bdEnumAzure))
                    lSbSQL.Append(" AND [Codigo do Tanque] = ")
                    lSbSQL.Append(lDvMovimentoBicoTanque(ic)("Codigo do Tanque").ToString)
                    lDvMedicaoCombustivelTipoFinal.RowFilter = lSbSQL.ToString

                    If lDvVolumeRecebidoDataCombustivel.Count > 0 Then
                        lCompras = CType(lDvVolumeRecebidoDataCombustivel(0)("Total"), Decimal)
                    Else
                        lCompras = 0
                    End If
                    lEstoqueAuxiliar = lEstoqueInicial + lCompras

                    ' Sales come from the tank movement row's Venda column rather than a separate
                    ' sales view. A DBNull here would make the CType fail and send control to the
                    ' Catch.
                    lVendas = CType(lDvMovimentoBicoTanque(ic)("Venda"), Decimal)
                    lEstoqueEscritural = lEstoqueAuxiliar - lVendas
                    lPerdas = 0
                    lSobras = 0
                    If lDvMedicaoCombustivelTipoFinal.Count > 0 Then
                        lEstoqueFinal = CType(lDvMedicaoCombustivelTipoFinal(0)("Total"), Decimal)
                    Else
                        lEstoqueFinal = 0
                    End If
                    lDiferenca = lEstoqueFinal - lEstoqueEscritural
                    If lDiferenca < 0 Then
                        lPerdas = -lDiferenca
                    Else
                        lSobras = lDiferenca
                    End If

                    ' Same eight-field layout as 1300, keyed by tank code and without a date.
                    lLinha.Clear()
                    lLinha.Append("|1310|")
                    lLinha.Append(lDvMovimentoBicoTanque(ic)("Codigo do Tanque"))
                    lLinha.Append("|")
                    If chkbGeraLmcZerado.Checked = True Then
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                    Else
                        lLinha.Append(Format(lEstoqueInicial, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lCompras, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lEstoqueAuxiliar, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lVendas, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lEstoqueEscritural, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lPerdas, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lSobras, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lEstoqueFinal, "#########0.000"))
                        lLinha.Append("|")
                    End If
                    ' Unlike 1300, tank lines are written even when every value is zero.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBloco1 += 1
                    lTotal1310 += 1
                    ' The tank code is converted to Int16 for the nozzle lookup. A code outside
                    ' the Int16 range would throw and end this tank loop.
                    GeraRegistro1320(pData, pTipoCombustivel, CType(lDvMovimentoBicoTanque(ic)("Codigo do Tanque"), Int16))

                    ' Restores this method's progress text after GeraRegistro1320 has overwritten
                    ' it.
                    lblMensagem.Text = "Aguarde... Gerando Registro 1310 (" & Format(pData, "dd/MM/yyyy") & ")"
                    Application.DoEvents()
                Next
            End If

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1310 Erro ao gerar registro 1310.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one 1320 line per nozzle of the given tank, date and fuel type. When a nozzle has a
    ''' registered intervention, it writes a second 1320 line that restarts the meter.
    ''' </summary>
    Private Sub GeraRegistro1320(ByVal pData As Date, ByVal pTipoCombustivel As String, ByVal pCodigoTanque As Int16)
        Dim ic As Int16
        Dim lDvMovimentoBico As DataView
        Dim lIntervencao As String

        lDvMovimentoBico = lDsMovimentoBico.Tables(0).DefaultView
        ' lIntervencao holds the shared prefix of the line, from the record code through the CPF
        ' field, when an intervention is found. It is cleared on every pass so that a previous
        ' nozzle's intervention is not repeated.
        lIntervencao = ""

        lblMensagem.Text = "Aguarde... Gerando Registro 1320 (" & Format(pData, "dd/MM/yyyy") & ")"
        Application.DoEvents()

        Try
            'Data,Tipo de Combustivel,Codigo do Bico,Encerrante Final,Encerrante Inicial, Aferição, Litros.
            lSbSQL.Clear()
            lSbSQL.Append("Data = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaData(pData, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" AND [Tipo de Combustivel] = ")
            lSbSQL.Append(gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gFuncoesDiversas.bdEnumAzure))
            lSbSQL.Append(" AND [Codigo do Tanque] = ")
            lSbSQL.Append(pCodigoTanque.ToString)
            ' The filter uses date, fuel type and tank, so each nozzle is listed under the tank it
            ' draws from.
            lDvMovimentoBico.RowFilter = lSbSQL.ToString
            If lDvMovimentoBico.Count > 0 Then
                For ic = 0 To lDvMovimentoBico.Count - 1
                    lIntervencao = ""
                    lLinha.Clear()
                    lLinha.Append("|1320|")
                    lLinha.Append(lDvMovimentoBico(ic)("Codigo do Bico"))
                    lLinha.Append("|")
                    lLinha.Append(lDvMovimentoBico(ic)("Numero da Intervencao"))
                    lLinha.Append("|")
                    ' An intervention number above zero triggers a lookup in lIntervencaoBico by
                    ' company, date, nozzle and intervention number. A successful lookup also
                    ' loads that object's properties, which are used here and again for the second
                    ' line.
                    If lDvMovimentoBico(ic)("Numero da Intervencao") > 0 Then
                        If lIntervencaoBico.LocalizarCodigo(gFuncoesDiversas.gEmpresaAzure, pData, CType(lDvMovimentoBico(ic)("Codigo do Bico"), Int16), CType(lDvMovimentoBico(ic)("Numero da Intervencao"), Int16)) = True Then
                            lLinha.Append(lIntervencaoBico.Motivo & "|")
                            lLinha.Append(lIntervencaoBico.NomeInterventor & "|")
                            lLinha.Append(lIntervencaoBico.CnpjInterventor & "|")
                            lLinha.Append(lIntervencaoBico.CpfInterventor & "|")
                            ' The prefix is captured before any readings are appended, so the
                            ' second line can reuse the same nozzle and intervention fields.
                            lIntervencao = lLinha.ToString
                        Else
                            ' A number with no matching record, or no intervention at all, leaves
                            ' the four intervention fields empty. The line still has the same
                            ' column count.
                            lLinha.Append("|")
                            lLinha.Append("|")
                            lLinha.Append("|")
                            lLinha.Append("|")
                        End If
                    Else
                        lLinha.Append("|")
                        lLinha.Append("|")
                        lLinha.Append("|")
                        lLinha.Append("|")
                    End If

                    ' Zeroed mode blanks the four meter fields as literal "0,000" text. The second
                    ' intervention line below is not affected by this setting.
                    If chkbGeraLmcZerado.Checked = True Then
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                        lLinha.Append(Format("0,000"))
                        lLinha.Append("|")
                    Else
                        ' The fields go in this order: final meter reading, initial reading,
                        ' calibration volume, sales volume.
                        lLinha.Append(Format(lDvMovimentoBico(ic)("Leitura Final"), "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lDvMovimentoBico(ic)("Leitura Inicial"), "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lDvMovimentoBico(ic)("Afericao"), "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lDvMovimentoBico(ic)("Venda"), "#########0.000"))
                        lLinha.Append("|")
                    End If

                    ' Both 1320 lines count toward lTotal1320 and lTotalBloco1, so the record
                    ' totals include the intervention lines.
                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBloco1 += 1
                    lTotal1320 += 1


                    If lIntervencao <> "" Then
                        lLinha.Clear()
                        lLinha.Append(lIntervencao)
                        ' The intervention line reports the new meter value as both final and
                        ' initial reading, with zero calibration and zero sales, so the nozzle
                        ' starts again from the replaced meter.
                        lLinha.Append(Format(lIntervencaoBico.ValorLeituraNova, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(lIntervencaoBico.ValorLeituraNova, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(0, "#########0.000"))
                        lLinha.Append("|")
                        lLinha.Append(Format(0, "#########0.000"))
                        lLinha.Append("|")

                        lArquivoGravacao.WriteLine(lLinha.ToString)
                        lTotalBloco1 += 1
                        lTotal1320 += 1
                    End If
                Next
            End If

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1320 Erro ao gerar registro 1320.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one 1350 line per pump of the current company, ordered by serial number. Each pump
    ''' line is followed right away by its 1360 seal lines and its 1370 nozzle lines.
    ''' </summary>
    Private Sub GeraRegistro1350()
        Dim ic As Int16
        Dim lDv As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro 1350"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            ' Codigo is selected only to key the child queries and is not written to the line.
            lSbSQL.Append("SELECT Codigo, Serie, Fabricante, Modelo, [Leitura Digital]")
            lSbSQL.Append(" FROM Bomba")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append(" ORDER BY Serie")
            ' This is a live query through gConexaoAzure, not a filter over a preloaded dataset.
            ' The child calls reuse lSbSQL for their own queries, which is harmless because this
            ' query has already run.
            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "Bomba").Tables(0).DefaultView
            If lDv.Count > 0 Then
                For ic = 0 To lDv.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|1350|")
                    lLinha.Append(lDv(ic)("Serie"))
                    lLinha.Append("|")
                    lLinha.Append(lDv(ic)("Fabricante"))
                    lLinha.Append("|")
                    lLinha.Append(lDv(ic)("Modelo"))
                    lLinha.Append("|")
                    ' The Leitura Digital flag is written as 1 for digital and 0 otherwise. A
                    ' DBNull value would make the conversion throw.
                    If CType(lDv(ic)("Leitura Digital"), Boolean) = True Then
                        lLinha.Append("1")
                    Else
                        lLinha.Append("0")
                    End If
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBloco1 += 1
                    lTotal1350 += 1

                    ' The order matters: all of a pump's seals come before its nozzles, and both
                    ' come before the next pump's 1350 line.
                    GeraRegistro1360(CType(lDv(ic)("Codigo"), Int16))
                    GeraRegistro1370(CType(lDv(ic)("Codigo"), Int16))

                    lblMensagem.Text = "Aguarde... Gerando Registro 1350"
                    Application.DoEvents()
                Next
            End If
            ' Dispose is reached only when no exception occurs before it.
            lDv.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1350 Erro ao gerar registro 1350.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one 1360 line per seal of the given pump, ordered by seal number, each with its
    ''' application date.
    ''' </summary>
    Private Sub GeraRegistro1360(ByVal pCodigoBomba As Int16)
        Dim ic As Int16
        Dim lDv As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro 1360"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Numero, [Data de Aplicacao]")
            lSbSQL.Append(" FROM BombaLacre")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Codigo da Bomba] = " & pCodigoBomba.ToString)
            lSbSQL.Append(" ORDER BY Numero")
            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "BombaLacre").Tables(0).DefaultView
            If lDv.Count > 0 Then
                For ic = 0 To lDv.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|1360|")
                    lLinha.Append(lDv(ic)("Numero"))
                    lLinha.Append("|")
                    ' The application date is written as ddMMyyyy with no separators, the same as
                    ' the 1300 date field.
                    lLinha.Append(Format(lDv(ic)("Data de Aplicacao"), "ddMMyyyy"))
                    lLinha.Append("|")

                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBloco1 += 1
                    lTotal1360 += 1
                Next
            End If
            lDv.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1360 Erro ao gerar registro 1360.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one 1370 line per nozzle of the given pump, ordered by nozzle code. Each line links
    ''' the nozzle to the product it dispenses and the tank it draws from.
    ''' </summary>
    Private Sub GeraRegistro1370(ByVal pCodigoBomba As Int16)
        Dim ic As Int16
        Dim lDv As New DataView

        lblMensagem.Text = "Aguarde... Gerando Registro 1370"
        Application.DoEvents()

        Try
            lSbSQL.Clear()
            lSbSQL.Append("SELECT Codigo, [Codigo do Produto], [Codigo do Tanque]")
            lSbSQL.Append(" FROM BombaBico")
            lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
            lSbSQL.Append("   AND [Codigo da Bomba] = " & pCodigoBomba.ToString)
            lSbSQL.Append(" ORDER BY Codigo")
            lDv = gConexaoAzure.MontaDS(lSbSQL.ToString, "BombaBico").Tables(0).DefaultView
            If lDv.Count > 0 Then
                For ic = 0 To lDv.Count - 1
                    lLinha.Clear()
                    lLinha.Append("|1370|")
                    ' The three values are written exactly as returned by the query, with no
                    ' formatting.
                    lLinha.Append(lDv(ic)("Codigo"))
                    lLinha.Append("|")
                    lLinha.Append(lDv(ic)("Codigo do Produto"))
                    lLinha.Append("|")
                    lLinha.Append(lDv(ic)("Codigo do Tanque"))
                    lLinha.Append("|")


                    lArquivoGravacao.WriteLine(lLinha.ToString)
                    lTotalBloco1 += 1
                    lTotal1370 += 1
                Next
            End If
            lDv.Dispose()

        Catch ex As Exception
            lErroGerarArquivo = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ".GeraRegistro1370 Erro ao gerar registro 1370.", Err.Description, "lSbSQL=" & lSbSQL.ToString)
        End Try

    End Sub

#End Region

End Class
