''' <summary>
''' Maps one row of the MovimentoNFeCupom table onto the twelve properties below and inserts,
''' updates, deletes or looks it up through the shared helpers in gBdFuncoesDiversas and
''' gFuncoesDiversas. Every statement is built in the shared builder sbSQL and run on the Azure
''' connection, with failures sent to CriaLog instead of being thrown. A row is identified by seven
''' columns: Empresa, emission date, model code, Serie, Numero, ECF code and coupon number. A lookup
''' runs in order: PreparaSbSQL fills sbSQL, Localizar runs it through LocalizarRegistroAzure, and
''' AtribuiValor copies the current reader row into the properties.
''' </summary>
Public Class cMovimentoNfeCupom

    ''' <summary>
    ''' These properties are the column values that Incluir and Alterar write and that AtribuiValor
    ''' fills after a successful lookup.
    ''' </summary>
    Property Empresa As Int16
    Property DataEmissao As Date
    Property CodigoModelo As String
    Property Serie As String
    Property Numero As String
    Property Entrada As Boolean
    Property Saida As Boolean
    Property CodigoECF As Short
    Property NumeroCupom As Integer
    Property DataCupom As Date
    Property CupomNominal As Boolean
    Property ValorTotal As Decimal

    ''' <summary>
    ''' The p-parameters only pick the row to change, while the new values come from the instance
    ''' properties. Because the SET list also covers the key columns, an update can move a row to a
    ''' new key.
    ''' </summary>
    Function Alterar(pEmpresa As Int16,
                     pDataEmissao As Date,
                     pCodigoModelo As String,
                     pSerie As String,
                     pNumero As String,
                     pCodigoEcf As Short,
                     pNumeroCupom As Integer) As Boolean
        ' Starts as False so any exception, which is caught below, leaves the result False.
        Alterar = False
        Try
            ' sbSQL is cleared first so no text from an earlier statement stays in front of this
            ' UPDATE.
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoNFeCupom SET ")
            ' With 2 as the first argument, the column text comes before its value. Each text
            ' after the first starts with a comma, which separates the SET items in order.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data da Emissao] = ", DataEmissao.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo do Modelo] = ", CodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Serie = ", Serie, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Numero = ", Numero, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Entrada = ", Entrada.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Saida = ", Saida.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Ecf] = ", CodigoECF.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Cupom] = ", NumeroCupom.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data do Cupom] = ", DataCupom.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Cupom Nominal] = ", CupomNominal.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Total] = ", ValorTotal.ToString(), gBdFuncoesDiversas.bdEnumAzure)
            ' The WHERE clause uses the same seven key columns as Excluir, with dates and texts
            ' prepared for the Azure dialect.
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Data da Emissao] = " + gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " + gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " + gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " + gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo da Ecf] = " + pCodigoEcf.ToString())
            sbSQL.Append(" AND [Numero do Cupom] = " + pNumeroCupom.ToString())
            ' The result is whatever ExecutaCmdAzure returns. The class name and method name are
            ' passed as the tag that identifies the caller.
            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString(), Me.GetType.Name + ":Alterar")
        Catch ex As Exception
            ' The log records the SQL text built so far, so a partly built statement can be seen.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same seven-column key that Alterar uses. Nothing in this method reads the
    ''' instance properties.
    ''' </summary>
    Function Excluir(pEmpresa As Int16,
                     pDataEmissao As Date,
                     pCodigoModelo As String,
                     pSerie As String,
                     pNumero As String,
                     pCodigoEcf As Short,
                     pNumeroCupom As Integer) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoNFeCupom")
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString())
            sbSQL.Append(" AND [Data da Emissao] = " + gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " + gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " + gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " + gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo da Ecf] = " + pCodigoEcf.ToString())
            sbSQL.Append(" AND [Numero do Cupom] = " + pNumeroCupom.ToString())
            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Takes every value from the instance properties. The column list and the helper calls must
    ''' stay in the same order, one call for each of the twelve columns.
    ''' </summary>
    Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MovimentoNFeCupom ( Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, ")
            sbSQL.Append("Entrada, Saida, [Codigo da Ecf], [Numero do Cupom], [Data do Cupom], ")
            sbSQL.Append("[Cupom Nominal], [Valor Total] ) VALUES ( ")
            ' With 1 as the first argument, the value comes first and the separator after it, the
            ' reverse of the layout used in Alterar.
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString(), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, DataEmissao.ToString(), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoModelo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Serie, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Numero, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Entrada, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Saida, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoECF.ToString(), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, NumeroCupom.ToString(), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, DataCupom.ToString(), ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CupomNominal, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value is followed by " )" and not a comma, which closes the VALUES list.
            gBdFuncoesDiversas.sqlValorSB(1, ValorTotal.ToString(), " )", gBdFuncoesDiversas.bdEnumAzure)
            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' The filter uses the same seven key columns as Alterar, but the parameter names differ:
    ''' pCodigoParticipante is compared with [Numero do Cupom] and pOrdem with [Codigo da Ecf].
    ''' </summary>
    Function LocalizarCodigo(pEmpresa As Int16,
                           pDataEmissao As Date,
                           pCodigoModelo As String,
                           pSerie As String,
                           pNumero As String,
                           pCodigoParticipante As Integer,
                           pOrdem As Short) As Boolean
        LocalizarCodigo = False
        Dim mCondicao As String = " WHERE Empresa = " + pEmpresa.ToString()
        mCondicao += " AND [Data da Emissao] = " + gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure)
        mCondicao += " AND [Codigo do Modelo] = " + gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
        mCondicao += " AND Serie = " + gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure)
        mCondicao += " AND Numero = " + gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure)
        mCondicao += " AND [Numero do Cupom] = " + pCodigoParticipante.ToString()
        mCondicao += " AND [Codigo da Ecf] = " + pOrdem.ToString()
        ' No ORDER BY is added because the key matches at most one row.
        PreparaSbSQL(mCondicao, "")
        ' Asks for one record, reads it, copies it into the properties and closes the reader. The
        ' properties change only when a row is found.
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Runs any SELECT on gConnAzure and loads the rows into a table named MovimentoNFeCupom inside
    ''' a new DataSet.
    ''' </summary>
    Function MontaDS(pSQL As String) As DataSet
        Dim dsTabela As New DataSet
        Dim cmd As New SqlClient.SqlDataAdapter
        Try
            cmd = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            cmd.Fill(dsTabela, "MovimentoNFeCupom")
            MontaDS = dsTabela
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            ' On failure the DataSet created above is returned, never Nothing, so callers get an
            ' empty or partly filled set rather than an exception.
            MontaDS = dsTabela
        End Try
    End Function


    ''' <summary>
    ''' Reads the current row of the shared reader gDrTabelaAzure. It must be called only while that
    ''' reader is positioned on a row, as Localizar does after a successful lookup.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Int16
        Try
            ' xLocal records which column was being read when an error occurs. For example, a log
            ' line with xLocal=5 means Empresa through Serie were already assigned and the failure
            ' came at Numero. Properties after that point keep their earlier values.
            xLocal = 1
            Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            xLocal = 2
            DataEmissao = gBdFuncoesDiversas.gDrTabelaAzure("Data da Emissao")
            xLocal = 3
            CodigoModelo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Modelo")
            xLocal = 4
            Serie = gBdFuncoesDiversas.gDrTabelaAzure("Serie")
            xLocal = 5
            Numero = gBdFuncoesDiversas.gDrTabelaAzure("Numero")
            xLocal = 6
            Entrada = gBdFuncoesDiversas.gDrTabelaAzure("Entrada")
            xLocal = 7
            Saida = gBdFuncoesDiversas.gDrTabelaAzure("Saida")
            xLocal = 8
            CodigoECF = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da ECF")
            xLocal = 9
            NumeroCupom = gBdFuncoesDiversas.gDrTabelaAzure("Numero do Cupom")
            xLocal = 10
            DataCupom = gBdFuncoesDiversas.gDrTabelaAzure("Data do Cupom")
            xLocal = 11
            CupomNominal = gBdFuncoesDiversas.gDrTabelaAzure("Cupom Nominal")
            xLocal = 12
            ValorTotal = gBdFuncoesDiversas.gDrTabelaAzure("Valor Total")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' The four flags are passed on to LocalizarRegistroAzure and also decide what this method does
    ''' after a row is found.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short,
                                      pLeRegistro As Boolean,
                                      pAtribuiValor As Boolean,
                                      pFecha As Boolean) As Boolean
        Localizar = False

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro,
                                          pLeRegistro,
                                          pAtribuiValor,
                                          pFecha,
                                          Me.GetType.Name + ":Localizar:") Then
            Localizar = True
            ' With pAtribuiValor False, nothing is copied into the properties and this method does
            ' not close the reader, whatever pFecha is.
            If pAtribuiValor Then
                AtribuiValor()
                ' The reader is closed only after AtribuiValor has read from it, so the order of
                ' these two steps matters.
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If
    End Function

    ''' <summary>
    ''' pCondicao and pTipoOrdem are added as raw text, so each must be valid SQL or empty.
    ''' LocalizarCodigo passes an empty order.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()
        ' The column list matches the twelve names read in AtribuiValor, so a column added or
        ' renamed here must also change there.
        sbSQL.Append("SELECT Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, Entrada, Saida, [Codigo da Ecf], [Numero do Cupom], [Data do Cupom], [Cupom Nominal], [Valor Total]")
        sbSQL.Append(" FROM MovimentoNFeCupom")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
