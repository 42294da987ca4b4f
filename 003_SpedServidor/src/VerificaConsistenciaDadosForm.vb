' Checks a date range typed on the form, then loads the current company's fiscal coupon headers
' and items in that range into datasets, calls LeReducaoZ, and runs ComparaArquivoCat52Cabecalho
' for indices 1 to 10. ValidaCampos must return True before ConsisteCAT52 runs, because
' ConsisteCAT52 converts the text boxes with CDate without checking them again. The shared builder
' lSbSQL is cleared before each query, and the two coupon lists are cleared before each comparison
' pass.
Imports SpedServidor.mServidorFuncoesDiversas
Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stops at the first failed check, shows a message, focuses the offending box and returns
    ''' False. Returns True only when both dates parse and the final date is not before the initial
    ''' one.
    ''' </summary>
    Private Function ValidaCampos() As Boolean

        ValidaCampos = False

        If Not IsDate(txtDataInicial.Text) Then
            MessageBox.Show("Informe uma data inicial válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataInicial.Focus()
            Exit Function
        End If

        If Not IsDate(txtDataFinal.Text) Then
            MessageBox.Show("Informe uma data final válida!", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
            Exit Function
        End If

        ' The comparison is strict, so a single-day range (equal dates) is accepted.
        If CDate(txtDataFinal.Text) < CDate(txtDataInicial.Text) Then
            MessageBox.Show("A data final não pode ser menor que a data inicial.", "Dados Incompleto!", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtDataFinal.Focus()
            Exit Function
        End If

        ValidaCampos = True

    End Function

    Private Sub ConsisteCAT52()

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalCabecalho..."
        Application.DoEvents()

        ' lSbSQL is a shared field, so without Clear the new query would be appended to the
        ' previous text.
        lSbSQL.Clear()
        lSbSQL.Append("SELECT [Codigo da ECF], Data, [Numero do Cupom], [Valor Recebido], [Valor do Desconto], [Cupom Cancelado]")
        lSbSQL.Append(" FROM MovimentoCupomFiscalCabecalho")
        lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        ' Headers and items are ordered by the same leading keys, with items also ordered by
        ' Ordem, so both result sets come back aligned per coupon.
        lSbSQL.Append(" ORDER BY [Codigo da ECF], Data, [Numero do Cupom]")

        lDsCupomFiscalCabecalho = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoCupomFiscalCabecalho")

        lblMensagem.Text = "Aguarde... Lendo MovimentoCupomFiscalItem..."
        Application.DoEvents()

        lSbSQL.Clear()
        lSbSQL.Append("SELECT [Codigo da ECF], Data, [Numero do Cupom], Ordem, [Codigo do Produto], [Valor Unitario], ")
        lSbSQL.Append("Quantidade, [Valor Total], [Item Cancelado], [Valor do Desconto], [Valor do Acrescimo], ")
        lSbSQL.Append("[Desconto Embutido], [Codigo da Aliquota], [Aliquota ICMS]")
        lSbSQL.Append(" FROM MovimentoCupomFiscalItem")
        lSbSQL.Append(" WHERE Empresa = " & gFuncoesDiversas.gEmpresaAzure.ToString)
        lSbSQL.Append("   AND Data >= " & gFuncoesDiversas.PreparaData(CDate(txtDataInicial.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append("   AND Data <= " & gFuncoesDiversas.PreparaData(CDate(txtDataFinal.Text), gFuncoesDiversas.bdEnumAzure))
        lSbSQL.Append(" ORDER BY [Codigo da ECF], Data, [Numero do Cupom], Ordem")

        lDsCupomFiscalItem = gConexaoAzure.MontaDS(lSbSQL.ToString(), "MovimentoCupomFiscalItem")
        LeReducaoZ()

        Dim i As Int16

        For i = 1 To 10

            ' The lists are emptied so each pass starts without entries from the previous index.
            lListaCupomCabecalho.Clear()
            lListaCupomItem.Clear()

            ComparaArquivoCat52Cabecalho(i)

        Next

    End Sub

    ''' <summary>
    ''' Days 1 to 9 become their digit. From 10 on, the day is added to 55 and turned into a
    ''' character: 10 gives Chr(65) "A", and 31 gives Chr(86) "V".
    ''' </summary>
    Private Function Cat52ConverteDiaBema(ByVal pDia As Int16) As String

        Dim vDia As Int16 = 55

        Cat52ConverteDiaBema = CStr(pDia)

        If pDia >= 10 Then
            vDia = vDia + pDia
            Cat52ConverteDiaBema = Chr(vDia)
        End If

    End Function

End Class
