Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Holds the values of one BI_Movimento_Mesa row in its properties and builds SQL text in sbSQL to
''' insert, update, delete or read such rows through gBdFuncoesDiversas.
''' </summary>
Public Class cSfanMovimentoMesa
    ''' <summary>
    ''' id_mesa and data together form the key that every WHERE clause in this class matches on.
    ''' </summary>
    Public Property id_mesa As Short
    Public Property data As DateTime
    Public Property numero_registro_anterior As Integer
    Public Property numero_registro_atual As Integer
    Public Property quantidade_partida As Integer
    Public Property desconto As Short
    Public Property valor_partida As Decimal
    Public Property valor_a_pagar As Decimal
    Public Property valor_debito_anterior As Decimal
    Public Property data_pagamento As DateTime
    Public Property valor_juros As Decimal
    Public Property valor_pago As Decimal
    Public Property valor_restante As Decimal
    Public Property latitude As Decimal
    Public Property longitude As Decimal
    Public Property id_regiao As Short
    Public Property identidade As String
    Public Property endereco As String
    Public Property bairro As String
    Public Property cidade As String
    Public Property uf As String
    Public Property cep As String
    Public Property telefone As String
    Public Property celular As String
    Public Property id_agendamento As Integer
    Public Property id_sincronismo As Integer

    ''' <summary>
    ''' Rewrites every column of the rows whose key matches pIdMesa and pData with the current
    ''' property values. Returns the result of ExecutaCmdAzureMobile, or False if building or
    ''' running the statement throws.
    ''' </summary>
    Public Function Alterar(ByVal pIdMesa As Short, ByVal pData As DateTime) As Boolean
        ' This False default stays as the result when an exception jumps to Catch before the
        ' command result is assigned.
        Alterar = False
        Try
            ' sbSQL is cleared first so text from an earlier statement does not end up in this
            ' one; the Catch logs its contents, so they reflect only this method's work.
            sbSQL.Clear()
            sbSQL.Append("UPDATE BI_Movimento_Mesa SET ")
            ' Mode 2 calls pass the "column = " text first and the value second; only this first
            ' pair lacks the leading comma, so a column placed before it must take over that role.
            gBdFuncoesDiversas.sqlNumeroSB(2, "id_mesa = ", id_mesa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", data = ", data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", numero_registro_anterior = ", numero_registro_anterior.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", numero_registro_atual = ", numero_registro_atual.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", quantidade_partida = ", quantidade_partida.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", desconto = ", desconto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", valor_partida = ", valor_partida.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", valor_a_pagar = ", valor_a_pagar.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", valor_debito_anterior = ", valor_debito_anterior.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", data_pagamento = ", data_pagamento.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", valor_juros = ", valor_juros.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", valor_pago = ", valor_pago.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", valor_restante = ", valor_restante.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", latitude = ", latitude.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", longitude = ", longitude.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", id_regiao = ", id_regiao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' String properties are passed as they stand, without ToString; they are Nothing until
            ' set or until AtribuiValor fills them.
            gBdFuncoesDiversas.sqlTextoSB(2, ", identidade = ", identidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", endereco = ", endereco, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", bairro = ", bairro, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", cidade = ", cidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", uf = ", uf, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", cep = ", cep, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", telefone = ", telefone, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", celular = ", celular, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", id_agendamento = ", id_agendamento.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", id_sincronismo = ", id_sincronismo.ToString, gBdFuncoesDiversas.bdEnumAzure)

            ' The WHERE uses the parameters, not the properties, so a row can be moved to a new
            ' key: to redate table 3 from day A to day B, set data to B and call Alterar(3, A).
            sbSQL.Append(" WHERE id_mesa = " & pIdMesa.ToString)
            ' Key dates here go through PreparaData, while the SET values above go through
            ' sqlDataSB with the ToString text of the property.
            sbSQL.Append(" AND data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))

            Alterar = gBdFuncoesDiversas.ExecutaCmdAzureMobile(sbSQL.ToString, Me.GetType().Name & ":Alterar")
        Catch
            ' The SQL built so far is logged with the error text, which shows how far construction
            ' got before the failure.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the rows matching the same id_mesa and data pair that Alterar and LocalizarCodigo
    ''' use; no property value is read.
    ''' </summary>
    Public Function Excluir(ByVal pIdMesa As Short, ByVal pData As DateTime) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM BI_Movimento_Mesa")
            sbSQL.Append(" WHERE id_mesa = " & pIdMesa.ToString)
            sbSQL.Append(" AND data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            Excluir = gBdFuncoesDiversas.ExecutaCmdAzureMobile(sbSQL.ToString, Me.GetType().Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    Public Function ExcluirTodos() As Boolean
        ExcluirTodos = False
        Try
            sbSQL.Clear()
            ' There is no WHERE clause, so every row of BI_Movimento_Mesa is deleted; the result
            ' comes from ExecutaCmdAzureMobile, or stays False on an exception.
            sbSQL.Append("DELETE FROM BI_Movimento_Mesa")
            ExcluirTodos = gBdFuncoesDiversas.ExecutaCmdAzureMobile(sbSQL.ToString, Me.GetType().Name & ":ExcluirTodos")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":ExcluirTodos - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row from the current property values and returns the command result, False on an
    ''' exception.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            ' The VALUES below are appended in this column order, so a column added or moved here
            ' must be matched there and in PreparaSbSQL and AtribuiValor.
            sbSQL.Append("INSERT INTO BI_Movimento_Mesa ( id_mesa, data, numero_registro_anterior, ")
            sbSQL.Append("numero_registro_atual, quantidade_partida, desconto, valor_partida, ")
            sbSQL.Append("valor_a_pagar, valor_debito_anterior, data_pagamento, valor_juros, ")
            sbSQL.Append("valor_pago, valor_restante, latitude, longitude, id_regiao, identidade, ")
            sbSQL.Append("endereco, bairro, cidade, uf, cep, telefone, celular, id_agendamento, id_sincronismo ) VALUES ( ")
            ' Mode 1 calls pass the value first and the text that follows it second: ", " between
            ' values and " )" after the last one.
            gBdFuncoesDiversas.sqlNumeroSB(1, id_mesa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, numero_registro_anterior.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, numero_registro_atual.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, quantidade_partida.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, desconto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, valor_partida.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, valor_a_pagar.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, valor_debito_anterior.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, data_pagamento.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, valor_juros.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, valor_pago.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, valor_restante.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, latitude.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, longitude.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, id_regiao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, identidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, endereco, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, bairro, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, cidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, uf, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, cep, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, telefone, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, celular, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, id_agendamento.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The closing parenthesis comes from this last call, so a new final column must take
            ' over " )" and this call must go back to ", ".
            gBdFuncoesDiversas.sqlNumeroSB(1, id_sincronismo.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            Incluir = gBdFuncoesDiversas.ExecutaCmdAzureMobile(sbSQL.ToString, Me.GetType().Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Loads the row with key pIdMesa and pData into the properties and returns True when the
    ''' lookup succeeds; this class overwrites the properties only in that case, so on False they
    ''' keep their earlier values.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pIdMesa As Short, ByVal pData As DateTime) As Boolean
        LocalizarCodigo = False
        Dim xCondicao As String = "WHERE id_mesa = " & pIdMesa.ToString
        xCondicao &= " AND data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)

        ' The condition text carries its own WHERE keyword because PreparaSbSQL inserts it as
        ' given.
        PreparaSbSQL(xCondicao)
        ' The last two True values make Localizar call AtribuiValor and then
        ' FechaCmdDataReaderAzureMobile; 1 and the first True only pass through to
        ' LocalizarRegistroAzureMobile.
        LocalizarCodigo = Localizar(1, True, True, True)

    End Function

    ''' <summary>
    ''' Runs whatever query text pSQL holds on gConnAzureMobile and returns its results in a DataSet
    ''' whose table is named BI_Movimento_Mesa, whatever the query reads.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        ' The DataSet exists before the Try, so a failure still returns a DataSet, possibly
        ' without the table, rather than Nothing; callers should check for the table before using
        ' it.
        MontaDS = New DataSet
        Try
            Dim xDaTabela As New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzureMobile)
            ' Fill opens the connection if it is closed and returns it to that state afterwards.
            xDaTabela.Fill(MontaDS, "BI_Movimento_Mesa")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of gDrTabelaAzureMobile into the properties by column name, so column
    ''' order in the SELECT does not matter here, but every name must be present. Each value is
    ''' converted implicitly to its property's type.
    ''' </summary>
    Private Sub AtribuiValor()
        ' xLocal is set before each read so the log records the step that failed: xLocal=10 means
        ' data_pagamento could not be read or converted, the nine properties before it already
        ' hold the new row's values and the rest keep their old ones.
        Dim xLocal As Int16
        Try
            xLocal = 1 : id_mesa = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id_mesa")
            xLocal = 2 : data = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("data")
            xLocal = 3 : numero_registro_anterior = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("numero_registro_anterior")
            xLocal = 4 : numero_registro_atual = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("numero_registro_atual")
            xLocal = 5 : quantidade_partida = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("quantidade_partida")
            xLocal = 6 : desconto = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("desconto")
            xLocal = 7 : valor_partida = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("valor_partida")
            xLocal = 8 : valor_a_pagar = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("valor_a_pagar")
            xLocal = 9 : valor_debito_anterior = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("valor_debito_anterior")
            xLocal = 10 : data_pagamento = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("data_pagamento")
            xLocal = 11 : valor_juros = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("valor_juros")
            xLocal = 12 : valor_pago = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("valor_pago")
            xLocal = 13 : valor_restante = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("valor_restante")
            xLocal = 14 : latitude = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("latitude")
            xLocal = 15 : longitude = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("longitude")
            xLocal = 16 : id_regiao = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id_regiao")
            ' A NULL in a text column also stops loading at its step, because DBNull does not
            ' convert to String, just as it does not convert to a number or DateTime.
            xLocal = 17 : identidade = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("identidade")
            xLocal = 18 : endereco = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("endereco")
            xLocal = 19 : bairro = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("bairro")
            xLocal = 20 : cidade = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("cidade")
            xLocal = 21 : uf = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("uf")
            xLocal = 22 : cep = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("cep")
            xLocal = 23 : telefone = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("telefone")
            xLocal = 24 : celular = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("celular")
            xLocal = 25 : id_agendamento = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id_agendamento")
            xLocal = 26 : id_sincronismo = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id_sincronismo")

        Catch ex As Exception
            ' The error is logged, not rethrown, so Localizar still returns True after a partial
            ' load.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True exactly when LocalizarRegistroAzureMobile does; that call receives all four
    ''' flags plus the type and method name as a tag for its messages.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzureMobile(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType().Name & ":Localizar:") Then
            Localizar = True
            ' Properties are copied only when asked for, so a call with pAtribuiValor False leaves
            ' them untouched even when the lookup succeeds.
            If pAtribuiValor = True Then
                AtribuiValor()
                ' The reader is closed here only after the values are copied; with pAtribuiValor
                ' False, pFecha just passes through and this method closes nothing itself.
                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzureMobile(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds this table's SELECT in sbSQL, replacing whatever it held. pCondicao and pTipoOrdem
    ''' are inserted as given, so each must carry its own WHERE or ORDER BY. For LocalizarCodigo(3,
    ''' d) the text ends "FROM BI_Movimento_Mesa WHERE id_mesa = 3 AND data = ", then PreparaData's
    ''' output and a trailing space.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, Optional ByVal pTipoOrdem As String = "")
        sbSQL.Clear()
        ' Lists every property column in the order Incluir uses; a column left out here makes its
        ' AtribuiValor step fail and stops the load there.
        sbSQL.Append("SELECT id_mesa, data, numero_registro_anterior, numero_registro_atual, quantidade_partida, desconto, valor_partida, valor_a_pagar, valor_debito_anterior, data_pagamento, valor_juros, valor_pago, valor_restante, latitude, longitude, id_regiao, identidade, endereco, bairro, cidade, uf, cep, telefone, celular, id_agendamento, id_sincronismo")
        sbSQL.Append(" FROM BI_Movimento_Mesa")
        sbSQL.Append(" ")
        ' The spaces before and after keep the condition from running into the table name or the
        ' ordering text.
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        ' When pTipoOrdem is empty, the statement simply ends with the space appended before it.
        sbSQL.Append(pTipoOrdem)
    End Sub


End Class
