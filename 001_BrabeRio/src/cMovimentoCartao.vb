' Maps one row of the MovimentoCartao table to this class's properties and builds SQL text to
' insert, update, delete and look up that row on the Azure connection. Incluir, Alterar, Excluir
' and the lookup each clear the shared sbSQL builder and write their statement into it, so only
' one statement is built at a time. A row is identified by five columns: Empresa, Data de Emissao,
' Numero da Ilha, Periodo and Numero do Lancamento. LocalizarCodigo builds a SELECT through
' PreparaSbSQL and runs it through Localizar, which copies the row read into the properties via
' AtribuiValor and CampoLido. Errors are caught and logged through CriaLog instead of thrown, and
' the command methods then return False.
Imports System.Data.SqlClient

Public Class cMovimentoCartao

    ''' <summary>
    ''' Empresa through NumeroLancamento are the key: these same five columns form the WHERE clause
    ''' of Alterar, Excluir and LocalizarCodigo.
    ''' </summary>
    Public Property Empresa As Short
    Public Property DataEmissao As DateTime
    Public Property NumeroIlha As Short
    Public Property Periodo As String
    Public Property NumeroLancamento As Short
    Public Property DataVencimento As DateTime
    Public Property Valor As Decimal
    Public Property TipoMovimento As String
    Public Property CodigoADM As Integer
    Public Property TaxaAdministrativa As Decimal
    Public Property NumeroParcialCartao As Short
    Public Property Observacao As String
    Public Property NumeroMovimentoCaixa As Integer
    Public Property Autorizacao As String
    Public Property NSU As String
    ''' <summary>
    ''' DataBaixa is a plain DateTime, so a NULL Data da Baixa read by AtribuiValor leaves it at
    ''' DateTime.MinValue rather than an empty value.
    ''' </summary>
    Public Property DataBaixa As DateTime
    Public Property ValorAdministrativo As Decimal
    Public Property NumeroMovimentoCaixaBaixa As Integer
    Public Property Credito As Boolean

    ''' <summary>
    ''' Finds the row by the key passed as parameters and overwrites every column, key columns
    ''' included, with the current property values. SET uses the properties while WHERE uses the
    ''' parameters, so loading a row, changing NumeroLancamento from 3 to 4 and calling Alterar with
    ''' the old value 3 moves the row to key 4.
    ''' </summary>
    Public Function Alterar(pEmpresa As Short, pDataEmissao As DateTime, pNumeroIlha As Short, pPeriodo As String, pNumeroLancamento As Short) As Boolean
        Alterar = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoCartao SET ")

            ' Mode 2 calls pass the column text with its leading separator, then the value string.
            ' Only this first fragment has no leading comma, so any new column added later needs
            ' ", " in its text.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data de Emissao] = ", Me.DataEmissao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero da Ilha] = ", Me.NumeroIlha.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Periodo = ", Me.Periodo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Lancamento] = ", Me.NumeroLancamento.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data do Vencimento] = ", Me.DataVencimento.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Valor = ", Me.Valor.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo do Movimento] = ", Me.TipoMovimento, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da ADM] = ", Me.CodigoADM.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Taxa Administrativa] = ", Me.TaxaAdministrativa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero Parcial do Cartao] = ", Me.NumeroParcialCartao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Observacao = ", Me.Observacao, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Movimento do Caixa] = ", Me.NumeroMovimentoCaixa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Autorizacao = ", Me.Autorizacao, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", NSU = ", Me.NSU, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data da Baixa] = ", Me.DataBaixa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Administrativo] = ", Me.ValorAdministrativo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Movimento do Caixa Baixa] = ", Me.NumeroMovimentoCaixaBaixa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Credito = ", Me.Credito.ToString, gBdFuncoesDiversas.bdEnumAzure)

            ' The WHERE clause follows the last SET fragment directly. Numeric key parts are
            ' appended with ToString, while the date and text parts go through PreparaData and
            ' PreparaTexto for the Azure dialect.
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString)
            sbSQL.Append(" AND [Data de Emissao] = " + gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Numero da Ilha] = " + pNumeroIlha.ToString)
            sbSQL.Append(" AND Periodo = " + gFuncoesDiversas.PreparaTexto(pPeriodo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Numero do Lancamento] = " + pNumeroLancamento.ToString)

            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Alterar")

        Catch ex As Exception
            ' The log records the SQL text built up to the point of failure, and the function
            ' keeps its initial False.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the same five-column key as Alterar. The properties are not used, so the object
    ''' does not need to be loaded first.
    ''' </summary>
    Public Function Excluir(pEmpresa As Short, pDataEmissao As DateTime, pNumeroIlha As Short, pPeriodo As String, pNumeroLancamento As Short) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoCartao")
            sbSQL.Append(" WHERE Empresa = " + pEmpresa.ToString)
            sbSQL.Append(" AND [Data de Emissao] = " + gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Numero da Ilha] = " + pNumeroIlha.ToString)
            sbSQL.Append(" AND Periodo = " + gFuncoesDiversas.PreparaTexto(pPeriodo, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Numero do Lancamento] = " + pNumeroLancamento.ToString)

            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Excluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the current property values as a new row. The column list and the nineteen value
    ''' calls must stay in the same order because values are matched by position: the third call
    ''' supplies Numero da Ilha.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MovimentoCartao ( Empresa, [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento], ")
            sbSQL.Append("[Data do Vencimento], Valor, [Tipo do Movimento], [Codigo da ADM], [Taxa Administrativa], ")
            sbSQL.Append("[Numero Parcial do Cartao], Observacao, [Numero do Movimento do Caixa], Autorizacao, NSU, ")
            sbSQL.Append("[Data da Baixa], [Valor Administrativo], [Numero do Movimento do Caixa Baixa], Credito ) VALUES ( ")

            ' Mode 1 calls pass the value first and then the text that follows it. Every call
            ' passes ", " except the last, whose " )" closes the VALUES list.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.DataEmissao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroIlha.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Periodo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroLancamento.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.DataVencimento.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.Valor.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoMovimento, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoADM.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.TaxaAdministrativa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroParcialCartao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Observacao, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroMovimentoCaixa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Autorizacao, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.NSU, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.DataBaixa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorAdministrativo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroMovimentoCaixaBaixa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.Credito.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name + ":Incluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Finds a row by its full key and, if one is found, loads it into the properties. It returns
    ''' False when LocalizarRegistroAzure reports no row.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Short, pDataEmissao As DateTime, pNumeroIlha As Short, pPeriodo As String, pNumeroLancamento As Short) As Boolean
        LocalizarCodigo = False
        Dim sCondicao As String = " WHERE Empresa = " + pEmpresa.ToString
        sCondicao += " AND [Data de Emissao] = " + gFuncoesDiversas.PreparaData(pDataEmissao, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao += " AND [Numero da Ilha] = " + pNumeroIlha.ToString
        sCondicao += " AND Periodo = " + gFuncoesDiversas.PreparaTexto(pPeriodo, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao += " AND [Numero do Lancamento] = " + pNumeroLancamento.ToString
        ' Localizar takes no SQL argument, so the SELECT must already be in sbSQL before it runs.
        ' A single-key lookup needs no ordering, hence the empty second argument.
        PreparaSbSQL(sCondicao, "")

        ' Asks for one record, reads it, copies it into the properties and then closes the reader.
        LocalizarCodigo = Localizar(1, CType(True, Boolean), CType(True, Boolean), CType(True, Boolean))
    End Function

    ''' <summary>
    ''' Runs the caller's SQL unchanged on gConnAzure and returns the results in a table named
    ''' MovimentoCartao. On error it logs that SQL and still returns the DataSet, which may be
    ''' empty, so callers never get Nothing.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim vDs As New DataSet
        Dim vDa As New SqlDataAdapter
        Try
            vDa = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            vDa.Fill(vDs, "MovimentoCartao")
            MontaDS = vDs
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = vDs
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of gDrTabelaAzure into the properties by column name. xLocal records
    ''' the step reached so that the log points at the failing column; for example, a bad Valor logs
    ''' xLocal=7.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Short
        Try
            xLocal = 1
            ' The five key columns are read directly rather than through CampoLido, so a NULL in
            ' any of them makes CType throw and the catch logs that step.
            Empresa = CType(gBdFuncoesDiversas.gDrTabelaAzure("Empresa"), Short)

            xLocal = 2
            DataEmissao = CType(gBdFuncoesDiversas.gDrTabelaAzure("Data de Emissao"), Date)

            xLocal = 3
            NumeroIlha = CType(gBdFuncoesDiversas.gDrTabelaAzure("Numero da Ilha"), Short)

            xLocal = 4
            Periodo = CType(gBdFuncoesDiversas.gDrTabelaAzure("Periodo"), String)

            xLocal = 5
            NumeroLancamento = CType(gBdFuncoesDiversas.gDrTabelaAzure("Numero do Lancamento"), Short)

            xLocal = 6
            DataVencimento = CType(CampoLido("Data do Vencimento"), Date)

            xLocal = 7
            Valor = CType(CampoLido("Valor"), Decimal)

            xLocal = 8
            TipoMovimento = CType(CampoLido("Tipo do Movimento"), String)

            xLocal = 9
            CodigoADM = CType(CampoLido("Codigo da ADM"), Integer)

            xLocal = 10
            TaxaAdministrativa = CType(CampoLido("Taxa Administrativa"), Decimal)

            xLocal = 11
            NumeroParcialCartao = CType(CampoLido("Numero Parcial do Cartao"), Short)

            xLocal = 12
            Observacao = CType(CampoLido("Observacao"), String)

            xLocal = 13
            NumeroMovimentoCaixa = CType(CampoLido("Numero do Movimento do Caixa"), Integer)

            xLocal = 14
            Autorizacao = CType(CampoLido("Autorizacao"), String)

            xLocal = 15
            NSU = CType(CampoLido("NSU"), String)

            xLocal = 16
            DataBaixa = CType(CampoLido("Data da Baixa"), Date)

            xLocal = 17
            ValorAdministrativo = CType(CampoLido("Valor Administrativo"), Decimal)

            xLocal = 18
            NumeroMovimentoCaixaBaixa = CType(CampoLido("Numero do Movimento do Caixa Baixa"), Integer)

            xLocal = 19
            Credito = CType(CampoLido("Credito"), Boolean)

        Catch ex As Exception
            ' The error is logged and not rethrown, so Localizar still returns True. Properties
            ' before step xLocal hold the new row, and the rest keep their previous values. A NULL
            ' column is read through CampoLido as Nothing, so its property takes the type's default.
            gFuncoesDiversas.CriaLog(Me.GetType.Name + ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing in place of DBNull, which CType accepts where DBNull would throw. A NULL
    ''' Valor therefore becomes 0 and a NULL Credito becomes False.
    ''' </summary>
    Private Function CampoLido(pCampo As String) As Object
        Dim vValor As Object = gBdFuncoesDiversas.gDrTabelaAzure(pCampo)
        If IsDBNull(vValor) Then Return Nothing
        Return vValor
    End Function

    ''' <summary>
    ''' Returns True as soon as LocalizarRegistroAzure succeeds. Errors inside AtribuiValor are
    ''' logged there and do not change the result.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Dim bOk As Boolean = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name + ":Localizar:") Then
            bOk = True
            If pAtribuiValor Then
                AtribuiValor()
                ' The reader is closed here only when values were also assigned. With
                ' pAtribuiValor False, it stays as LocalizarRegistroAzure left it.
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If
        Localizar = bOk
    End Function

    ''' <summary>
    ''' Builds the SELECT that Localizar runs. pCondicao must carry its own WHERE keyword and
    ''' pTipoOrdem its own ORDER BY; an empty value just leaves a trailing space.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()
        ' AtribuiValor reads columns by name, so every name it reads must appear in this list,
        ' though their order here does not matter.
        sbSQL.Append("SELECT Empresa, [Data de Emissao], [Numero da Ilha], Periodo, [Numero do Lancamento], [Data do Vencimento], Valor, [Tipo do Movimento], [Codigo da ADM], [Taxa Administrativa], [Numero Parcial do Cartao], Observacao, [Numero do Movimento do Caixa], Autorizacao, NSU, [Data da Baixa], [Valor Administrativo], [Numero do Movimento do Caixa Baixa], Credito")
        sbSQL.Append(" FROM MovimentoCartao")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
