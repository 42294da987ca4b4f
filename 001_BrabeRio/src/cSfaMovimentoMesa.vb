Imports System.Data.OleDb


''' <summary>
''' Maps one Movimento_Mesa row to its properties and builds the SQL text for that table in the
''' shared sbSQL builder. Each public method clears sbSQL first, so no other code may rely on
''' sbSQL's contents across calls into this class.
''' </summary>
Public Class cSfaMovimentoMesa

    ''' <summary>
    ''' Together with data, this value identifies a row: Alterar, Excluir and LocalizarCodigo all
    ''' filter on Codigo and Data. As Int16 it cannot exceed 32767.
    ''' </summary>
    Public Property codigo As Int16
    Public Property data As Date
    Public Property numero_registro_anterior As Integer
    Public Property numero_registro_atual As Integer
    Public Property quantidade_partida As Integer
    Public Property desconto As Int16
    Public Property valor_partida As Decimal
    Public Property valor_a_pagar As Decimal
    Public Property valor_debito_anterior As Decimal
    ''' <summary>
    ''' Holds Nothing (the default Date) after a load when the column is DBNull. Incluir and Alterar
    ''' then write that default value back rather than a null.
    ''' </summary>
    Public Property data_pagamento As Date
    Public Property valor_juros As Decimal
    Public Property valor_pago As Decimal
    Public Property valor_restante As Decimal
    Public Property codigo_regiao As Int16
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
    ''' Set by AtribuiValor when any column fails to load. Localizar reads it to turn a found row
    ''' into a False result.
    ''' </summary>
    Private mErroAtribuiValor As Boolean


    ''' <summary>
    ''' The row is located by pCodigo and pData, but Codigo and Data are also rewritten from the
    ''' codigo and data properties. A caller can move a row to a new key by changing those
    ''' properties before calling. Returns False on any exception.
    ''' </summary>
    Public Function Alterar(ByVal pCodigo As Int16, ByVal pData As Date) As Boolean

        Alterar = False

        Try

            ' Clearing is required because sbSQL is shared, and text left from an earlier command
            ' would otherwise be prepended.
            sbSQL.Clear()
            sbSQL.Append("UPDATE Movimento_Mesa SET ")

            ' In mode 2 the helpers take the column prefix first and the value second. Only this
            ' first call has no leading comma, so it must stay first in the SET list.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Codigo = ", codigo.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", data.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero Registro Anterior] = ", numero_registro_anterior.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero Registro Atual] = ", numero_registro_atual.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Quantidade de Partida] = ", quantidade_partida.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Desconto = ", desconto.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Partida] = ", valor_partida.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor a Pagar] = ", valor_a_pagar.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Debito Anterior] = ", valor_debito_anterior.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data do Pagamento] = ", data_pagamento.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Juros] = ", valor_juros.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Pago] = ", valor_pago.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Restante] = ", valor_restante.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da Regiao] = ", codigo_regiao.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Identidade do Cliente] = ", identidade, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Endereco = ", endereco, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Bairro = ", bairro, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Cidade = ", cidade, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", UF = ", uf, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CEP = ", cep, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Telefone = ", telefone, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Celular = ", celular, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Id Agendamento] = ", id_agendamento.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Id Sincronismo] = ", id_sincronismo.ToString, gBdFuncoesDiversas.bdEnumSgp)

            ' The key goes through PreparaData on a Date, while the new Data value goes through
            ' sqlDataSB as data.ToString, so the two are formatted by different paths.
            sbSQL.Append(" WHERE Codigo = " & pCodigo.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))

            ' The result is whatever ExecutaCmdSfa reports. The method name is passed as a tag,
            ' matching the tag used in the log on failure.
            Alterar = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":Alterar")

        Catch xErro As Exception
            ' Logs the SQL built so far, which may be partial if a helper threw mid-way. The
            ' function then keeps its initial False result.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Deletes only the row whose Codigo and Data match the arguments. The property values are
    ''' ignored here.
    ''' </summary>
    Public Function Excluir(ByVal pCodigo As Int16, ByVal pData As Date) As Boolean

        Excluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Movimento_Mesa")
            sbSQL.Append(" WHERE Codigo = " & pCodigo.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))
            Excluir = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":Excluir")

        Catch xErro As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Empties the whole Movimento_Mesa table, because the DELETE has no WHERE clause. Returns
    ''' False if an exception is caught.
    ''' </summary>
    Public Function ExcluirTodos() As Boolean

        ExcluirTodos = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Movimento_Mesa")
            ExcluirTodos = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":ExcluirTodos")
        Catch xErro As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ExcluirTodos - Erro", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Inserts a new row from the current property values, so every property should be set first,
    ''' or loaded through LocalizarCodigo.
    ''' </summary>
    Public Function Incluir() As Boolean

        Incluir = False

        Try

            sbSQL.Clear()
            ' The column order here must match the order of the value calls below one for one. The
            ' same order is repeated in PreparaSbSQL's SELECT.
            sbSQL.Append("INSERT INTO Movimento_Mesa ( Codigo, Data, [Numero Registro Anterior], ")
            sbSQL.Append("[Numero Registro Atual], [Quantidade de Partida], Desconto, [Valor Partida], ")
            sbSQL.Append("[Valor a Pagar], [Valor Debito Anterior], [Data do Pagamento], [Valor do Juros], ")
            sbSQL.Append("[Valor Pago], [Valor Restante], [Codigo da Regiao], [Identidade do Cliente], ")
            sbSQL.Append("Endereco, Bairro, Cidade, UF, CEP, Telefone, Celular, [Id Agendamento], [Id Sincronismo] ) VALUES ( ")

            ' In mode 1 the helpers take the value first and the trailing separator second, the
            ' reverse of Alterar's mode 2 calls.
            gBdFuncoesDiversas.sqlNumeroSB(1, codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, data.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, numero_registro_anterior.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, numero_registro_atual.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, quantidade_partida.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, desconto.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, valor_partida.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, valor_a_pagar.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, valor_debito_anterior.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, data_pagamento.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, valor_juros.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, valor_pago.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, valor_restante.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, codigo_regiao.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, identidade, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, endereco, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, bairro, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, cidade, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, uf, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, cep, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, telefone, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, celular, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, id_agendamento.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            ' The last value uses " )" instead of ", " to close the VALUES list. A column added
            ' after it must take over that closing suffix.
            gBdFuncoesDiversas.sqlNumeroSB(1, id_sincronismo.ToString, " )", gBdFuncoesDiversas.bdEnumSgp)

            Incluir = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":Incluir")

        Catch xErro As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Loads the row with this Codigo and Data into the properties. It returns True only when a row
    ''' is found and every column is assigned without error.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pCodigo As Int16, ByVal pData As Date) As Boolean

        LocalizarCodigo = False

        Dim xCondicao As String

        xCondicao = "WHERE Codigo = " & pCodigo.ToString
        xCondicao = xCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp)

        ' No ORDER BY is needed for a key lookup, so an empty ordering string is passed. This call
        ' must come before Localizar, because the SELECT goes only into the shared sbSQL and no
        ' query text is passed on.
        PreparaSbSQL(xCondicao, "")

        ' The arguments ask for one record, read it, assign its values to the properties, and
        ' close the reader afterwards.
        LocalizarCodigo = Localizar(1, True, True, True)

    End Function

    ''' <summary>
    ''' Runs any SELECT given by the caller and fills a DataSet table named Movimento_Mesa. It does
    ''' not use sbSQL.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet

        Dim xDS As New DataSet
        Dim xDA As New OleDb.OleDbDataAdapter

        Try
            xDA = New OleDb.OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSfa)
            xDA.Fill(xDS, "Movimento_Mesa")
            Return xDS
        Catch xErro As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            ' On failure the DataSet is still returned, empty or partly filled, never Nothing. A
            ' caller cannot tell an error from an empty result by the return value alone.
            Return xDS
        End Try

    End Function

    ''' <summary>
    ''' Copies the current row of gDrTabelaSfa into the properties using implicit conversions. A
    ''' DBNull or unconvertible value in any column other than Data do Pagamento throws.
    ''' </summary>
    Private Sub AtribuiValor()

        Dim xLocal As Int16

        ' Reset on each call, so a flag from an earlier failed load does not leak into this one.
        mErroAtribuiValor = False

        Try

            ' xLocal marks the column being read, so the log shows which one failed. For example,
            ' xLocal=15 points to Identidade do Cliente. Properties assigned before the failure
            ' keep their new values, while later ones keep their old values.
            xLocal = 1
            codigo = gBdFuncoesDiversas.gDrTabelaSfa.Item("Codigo")

            xLocal = 2
            data = gBdFuncoesDiversas.gDrTabelaSfa.Item("Data")

            xLocal = 3
            numero_registro_anterior = gBdFuncoesDiversas.gDrTabelaSfa.Item("Numero Registro Anterior")

            xLocal = 4
            numero_registro_atual = gBdFuncoesDiversas.gDrTabelaSfa.Item("Numero Registro Atual")

            xLocal = 5
            quantidade_partida = gBdFuncoesDiversas.gDrTabelaSfa.Item("Quantidade de Partida")

            xLocal = 6
            desconto = gBdFuncoesDiversas.gDrTabelaSfa.Item("Desconto")

            xLocal = 7
            valor_partida = gBdFuncoesDiversas.gDrTabelaSfa.Item("Valor Partida")

            xLocal = 8
            valor_a_pagar = gBdFuncoesDiversas.gDrTabelaSfa.Item("Valor a Pagar")

            xLocal = 9
            valor_debito_anterior = gBdFuncoesDiversas.gDrTabelaSfa.Item("Valor Debito Anterior")

            xLocal = 10
            ' This is the only column that is checked for DBNull. A null payment date becomes
            ' Nothing instead of raising an error.
            data_pagamento = If(IsDBNull(gBdFuncoesDiversas.gDrTabelaSfa.Item("Data do Pagamento")), Nothing, gBdFuncoesDiversas.gDrTabelaSfa.Item("Data do Pagamento"))

            xLocal = 11
            valor_juros = gBdFuncoesDiversas.gDrTabelaSfa.Item("Valor do Juros")

            xLocal = 12
            valor_pago = gBdFuncoesDiversas.gDrTabelaSfa.Item("Valor Pago")

            xLocal = 13
            valor_restante = gBdFuncoesDiversas.gDrTabelaSfa.Item("Valor Restante")

            xLocal = 14
            codigo_regiao = gBdFuncoesDiversas.gDrTabelaSfa.Item("Codigo da Regiao")

            xLocal = 15
            identidade = gBdFuncoesDiversas.gDrTabelaSfa.Item("Identidade do Cliente")

            xLocal = 16
            endereco = gBdFuncoesDiversas.gDrTabelaSfa.Item("Endereco")

            xLocal = 17
            bairro = gBdFuncoesDiversas.gDrTabelaSfa.Item("Bairro")

            xLocal = 18
            cidade = gBdFuncoesDiversas.gDrTabelaSfa.Item("Cidade")

            xLocal = 19
            uf = gBdFuncoesDiversas.gDrTabelaSfa.Item("UF")

            xLocal = 20
            cep = gBdFuncoesDiversas.gDrTabelaSfa.Item("CEP")

            xLocal = 21
            telefone = gBdFuncoesDiversas.gDrTabelaSfa.Item("Telefone")

            xLocal = 22
            celular = gBdFuncoesDiversas.gDrTabelaSfa.Item("Celular")

            xLocal = 23
            id_agendamento = gBdFuncoesDiversas.gDrTabelaSfa.Item("Id Agendamento")

            xLocal = 24
            id_sincronismo = gBdFuncoesDiversas.gDrTabelaSfa.Item("Id Sincronismo")

        Catch xErro As Exception
            ' Only the step number is logged, not the SQL. The caller learns of the failure
            ' through mErroAtribuiValor.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
            mErroAtribuiValor = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when LocalizarRegistroSfa reports success. When values are assigned, it returns
    ''' False instead if AtribuiValor flagged an error.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean

        Localizar = False

        If gBdFuncoesDiversas.LocalizarRegistroSfa(pQtdRegistro, _
                            pLeRegistro, _
                            pAtribuiValor, _
                            pFecha, _
                            Me.GetType.Name & ":Localizar:") _
                            Then

            Localizar = True
            ' With pAtribuiValor False, the properties are left untouched and nothing is closed
            ' here, even if pFecha is True.
            If pAtribuiValor = True Then
                AtribuiValor()
                If mErroAtribuiValor Then Localizar = False
                ' Closing runs after AtribuiValor, even when assignment failed, because the row
                ' must still be read from gDrTabelaSfa during assignment.
                If pFecha = True Then gBdFuncoesDiversas.FechaCmdDataReaderSfa(True, True)
            End If
        End If
    End Function

    ''' <summary>
    ''' Rebuilds sbSQL as a SELECT of every Movimento_Mesa column, followed by a condition and an
    ''' ordering clause.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)

        sbSQL.Clear()
        ' These column names must match the names AtribuiValor reads from gDrTabelaSfa. A renamed
        ' column breaks both places.
        sbSQL.Append("SELECT Codigo, Data, [Numero Registro Anterior], [Numero Registro Atual], [Quantidade de Partida], Desconto, [Valor Partida], [Valor a Pagar], [Valor Debito Anterior], [Data do Pagamento], [Valor do Juros], [Valor Pago], [Valor Restante], [Codigo da Regiao], [Identidade do Cliente], Endereco, Bairro, Cidade, UF, CEP, Telefone, Celular, [Id Agendamento], [Id Sincronismo]")
        sbSQL.Append(" FROM Movimento_Mesa")
        sbSQL.Append(" ")
        ' pCondicao and pTipoOrdem are appended exactly as given, separated by single spaces. An
        ' empty argument just leaves a trailing space.
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub

End Class
