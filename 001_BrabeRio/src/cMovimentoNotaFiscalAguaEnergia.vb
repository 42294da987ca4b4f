' Stores and reads rows of the MovimentoNotaFiscalAguaEnergia table through this class's public
' properties. Each row is identified by six key columns: company, emission date, model code,
' series, number and participant code. Incluir writes the current properties as a new row. Alterar
' and Excluir find the target row from six key parameters. LocalizarCodigo builds a SELECT with
' PreparaSbSQL, and Localizar copies the matching row into the properties through AtribuiValor.
' Every statement is assembled in the shared sbSQL builder, and each method clears it first;
' failures are logged with CriaLog and reported as False.
Imports System.Data.SqlClient

Public Class cMovimentoNotaFiscalAguaEnergia


    Public Property Empresa As Int16
    Public Property DataEmissao As Date
    Public Property CodigoModelo As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property CodigoParticipante As Integer
    Public Property TipoProduto As String
    Public Property CodigoConsumo As String
    Public Property TipoLigacaoEnergia As String
    Public Property CodigoGrupoTensaoEnergia As String

    ''' <summary>
    ''' Set by AtribuiValor and returned by Localizar, so a lookup that finds a row still reports
    ''' False when copying the columns failed.
    ''' </summary>
    Private mValorAtribuido As Boolean

    Public Function Alterar(pEmpresa As Int16, pDataEmissao As Date, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer) As Boolean
        ' Starts as False so that an exception, which is only logged, leaves the method returning
        ' False.
        Alterar = False
        Try
            ' sbSQL is shared by every method here, so it must be cleared before building, or the
            ' previous statement's text would be prefixed to this one.
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoNotaFiscalAguaEnergia SET ")
            ' The SET values come from the current properties, while the WHERE clause uses the
            ' parameters. This lets a caller change key columns, for example moving a row to a new
            ' Numero by passing the old key and setting the property to the new value.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' Every prefix after the first starts with a comma, which keeps the SET list well
            ' formed. Reordering these calls needs the commas moved to match.
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data da Emissao] = ", DataEmissao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo do Modelo] = ", CodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Serie = ", Serie, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Numero = ", Numero, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Participante] = ", CodigoParticipante.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Produto] = ", TipoProduto, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo de Consumo] = ", CodigoConsumo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Ligacao da Energia] = ", TipoLigacaoEnergia, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo Grupo Tensao da Energia] = ", CodigoGrupoTensaoEnergia, gBdFuncoesDiversas.bdEnumAzure)
            ' The numeric key parts are concatenated directly, while date and text parts go
            ' through PreparaData and PreparaTexto for the Azure dialect. The same six-part
            ' condition is repeated in Excluir and LocalizarCodigo.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante)
            ' The result is whatever ExecutaCmdAzure reports. The class name plus ":Alterar" is
            ' passed as the origin label.
            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Alterar")
        Catch objException As Exception
            ' The SQL text is logged alongside the error so the exact statement can be inspected;
            ' the function still returns False.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    Public Function Excluir(pEmpresa As Int16, pDataEmissao As Date, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            ' There is no extra guard, so the six key parameters alone decide which rows are
            ' removed.
            sbSQL.Append("DELETE FROM MovimentoNotaFiscalAguaEnergia")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Participante] = " & pCodigoParticipante)
            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Excluir")
        Catch objException As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            ' The column list order must match the order of the value calls below, because the
            ' values are matched by position.
            sbSQL.Append("INSERT INTO MovimentoNotaFiscalAguaEnergia ( Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, ")
            sbSQL.Append("[Codigo do Participante], [Tipo de Produto], [Codigo de Consumo], [Tipo de Ligacao da Energia], [Codigo Grupo Tensao da Energia] ) VALUES ( ")
            ' In mode 1 each call passes the value first and then the text that follows it: a
            ' comma separator, or " )" on the last call to close VALUES.
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, DataEmissao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoModelo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Serie, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Numero, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoParticipante.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoProduto, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoConsumo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoLigacaoEnergia, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The final call closes the parenthesis; adding a column means turning this into ", "
            ' and appending a new last call.
            gBdFuncoesDiversas.sqlTextoSB(1, CodigoGrupoTensaoEnergia, " )", gBdFuncoesDiversas.bdEnumAzure)

            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Incluir")
        Catch objException As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    Public Function LocalizarCodigo(pEmpresa As Int16, pDataEmissao As Date, pCodigoModelo As String, pSerie As String, pNumero As String, pCodigoParticipante As Integer) As Boolean
        LocalizarCodigo = False
        Dim condicao As String
        ' Same key condition as Alterar and Excluir, built as a string and handed to PreparaSbSQL,
        ' which places it after FROM.
        condicao = " WHERE Empresa = " & pEmpresa
        condicao = condicao & " AND [Data da Emissao] = " & gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure)
        condicao = condicao & " AND [Codigo do Modelo] = " & gFuncoesDiversas.PreparaTexto(pCodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
        condicao = condicao & " AND Serie = " & gFuncoesDiversas.PreparaTexto(pSerie, gBdFuncoesDiversas.bdEnumAzure)
        condicao = condicao & " AND Numero = " & gFuncoesDiversas.PreparaTexto(pNumero, gBdFuncoesDiversas.bdEnumAzure)
        condicao = condicao & " AND [Codigo do Participante] = " & pCodigoParticipante
        PreparaSbSQL(condicao)
        ' Arguments ask Localizar for one record, to read it, copy it into the properties and
        ' close the reader. A True result means the properties now hold the found row.
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Runs any SELECT passed in on the Azure connection and names the filled table
    ''' MovimentoNotaFiscalAguaEnergia.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim objDataSet = New DataSet
        Dim objDataAdapter = New SqlDataAdapter

        Try
            objDataAdapter = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            objDataAdapter.Fill(objDataSet, "MovimentoNotaFiscalAguaEnergia")
            MontaDS = objDataSet
        Catch objException As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            ' Both paths return the DataSet object, so callers never get Nothing, but after an
            ' error it may be empty or partly filled.
            MontaDS = objDataSet
        End Try

    End Function

    Private Sub AtribuiValor()
        ' Records which column was being read when an exception hit. For example, a failed
        ' conversion of "Numero" logs xLocal=5, and properties assigned before it keep their new
        ' values.
        Dim xLocal As Int16
        mValorAtribuido = False
        Try
            xLocal = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            xLocal = 2
            Me.DataEmissao = gBdFuncoesDiversas.gDrTabelaAzure("Data da Emissao")
            xLocal = 3
            Me.CodigoModelo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Modelo")
            xLocal = 4
            Me.Serie = gBdFuncoesDiversas.gDrTabelaAzure("Serie")
            xLocal = 5
            Me.Numero = gBdFuncoesDiversas.gDrTabelaAzure("Numero")
            xLocal = 6
            Me.CodigoParticipante = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Participante")
            xLocal = 7
            Me.TipoProduto = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Produto")
            xLocal = 8
            Me.CodigoConsumo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo de Consumo")
            xLocal = 9
            Me.TipoLigacaoEnergia = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Ligacao da Energia")
            xLocal = 10
            Me.CodigoGrupoTensaoEnergia = gBdFuncoesDiversas.gDrTabelaAzure("Codigo Grupo Tensao da Energia")
            ' Reached only when all ten columns were assigned without an exception.
            mValorAtribuido = True
        Catch objException As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when a record is found, but False if AtribuiValor logged an error while
    ''' copying it, because that Sub swallows its own exceptions.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Int16, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        ' Stays False when LocalizarRegistroAzure finds nothing.
        Localizar = False
        ' The helper receives the same read and close flags. The reader is closed here only after
        ' AtribuiValor has copied the current row.
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType().Name & ":Localizar:") = True Then
            Localizar = True
            If pAtribuiValor = True Then
                AtribuiValor()
                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
                ' Without value copying the result stays True just from the record being found.
                Localizar = mValorAtribuido
            End If
        Else
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Appends the condition and then the optional ordering text verbatim after FROM. Passing an
    ''' empty condition selects every row, and the default ordering only adds a trailing space.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, Optional ByVal pTipoOrdem As String = "")
        sbSQL.Clear()
        ' The selected column names must match the names read in AtribuiValor, or that Sub logs an
        ' error and the lookup returns False.
        sbSQL.Append("SELECT Empresa, [Data da Emissao], [Codigo do Modelo], Serie, Numero, [Codigo do Participante], [Tipo de Produto], [Codigo de Consumo], [Tipo de Ligacao da Energia], [Codigo Grupo Tensao da Energia]")
        sbSQL.Append(" FROM MovimentoNotaFiscalAguaEnergia")
        sbSQL.Append(" " & pCondicao)
        sbSQL.Append(" " & pTipoOrdem)
    End Sub

End Class
