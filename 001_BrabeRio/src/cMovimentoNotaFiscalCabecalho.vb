''' <summary>
''' Maps one row of the MovimentoNotaFiscalCabecalho table onto public properties and moves it to
''' and from the database through a shared builder, sbSQL, and shared database helpers. Incluir and
''' Alterar turn the current property values into an INSERT or UPDATE, and the two Excluir methods
''' build a DELETE. Each of them runs its text through ExecutaCmdAzure, and logs and returns False
''' if anything throws. Reads go from LocalizarCodigo or LocalizarCodigoCombustivel to PreparaSbSQL,
''' which writes the SELECT into sbSQL, and then to Localizar, which finds the record and calls
''' AtribuiValor to copy the shared record gDrTabelaAzure into the properties. Because every
''' statement is built in the one sbSQL, each method clears or overwrites it first, and the order of
''' calls within a method matters. MontaDS stands apart, filling a DataSet from SQL that the caller
''' supplies.
''' </summary>
Public Class cMovimentoNotaFiscalCabecalho
    ''' <summary>
    ''' Empresa, DataEmissao, CodigoModelo, Serie, Numero and CodigoParticipante together form the
    ''' match used by LocalizarCodigo, Alterar and Excluir. Changing how a header is identified
    ''' means changing all three WHERE clauses alike.
    ''' </summary>
    Property Empresa As Short
    Property Entrada As Boolean
    Property Saida As Boolean
    Property EmissaoPropria As Boolean
    Property CodigoParticipante As Integer
    Property CodigoModelo As String
    Property CodigoSituacao As Short
    Property Serie As String
    Property Numero As String
    Property ChaveNFe As String
    Property DataEmissao As Date
    Property DataEntradaOuSaida As Date
    Property ValorTotal As Decimal
    Property FormaPagamento As String
    Property ValorDesconto As Decimal
    Property ValorAbatimentoNaoTributado As Decimal
    Property ValorProdutos As Decimal
    Property TipoFrete As String
    Property ValorFrete As Decimal
    Property ValorSeguro As Decimal
    Property ValorOutrasDespesas As Decimal
    Property ValorBcIcms As Decimal
    Property ValorIcms As Decimal
    Property ValorBcIcmsSt As Decimal
    Property ValorIcmsSt As Decimal
    Property ValorIPI As Decimal
    Property ValorPIS As Decimal
    Property ValorCofins As Decimal
    Property ValorPisSt As Decimal
    Property ValorCofinsSt As Decimal
    ''' <summary>
    ''' When True, the header can also be found or deleted through LocalizarCodigoCombustivel and
    ''' ExcluirCombustivel. Those match on this flag plus Empresa, DataEmissao, Numero and
    ''' CodigoParticipante, and ignore model and series.
    ''' </summary>
    Property Combustivel As Boolean
    Property Cancelada As Boolean
    Property AguaEnergiaGasTelefone As String
    Property Inutilizada As Boolean
    Property IncidePisCofins As Boolean
    ''' <summary>
    ''' Only AtribuiValor sets this. It is False when AtribuiValor starts and True once all 35
    ''' columns are copied, which lets Localizar report a partial load as failure. It keeps the
    ''' value from the last load until the next call.
    ''' </summary>
    Private mValoresAtribuidos As Boolean
    ''' <summary>
    ''' Writes every property back to the row found by the p-parameters, so the parameters carry the
    ''' stored key and the properties carry the new values, key columns included. Example: load with
    ''' LocalizarCodigo using Numero "100", set Numero = "101", then call Alterar with pNumero
    ''' "100", and that row's Numero becomes "101". Returns what ExecutaCmdAzure returns, or False
    ''' if anything throws.
    ''' </summary>
    Function Alterar(pEmpresa As Short, pDataEmissao As Date, pCodigoModelo As String,
                     pSerie As String, pNumero As String, pCodigoParticipante As Integer) As Boolean
        Alterar = False

        Try
            ' sbSQL is shared by every method here, so it is cleared before each statement.
            ' Without this, the previous statement's text would come before the UPDATE.
            sbSQL.Clear()

            sbSQL.Append("UPDATE MovimentoNotaFiscalCabecalho SET ")
            ' Mode 2 calls pass the column text before the value, and every call after the first
            ' starts with ", " so the SET list comes out comma-separated. The helper results are
            ' not kept; what runs is whatever sbSQL holds when ExecutaCmdAzure is called.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", CStr(Empresa), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Entrada = ", CStr(Entrada), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Saida = ", CStr(Saida), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Emissao Propria] = ", CStr(EmissaoPropria), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Participante] = ", CStr(CodigoParticipante), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo do Modelo] = ", CodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Situacao] = ", CStr(CodigoSituacao), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Serie = ", Serie, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Numero = ", Numero, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Chave da NFe] = ", ChaveNFe, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data da Emissao] = ", DataEmissao, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data da Entrada ou Saida] = ", DataEntradaOuSaida, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Total] = ", ValorTotal, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Forma de Pagamento] = ", FormaPagamento, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Desconto] = ", ValorDesconto, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Abatimento Nao Tributado] = ", ValorAbatimentoNaoTributado, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Produtos] = ", ValorProdutos, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Frete] = ", TipoFrete, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Frete] = ", ValorFrete, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Seguro] = ", ValorSeguro, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Outras Despesas] = ", ValorOutrasDespesas, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor BC ICMS] = ", ValorBcIcms, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor ICMS] = ", ValorIcms, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor BC ICMS ST] = ", ValorBcIcmsSt, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor ICMS ST] = ", ValorIcmsSt, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor IPI] = ", ValorIPI, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor PIS] = ", ValorPIS, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor COFINS] = ", ValorCofins, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor PIS ST] = ", ValorPisSt, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor COFINS ST] = ", ValorCofinsSt, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Combustivel = ", CStr(Combustivel), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Cancelada = ", CStr(Cancelada), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Agua Energia Gas Telefone] = ", AguaEnergiaGasTelefone, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Inutilizada = ", CStr(Inutilizada), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Incide Pis Cofins] = ", CStr(IncidePisCofins), gBdFuncoesDiversas.bdEnumAzure)

            ' The WHERE clause uses the parameters, not the properties. pEmpresa is widened with
            ' CInt before concatenation, and the date and text values are formatted by PreparaData
            ' and PreparaTexto with the bdEnumAzure option.
            sbSQL.Append(" WHERE Empresa = " & CInt(pEmpresa))
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante)

            ' Alterar stays False from its first line unless this call returns True, so a throw
            ' anywhere above gives False.
            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch
            ' The log gets the error text and whatever SQL was built before the failure, which
            ' shows how far the statement got.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same six-value match as Alterar and LocalizarCodigo. The properties are
    ''' neither read nor cleared, so afterwards the object still holds the values of the deleted
    ''' row.
    ''' </summary>
    Function Excluir(pEmpresa As Short, pDataEmissao As Date, pCodigoModelo As String,
                     pSerie As String, pNumero As String, pCodigoParticipante As Integer) As Boolean
        Excluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoNotaFiscalCabecalho")

            sbSQL.Append(" WHERE Empresa = " & CInt(pEmpresa))
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante)

            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes with Combustivel fixed to True and without model or series. Every fuel header that
    ''' shares this company, emission date, number and participant is removed, whatever its model or
    ''' series. Headers with Combustivel False are never matched.
    ''' </summary>
    Function ExcluirCombustivel(pEmpresa As Short, pDataEmissao As Date, pNumero As String, pCodigoParticipante As Integer) As Boolean
        ExcluirCombustivel = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoNotaFiscalCabecalho")

            sbSQL.Append(" WHERE Empresa = " & CInt(pEmpresa))
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            ' The flag goes through PreparaBooleano rather than being written literally, so the
            ' boolean comes out in the form chosen for bdEnumAzure.
            sbSQL.Append(" AND Combustivel = " & gFuncoesDiversas.PreparaBooleano(True, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante)

            ExcluirCombustivel = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":ExcluirCombustivel")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ExcluirCombustivel - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row from all 35 properties. Nothing here checks whether the row already exists.
    ''' The result is whatever ExecutaCmdAzure returns, or False if anything throws.
    ''' </summary>
    Function Incluir() As Boolean
        Incluir = False

        Try
            sbSQL.Clear()
            ' The column list must match the value calls below one for one and in order. Adding a
            ' column means adding it here, in the values, in Alterar's SET list, in PreparaSbSQL's
            ' SELECT and in AtribuiValor.
            sbSQL.Append("INSERT INTO MovimentoNotaFiscalCabecalho ( Empresa, Entrada, Saida, [Emissao Propria], [Codigo do Participante], ")
            sbSQL.Append("[Codigo do Modelo], [Codigo da Situacao], Serie, Numero, [Chave da NFe], ")
            sbSQL.Append("[Data da Emissao], [Data da Entrada ou Saida], [Valor Total], [Forma de Pagamento], [Valor Desconto], ")
            sbSQL.Append("[Valor Abatimento Nao Tributado], [Valor Produtos], [Tipo de Frete], [Valor Frete], [Valor Seguro], ")
            sbSQL.Append("[Valor Outras Despesas], [Valor BC ICMS], [Valor ICMS], [Valor BC ICMS ST], [Valor ICMS ST], ")
            sbSQL.Append("[Valor IPI], [Valor PIS], [Valor COFINS], [Valor PIS ST], [Valor COFINS ST], Combustivel, Cancelada, ")
            sbSQL.Append("[Agua Energia Gas Telefone], Inutilizada, [Incide Pis Cofins]) VALUES ( ")
            ' Mode 1 calls pass the value first and the separator after it, the reverse of
            ' Alterar's mode 2. Every value except the last is followed by ", ".
            gBdFuncoesDiversas.sqlNumeroSB(1, CStr(Empresa), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CStr(Entrada), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CStr(Saida), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CStr(EmissaoPropria), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CStr(CodigoParticipante), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoModelo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CStr(CodigoSituacao), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Serie, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Numero, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, ChaveNFe, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' This path passes the dates as ToString text and the Decimal amounts as CStr text,
            ' while Alterar passes the Date and Decimal values themselves to sqlDataSB and
            ' sqlValorSB.
            gBdFuncoesDiversas.sqlDataSB(1, DataEmissao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, DataEntradaOuSaida.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorTotal), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, FormaPagamento, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorDesconto), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorAbatimentoNaoTributado), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorProdutos), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoFrete, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorFrete), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorSeguro), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorOutrasDespesas), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorBcIcms), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorIcms), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorBcIcmsSt), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorIcmsSt), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorIPI), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorPIS), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorCofins), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorPisSt), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, CStr(ValorCofinsSt), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CStr(Combustivel), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CStr(Cancelada), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, AguaEnergiaGasTelefone, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CStr(Inutilizada), ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value is followed by " )" instead of ", " to close the VALUES list. Moving
            ' a different column to the end means moving this separator with it.
            gBdFuncoesDiversas.sqlBoleanoSB(1, CStr(IncidePisCofins), " )", gBdFuncoesDiversas.bdEnumAzure)

            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Loads the matching header into the properties. False comes back when AtribuiValor
    ''' stopped partway.
    ''' </summary>
    Function LocalizarCodigo(pEmpresa As Short, pDataEmissao As Date, pCodigoModelo As String,
                             pSerie As String, pNumero As String, pCodigoParticipante As Integer) As Boolean
        Dim lCondicao As String
        LocalizarCodigo = False

        ' Example: pEmpresa 3 and pCodigoParticipante 45 give a condition that starts " WHERE
        ' Empresa = 3" and ends " AND [Codigo do Participante] = 45". The date and the three text
        ' values sit in between, in the form PreparaData and PreparaTexto produce.
        lCondicao = " WHERE Empresa = " & CStr(pEmpresa)
        lCondicao &= " AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND [Codigo do Participante] = " & pCodigoParticipante

        ' An empty order argument means no ORDER BY is appended.
        PreparaSbSQL(lCondicao, "")

        ' These arguments ask Localizar for one record, and tell it to read that record, copy it
        ' into the properties and close afterwards.
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Finds a fuel header without model or series, so more than one row can match. With no ORDER
    ''' BY and one record requested, this code does not fix which of them is loaded.
    ''' </summary>
    Function LocalizarCodigoCombustivel(pEmpresa As Short, pDataEmissao As Date, pNumero As String, pCodigoParticipante As Integer) As Boolean
        Dim lCondicao As String
        LocalizarCodigoCombustivel = False

        lCondicao = " WHERE Empresa = " & CStr(pEmpresa)
        lCondicao &= " AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND Combustivel = " & gFuncoesDiversas.PreparaBooleano(True, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao &= " AND [Codigo do Participante] = " & pCodigoParticipante

        PreparaSbSQL(lCondicao, "")

        LocalizarCodigoCombustivel = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Runs whatever SELECT the caller supplies on gConnAzure and fills the result into a table
    ''' named MovimentoNotaFiscalCabecalho. It does not use sbSQL or the properties.
    ''' </summary>
    Function MontaDS(ByVal pSQL As String) As DataSet
        Dim lDs As New DataSet

        Try
            Dim lDa As New Data.SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            lDa.Fill(lDs, "MovimentoNotaFiscalCabecalho")

            MontaDS = lDs
        Catch
            ' On failure the error is logged with the SQL, and the DataSet is still returned.
            ' Callers therefore always get an object, never Nothing, but should check that the
            ' table and its rows exist before using them.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = lDs
        End Try
    End Function

    ''' <summary>
    ''' Copies the current record of gDrTabelaAzure into the properties by column name, relying on
    ''' implicit conversion to each property type. A value that cannot convert throws and stops the
    ''' copy at that column, leaving earlier properties updated and later ones with their older
    ''' values.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Int16

        ' Reset first so that a True left by an earlier successful load cannot hide a failure in
        ' this one.
        mValoresAtribuidos = False
        Try
            ' xLocal records which step was running and is logged on failure, so xLocal=13 in the
            ' log points at Valor Total. Its numbers follow the column order of the SELECT in
            ' PreparaSbSQL.
            xLocal = 1
            Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")

            xLocal = 2
            Entrada = gBdFuncoesDiversas.gDrTabelaAzure("Entrada")

            xLocal = 3
            Saida = gBdFuncoesDiversas.gDrTabelaAzure("Saida")

            xLocal = 4
            EmissaoPropria = gBdFuncoesDiversas.gDrTabelaAzure("Emissao Propria")

            xLocal = 5
            CodigoParticipante = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Participante")

            xLocal = 6
            CodigoModelo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Modelo")

            xLocal = 7
            CodigoSituacao = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da Situacao")

            xLocal = 8
            Serie = gBdFuncoesDiversas.gDrTabelaAzure("Serie")

            xLocal = 9
            Numero = gBdFuncoesDiversas.gDrTabelaAzure("Numero")

            xLocal = 10
            ChaveNFe = gBdFuncoesDiversas.gDrTabelaAzure("Chave da NFe")

            xLocal = 11
            DataEmissao = gBdFuncoesDiversas.gDrTabelaAzure("Data da Emissao")

            xLocal = 12
            DataEntradaOuSaida = gBdFuncoesDiversas.gDrTabelaAzure("Data da Entrada ou Saida")

            xLocal = 13
            ValorTotal = gBdFuncoesDiversas.gDrTabelaAzure("Valor Total")

            xLocal = 14
            FormaPagamento = gBdFuncoesDiversas.gDrTabelaAzure("Forma de Pagamento")

            xLocal = 15
            ValorDesconto = gBdFuncoesDiversas.gDrTabelaAzure("Valor Desconto")

            xLocal = 16
            ValorAbatimentoNaoTributado = gBdFuncoesDiversas.gDrTabelaAzure("Valor Abatimento Nao Tributado")

            xLocal = 17
            ValorProdutos = gBdFuncoesDiversas.gDrTabelaAzure("Valor Produtos")

            xLocal = 18
            TipoFrete = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Frete")

            xLocal = 19
            ValorFrete = gBdFuncoesDiversas.gDrTabelaAzure("Valor Frete")

            xLocal = 20
            ValorSeguro = gBdFuncoesDiversas.gDrTabelaAzure("Valor Seguro")

            xLocal = 21
            ValorOutrasDespesas = gBdFuncoesDiversas.gDrTabelaAzure("Valor Outras Despesas")

            xLocal = 22
            ValorBcIcms = gBdFuncoesDiversas.gDrTabelaAzure("Valor BC ICMS")

            xLocal = 23
            ValorIcms = gBdFuncoesDiversas.gDrTabelaAzure("Valor ICMS")

            xLocal = 24
            ValorBcIcmsSt = gBdFuncoesDiversas.gDrTabelaAzure("Valor BC ICMS ST")

            xLocal = 25
            ValorIcmsSt = gBdFuncoesDiversas.gDrTabelaAzure("Valor ICMS ST")

            xLocal = 26
            ValorIPI = gBdFuncoesDiversas.gDrTabelaAzure("Valor IPI")

            xLocal = 27
            ValorPIS = gBdFuncoesDiversas.gDrTabelaAzure("Valor PIS")

            xLocal = 28
            ValorCofins = gBdFuncoesDiversas.gDrTabelaAzure("Valor COFINS")

            xLocal = 29
            ValorPisSt = gBdFuncoesDiversas.gDrTabelaAzure("Valor PIS ST")

            xLocal = 30
            ValorCofinsSt = gBdFuncoesDiversas.gDrTabelaAzure("Valor COFINS ST")

            xLocal = 31
            Combustivel = gBdFuncoesDiversas.gDrTabelaAzure("Combustivel")

            xLocal = 32
            Cancelada = gBdFuncoesDiversas.gDrTabelaAzure("Cancelada")

            xLocal = 33
            AguaEnergiaGasTelefone = gBdFuncoesDiversas.gDrTabelaAzure("Agua Energia Gas Telefone")

            xLocal = 34
            Inutilizada = gBdFuncoesDiversas.gDrTabelaAzure("Inutilizada")

            xLocal = 35
            IncidePisCofins = gBdFuncoesDiversas.gDrTabelaAzure("Incide Pis Cofins")
            ' Set only after the last column, so True means all 35 assignments succeeded.
            mValoresAtribuidos = True
        Catch Ex As Exception
            ' The error is logged, and Localizar returns False for a row that was not fully
            ' loaded.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Passes pQtdRegistro, pLeRegistro, pAtribuiValor and pFecha straight to
    ''' LocalizarRegistroAzure. No SQL text is passed, so both LocalizarCodigo methods prepare sbSQL
    ''' through PreparaSbSQL just before calling this.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Localizar = False

        ' When no record is found, AtribuiValor is not called and the properties keep whatever
        ' they held before. A False result therefore does not mean the object was emptied.
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True

            If pAtribuiValor = True Then
                AtribuiValor()
                ' When assignment is requested, the result follows the copy, so a row that is
                ' found but fails partway still gives False.
                Localizar = mValoresAtribuidos

                ' This method closes the reader only inside the assignment branch. With
                ' pAtribuiValor False it closes nothing itself, whatever pFecha says.
                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Overwrites sbSQL with the full SELECT of all 35 columns, followed by pCondicao and
    ''' pTipoOrdem exactly as given. pCondicao must therefore include its own WHERE keyword, and
    ''' pTipoOrdem its own ORDER BY.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()

        sbSQL.Append("SELECT Empresa, Entrada, Saida, [Emissao Propria], [Codigo do Participante], [Codigo do Modelo], [Codigo da Situacao], Serie, Numero, [Chave da NFe], [Data da Emissao], [Data da Entrada ou Saida], [Valor Total], [Forma de Pagamento], [Valor Desconto], [Valor Abatimento Nao Tributado], [Valor Produtos], [Tipo de Frete], [Valor Frete], [Valor Seguro], [Valor Outras Despesas], [Valor BC ICMS], [Valor ICMS], [Valor BC ICMS ST], [Valor ICMS ST], [Valor IPI], [Valor PIS], [Valor COFINS], [Valor PIS ST], [Valor COFINS ST], Combustivel, Cancelada, [Agua Energia Gas Telefone], Inutilizada, [Incide Pis Cofins] FROM MovimentoNotaFiscalCabecalho")
        ' The spaces keep the table name, the condition and the order text from running together.
        ' With an empty order, only a trailing space remains.
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
