''' <summary>
''' Maps one row of the MovimentoReducaoZ table onto properties and provides insert, update, delete
''' and a lookup by its four-part key: Empresa, ECF Numero, Data and Numero. Every method builds its
''' SQL in sbSQL, which is not declared here and is cleared at the start of each method, so only one
''' statement is built at a time. Writes go through gBdFuncoesDiversas.ExecutaCmdAzure. A lookup
''' builds a SELECT in PreparaSbSQL, opens the record through Localizar and copies its columns into
''' the properties with AtribuiValor. Errors are logged through gFuncoesDiversas.CriaLog rather than
''' raised, so callers see only a False result.
''' </summary>
Public Class cMovimentoReducaoZ
    ''' <summary>
    ''' Each property matches one table column; spaced names such as "ECF Numero" are bracketed in
    ''' the SQL. Empresa, Data, Numero and ECFNumero together form the key that every WHERE clause
    ''' uses.
    ''' </summary>
    Public Property Empresa() As Int16
    Public Property Data() As Date
    Public Property Numero() As Int32
    Public Property ECFNumero() As Int16
    Public Property ContagemOperacaoInicial() As Int32
    Public Property ContagemOperacaoFinal() As Int32
    Public Property TotalizadorGeralFinal() As Decimal
    Public Property TotalizadorGeralInicial() As Decimal
    Public Property CancelamentoItem() As Decimal
    Public Property ValorContabil() As Decimal
    Public Property Isentas() As Decimal
    Public Property SubstituicaoTributaria() As Decimal
    Public Property ICMS17() As Decimal
    Public Property ContadorReducoesZ() As Int32
    ''' <summary>
    ''' The two observation texts are the only String columns. Incluir and Alterar pass them to
    ''' sqlTextoSB as they are, with no ToString call.
    ''' </summary>
    Public Property Observacao1() As String
    Public Property Observacao2() As String
    Public Property ICMS12() As Decimal
    Public Property ContagemReinicioOperacao() As Int32
    Public Property Desconto() As Decimal
    Public Property Acrescimo() As Decimal
    Public Property NaoIncidencia() As Decimal
    Public Property ICMS3() As Decimal
    Public Property ICMS7() As Decimal
    Public Property ICMS25() As Decimal
    Public Property ICMS13() As Decimal
    Public Property ICMS19() As Decimal

    Public Function Alterar(ByVal pEmpresa As Short, pEcfNumero As Short, ByVal pData As Date, ByVal pNumero As Integer) As Boolean
        ' The result stays False unless ExecutaCmdAzure is reached and returns True. A thrown
        ' exception skips that assignment, so any error yields False.
        Alterar = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoReducaoZ SET ")

            ' The SET list also rewrites the key columns from the properties, while the WHERE
            ' clause uses the parameters. If the properties differ from the parameters, the row is
            ' moved to a new key. Each helper call passes mode 2 and the column label before the
            ' value, and every label after the first starts with a comma.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' Data goes through sqlDataSB here and through PreparaData in the WHERE clause, so two
            ' separate helpers format the same kind of value.
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Numero = ", Me.Numero.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [ECF Numero] = ", Me.ECFNumero.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Contagem de Operacao Inicial] = ", Me.ContagemOperacaoInicial.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Contagem de Operacao Final] = ", Me.ContagemOperacaoFinal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Totalizador Geral Final] = ", Me.TotalizadorGeralFinal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Totalizador Geral Inicial] = ", Me.TotalizadorGeralInicial.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Cancelamento de Item] = ", Me.CancelamentoItem.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Contabil] = ", Me.ValorContabil.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Isentas = ", Me.Isentas.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Substituicao Tributaria] = ", Me.SubstituicaoTributaria.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [ICMS 17] = ", Me.ICMS17.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Contador de Reducoes Z] = ", Me.ContadorReducoesZ.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Observacao 1] = ", Me.Observacao1, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Observacao 2] = ", Me.Observacao2, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [ICMS 12] = ", Me.ICMS12.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Contagem de Reinicio de Operacao] = ", Me.ContagemReinicioOperacao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Desconto = ", Me.Desconto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Acrescimo = ", Me.Acrescimo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Nao Incidencia] = ", Me.NaoIncidencia.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [ICMS 3] = ", Me.ICMS3.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [ICMS 7] = ", Me.ICMS7.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [ICMS 25] = ", Me.ICMS25.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [ICMS 13] = ", Me.ICMS13.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [ICMS 19] = ", Me.ICMS19.ToString, gBdFuncoesDiversas.bdEnumAzure)

            ' The key values are numbers and a prepared date joined straight into the text. The
            ' four conditions must match the row's current key, which may differ from the new
            ' values set above.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [ECF Numero] = " & pEcfNumero.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & pNumero.ToString)

            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Alterar")

        Catch
            ' The log records the SQL built so far, which may be incomplete if a helper threw
            ' partway through.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    Public Function Excluir(ByVal pEmpresa As Short, pECFNumero As Short, ByVal pData As Date, ByVal pNumero As Integer) As Boolean
        ' Starts as False so that an exception, which skips the assignment from ExecutaCmdAzure,
        ' returns failure.
        Excluir = False

        Try
            sbSQL.Clear()

            ' The same four-part key as Alterar and LocalizarCodigo decides which rows are
            ' removed. Each part comes from the parameters, not the properties.
            sbSQL.Append("DELETE FROM MovimentoReducaoZ")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [ECF Numero] = " & pECFNumero.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND Numero = " & pNumero.ToString)

            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    Public Function Incluir() As Boolean
        Incluir = False

        Try

            ' Clearing first drops any text left in sbSQL by an earlier method.
            sbSQL.Clear()

            ' The column order here must match the order of the value calls below one for one.
            ' Adding a column means editing both lists at the same position.
            sbSQL.Append("INSERT INTO MovimentoReducaoZ ( Empresa, Data, Numero, [ECF Numero], [Contagem de Operacao Inicial], ")
            sbSQL.Append("[Contagem de Operacao Final], [Totalizador Geral Final], [Totalizador Geral Inicial], [Cancelamento de Item], [Valor Contabil], ")
            sbSQL.Append("Isentas, [Substituicao Tributaria], [ICMS 17], [Contador de Reducoes Z], [Observacao 1], ")
            sbSQL.Append("[Observacao 2], [ICMS 12], [Contagem de Reinicio de Operacao], Desconto, Acrescimo, ")
            sbSQL.Append("[Nao Incidencia], [ICMS 3], [ICMS 7], [ICMS 25], [ICMS 13], [ICMS 19] ) VALUES ( ")
            ' In insert mode, 1, each helper takes the value first and the text to append after
            ' it. Every call appends ", " except the last, which closes the list with " )".
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Numero.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.ECFNumero.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.ContagemOperacaoInicial.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.ContagemOperacaoFinal.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.TotalizadorGeralFinal.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.TotalizadorGeralInicial.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.CancelamentoItem.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorContabil.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.Isentas.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.SubstituicaoTributaria.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ICMS17.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.ContadorReducoesZ.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Observacao1, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Observacao2, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ICMS12.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.ContagemReinicioOperacao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.Desconto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.Acrescimo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.NaoIncidencia.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ICMS3.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ICMS7.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ICMS25.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ICMS13.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' This is the only call that ends with " )" instead of ", ", which closes the VALUES
            ' list.
            gBdFuncoesDiversas.sqlValorSB(1, Me.ICMS19.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            ' ExecutaCmdAzure gets the class and method name as a tag, which its logging can use.
            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds the WHERE text itself and hands it to PreparaSbSQL with an empty order. Localizar
    ''' then receives 1, True, True, True: one record, read it, copy it into the properties and
    ''' close afterwards.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Short, pECFNumero As Short, ByVal pData As Date, ByVal pNumero As Integer) As Boolean
        Dim lCondicao As String

        LocalizarCodigo = False

        ' Example: LocalizarCodigo(1, 2, d, 345) gives " WHERE Empresa = 1 AND [ECF Numero] = 2
        ' AND Data = " followed by PreparaData's output for d and " AND Numero = 345".
        lCondicao = " WHERE Empresa = " & pEmpresa.ToString
        lCondicao = lCondicao & " AND [ECF Numero] = " & pECFNumero.ToString
        lCondicao = lCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        lCondicao = lCondicao & " AND Numero = " & pNumero.ToString

        Me.PreparaSbSQL(lCondicao, "")

        LocalizarCodigo = Me.Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Runs any SELECT passed in over gConnAzure and fills a table named MovimentoReducaoZ in a new
    ''' DataSet. It does not use sbSQL, so it leaves that builder alone.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim lDs As DataSet = New DataSet
        Dim lDaP As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter

        Try
            ' This replaces the adapter created on the declaration line; only this one is used to
            ' fill.
            lDaP = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            lDaP.Fill(lDs, "MovimentoReducaoZ")
            MontaDS = lDs
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            ' On error, the same DataSet is still returned, holding whatever Fill loaded before
            ' the failure, so callers always get a non-Nothing object.
            MontaDS = lDs
        End Try
    End Function

    Private Sub AtribuiValor()
        ' Holds the step number of the column being read, so the log can show where copying
        ' stopped.
        Dim xLocal As Int16

        Try
            xLocal = 1
            ' Each read converts the column value to the property's type. A value that will not
            ' convert throws, leaving earlier properties updated and later ones unchanged.
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")

            xLocal = 2
            Me.Data = gBdFuncoesDiversas.gDrTabelaAzure("Data")

            xLocal = 3
            Me.Numero = gBdFuncoesDiversas.gDrTabelaAzure("Numero")

            xLocal = 4
            Me.ECFNumero = gBdFuncoesDiversas.gDrTabelaAzure("ECF Numero")

            xLocal = 5
            Me.ContagemOperacaoInicial = gBdFuncoesDiversas.gDrTabelaAzure("Contagem de Operacao Inicial")

            xLocal = 6
            Me.ContagemOperacaoFinal = gBdFuncoesDiversas.gDrTabelaAzure("Contagem de Operacao Final")

            xLocal = 7
            Me.TotalizadorGeralFinal = gBdFuncoesDiversas.gDrTabelaAzure("Totalizador Geral Final")

            xLocal = 8
            Me.TotalizadorGeralInicial = gBdFuncoesDiversas.gDrTabelaAzure("Totalizador Geral Inicial")

            xLocal = 9
            Me.CancelamentoItem = gBdFuncoesDiversas.gDrTabelaAzure("Cancelamento de Item")

            xLocal = 10
            Me.ValorContabil = gBdFuncoesDiversas.gDrTabelaAzure("Valor Contabil")

            xLocal = 11
            Me.Isentas = gBdFuncoesDiversas.gDrTabelaAzure("Isentas")

            xLocal = 12
            Me.SubstituicaoTributaria = gBdFuncoesDiversas.gDrTabelaAzure("Substituicao Tributaria")

            xLocal = 13
            Me.ICMS17 = gBdFuncoesDiversas.gDrTabelaAzure("ICMS 17")

            xLocal = 14
            Me.ContadorReducoesZ = gBdFuncoesDiversas.gDrTabelaAzure("Contador de Reducoes Z")

            xLocal = 15
            Me.Observacao1 = gBdFuncoesDiversas.gDrTabelaAzure("Observacao 1")

            xLocal = 16
            Me.Observacao2 = gBdFuncoesDiversas.gDrTabelaAzure("Observacao 2")

            xLocal = 17
            Me.ICMS12 = gBdFuncoesDiversas.gDrTabelaAzure("ICMS 12")

            xLocal = 18
            Me.ContagemReinicioOperacao = gBdFuncoesDiversas.gDrTabelaAzure("Contagem de Reinicio de Operacao")

            xLocal = 19
            Me.Desconto = gBdFuncoesDiversas.gDrTabelaAzure("Desconto")

            xLocal = 20
            Me.Acrescimo = gBdFuncoesDiversas.gDrTabelaAzure("Acrescimo")

            xLocal = 21
            Me.NaoIncidencia = gBdFuncoesDiversas.gDrTabelaAzure("Nao Incidencia")

            xLocal = 22
            Me.ICMS3 = gBdFuncoesDiversas.gDrTabelaAzure("ICMS 3")

            xLocal = 23
            Me.ICMS7 = gBdFuncoesDiversas.gDrTabelaAzure("ICMS 7")

            xLocal = 24
            Me.ICMS25 = gBdFuncoesDiversas.gDrTabelaAzure("ICMS 25")

            xLocal = 25
            Me.ICMS13 = gBdFuncoesDiversas.gDrTabelaAzure("ICMS 13")

            xLocal = 26
            Me.ICMS19 = gBdFuncoesDiversas.gDrTabelaAzure("ICMS 19")

        Catch ex As Exception
            ' The log gets "xLocal=n" instead of the SQL. For example, xLocal=15 means the failure
            ' came while reading "Observacao 1". The exception is not rethrown, so Localizar still
            ' returns True.
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' The four flags are passed on to LocalizarRegistroAzure and also decide what this method does
    ''' after a successful lookup.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean,
        ByVal pFecha As Boolean) As Boolean
        Localizar = False

        ' Returns True only when LocalizarRegistroAzure reports success. On failure nothing is
        ' copied or closed here.
        If (gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType().Name & ":Localizar:")) Then
            Localizar = True
            If (pAtribuiValor) Then
                ' AtribuiValor reads from gDrTabelaAzure, so it must run before the close call
                ' below.
                Me.AtribuiValor()

                ' Closing happens only on the path that copies values. When pAtribuiValor is
                ' False, the close is not called here even if pFecha is True.
                If (pFecha) Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the full SELECT from the same column names that AtribuiValor reads. Renaming a column
    ''' means updating the list here, AtribuiValor and both write methods.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        sbSQL.Clear()

        sbSQL.Append("SELECT Empresa, Data, Numero, [ECF Numero], [Contagem de Operacao Inicial], [Contagem de Operacao Final], [Totalizador Geral Final], [Totalizador Geral Inicial], [Cancelamento de Item], [Valor Contabil], Isentas, [Substituicao Tributaria], [ICMS 17], [Contador de Reducoes Z], [Observacao 1], [Observacao 2], [ICMS 12], [Contagem de Reinicio de Operacao], Desconto, Acrescimo, [Nao Incidencia], [ICMS 3], [ICMS 7], [ICMS 25], [ICMS 13], [ICMS 19]")
        sbSQL.Append(" FROM MovimentoReducaoZ")
        sbSQL.Append(" ")
        ' The condition and the order text are appended verbatim between spaces. With
        ' LocalizarCodigo's condition, which starts with a space, there are two spaces before
        ' WHERE, and the empty order leaves one trailing space; SQL ignores both.
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
End Class
