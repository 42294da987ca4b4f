' Maps one BI_Mesa row to a set of public properties and back, issuing INSERT, UPDATE, DELETE and
' single-row SELECT statements through the gBdFuncoesDiversas helpers on the Azure mobile
' connection. Each SQL-building method clears the shared sbSQL builder (it is not declared in this
' class), fills it, and then hands its text either to ExecutaCmdAzureMobile or to the reader
' helpers. Reads go LocalizarCodigo → PreparaSbSQL → Localizar → AtribuiValor, which copies the
' current reader row into the properties. Failures are caught and logged through CriaLog rather
' than thrown, so callers learn of them only through a False return or an empty DataSet.
Imports System.Data.SqlClient
Public Class cSfanMesa

    ''' <summary>
    ''' Property names match the BI_Mesa column names used by PreparaSbSQL, Incluir, Alterar and
    ''' AtribuiValor, so renaming one means changing all four places.
    ''' </summary>
    Public Property id As Integer
    Public Property nome As String
    Public Property endereco As String
    Public Property bairro As String
    Public Property cidade As String
    Public Property uf As String
    Public Property cep As String
    Public Property cnpj As String
    Public Property inscricao_estadual As String
    Public Property telefone As String
    Public Property id_regiao As Integer
    Public Property id_tipo_mesa As Integer
    Public Property data_ultima_locacao As Date
    Public Property data_ultimo_acerto As Date
    Public Property desconto As Decimal
    Public Property percentual_recebimento As Decimal
    Public Property observacao As String
    Public Property numero_relogio As Integer
    Public Property identidade As String
    Public Property celular As String
    Public Property cpf As String
    Public Property data_nascimento As Date
    Public Property data_alteracao As Date
    Public Property valor_partida As Decimal
    Public Property id_sincronismo As Integer

    ''' <summary>
    ''' Writes every property into the row whose current id is pId and returns the helper's result,
    ''' or False if an exception is caught.
    ''' </summary>
    Public Function Alterar(pId As Integer) As Boolean
        Dim bRetorno As Boolean = False
        Try

            ' sbSQL is shared with the other methods, so it must be cleared before each statement;
            ' otherwise text from an earlier call would be prefixed to this UPDATE.
            sbSQL.Clear()
            sbSQL.Append("UPDATE BI_Mesa SET ")
            ' The id column itself is overwritten from the id property while the WHERE clause uses
            ' pId. For example, pId = 5 with id = 7 renumbers row 5 to 7, and when both are equal
            ' the key is unchanged.
            gBdFuncoesDiversas.sqlNumeroSB(2, "id = ", id.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' Here each helper call receives 2, then the "column = " fragment, then the value,
            ' whereas Incluir passes 1, then the value, then the separator; the fragments carry
            ' the leading comma that joins the SET list.
            gBdFuncoesDiversas.sqlTextoSB(2, ", nome = ", nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", endereco = ", endereco, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", bairro = ", bairro, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", cidade = ", cidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", uf = ", uf, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", cep = ", cep, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", cnpj = ", cnpj, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", inscricao_estadual = ", inscricao_estadual, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", telefone = ", telefone, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", id_regiao = ", id_regiao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", id_tipo_mesa = ", id_tipo_mesa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' Dates are passed as DateTime.ToString text, so the text handed to the helper follows
            ' the current culture's date format.
            gBdFuncoesDiversas.sqlDataSB(2, ", data_ultima_locacao = ", data_ultima_locacao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", data_ultimo_acerto = ", data_ultimo_acerto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", desconto = ", desconto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", percentual_recebimento = ", percentual_recebimento.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", observacao = ", observacao, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", numero_relogio = ", numero_relogio.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", identidade = ", identidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", celular = ", celular, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", cpf = ", cpf, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", data_nascimento = ", data_nascimento.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataHoraSB(2, ", data_alteracao = ", data_alteracao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", valor_partida = ", valor_partida.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", id_sincronismo = ", id_sincronismo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' The WHERE clause is concatenated last; keep it after the final SET item so it is not
            ' placed inside the list.
            sbSQL.Append(" WHERE id = " & pId.ToString)
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzureMobile(sbSQL.ToString, Me.GetType.Name & ":Alterar")

        Catch
            ' On an exception the partly or fully built SQL text is logged and bRetorno keeps its
            ' initial False.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return bRetorno
    End Function
    ''' <summary>
    ''' Deletes the row with id = pId and returns the helper's result, or False if an exception is
    ''' caught; the properties are left untouched.
    ''' </summary>
    Public Function Excluir(pId As Integer) As Boolean
        Dim bRetorno As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM BI_Mesa")
            sbSQL.Append(" WHERE id = " & pId.ToString)
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzureMobile(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return bRetorno
    End Function
    ''' <summary>
    ''' Inserts a new row from all 25 properties, including id, so the caller must set id before
    ''' calling.
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim bRetorno As Boolean = False
        Try
            sbSQL.Clear()
            ' The column list here must stay in the same order as the helper calls below, because
            ' values are matched to columns by position.
            sbSQL.Append("INSERT INTO BI_Mesa ( id, nome, endereco, bairro, cidade, uf, cep, cnpj, ")
            sbSQL.Append("inscricao_estadual, telefone, id_regiao, id_tipo_mesa, data_ultima_locacao, ")
            sbSQL.Append("data_ultimo_acerto, desconto, percentual_recebimento, observacao, numero_relogio, ")
            sbSQL.Append("identidade, celular, cpf, data_nascimento, data_alteracao, valor_partida, id_sincronismo ) VALUES ( ")
            ' In this form the value comes before the separator; every value is followed by ", "
            ' except the last, which closes the VALUES list with " )".
            gBdFuncoesDiversas.sqlNumeroSB(1, id.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, endereco, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, bairro, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, cidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, uf, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, cep, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, cnpj, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, inscricao_estadual, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, telefone, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, id_regiao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, id_tipo_mesa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, data_ultima_locacao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, data_ultimo_acerto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, desconto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, percentual_recebimento.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, observacao, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, numero_relogio.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, identidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, celular, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, cpf, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, data_nascimento.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataHoraSB(1, data_alteracao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, valor_partida.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' id_sincronismo is the last value, so its separator closes the parenthesis; adding a
            ' column means moving this closing text to the new last call.
            gBdFuncoesDiversas.sqlNumeroSB(1, id_sincronismo.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzureMobile(sbSQL.ToString, Me.GetType.Name & ":Incluir")

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return bRetorno
    End Function
    ''' <summary>
    ''' Loads the row with id = pId into the properties and returns True when the lookup helper
    ''' reports a record. With no matching row the properties keep their previous values.
    ''' </summary>
    Public Function LocalizarCodigo( pId As Integer ) As Boolean
        LocalizarCodigo = False
        Dim sWhere As String = " WHERE id = " & pId.ToString
        ' No ORDER BY is needed for a single id, so an empty order string is passed and
        ' PreparaSbSQL only adds a trailing space.
        Dim sOrder As String = ""
        PreparaSbSQL(sWhere, sOrder)
        ' Reads one record, assigns it to the properties and closes the reader in one call.
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Runs any caller-supplied query on the Azure mobile connection and returns the result as a
    ''' DataSet table named BI_Mesa.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim dataSetR As New DataSet
        Try
            Dim daDados As New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzureMobile)
            daDados.Fill(dataSetR, "BI_Mesa")
            Return dataSetR
        Catch
            ' The same DataSet object is returned on failure, holding whatever Fill loaded before
            ' the error, which may be nothing; the failing SQL is logged.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            Return dataSetR
        End Try
    End Function
    ''' <summary>
    ''' Copies the current row of the shared reader gDrTabelaAzureMobile into the properties by
    ''' column name, so a reader must already be positioned on a row.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim I As Short
        Try
            I = 1
            id = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id")
            I = 2
            nome = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("nome")
            I = 3
            endereco = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("endereco")
            I = 4
            bairro = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("bairro")
            I = 5
            cidade = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("cidade")
            I = 6
            uf = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("uf")
            I = 7
            cep = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("cep")
            I = 8
            cnpj = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("cnpj")
            I = 9
            inscricao_estadual = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("inscricao_estadual")
            I = 10
            telefone = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("telefone")
            I = 11
            id_regiao = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id_regiao")
            I = 12
            id_tipo_mesa = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id_tipo_mesa")
            I = 13
            data_ultima_locacao = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("data_ultima_locacao")
            I = 14
            data_ultimo_acerto = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("data_ultimo_acerto")
            I = 15
            desconto = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("desconto")
            I = 16
            percentual_recebimento = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("percentual_recebimento")
            I = 17
            observacao = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("observacao")
            I = 18
            numero_relogio = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("numero_relogio")
            I = 19
            identidade = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("identidade")
            I = 20
            celular = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("celular")
            I = 21
            cpf = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("cpf")
            I = 22
            data_nascimento = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("data_nascimento")
            I = 23
            data_alteracao = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("data_alteracao")
            I = 24
            valor_partida = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("valor_partida")
            I = 25
            id_sincronismo = gBdFuncoesDiversas.gDrTabelaAzureMobile.Item("id_sincronismo")

        Catch ex As Exception
            ' The exception is logged and swallowed, so Localizar still returns True even when
            ' only part of the row was copied.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & I)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when LocalizarRegistroAzureMobile reports success. It passes all four flags to
    ''' that helper and also uses two of them itself.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short, pLeRegistro As Boolean,
                               pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzureMobile(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") = True Then
            Localizar = True
            ' Property assignment and closing run only when a record was found and pAtribuiValor
            ' is set.
            If pAtribuiValor = True Then
                Me.AtribuiValor()
                ' The reader is closed only after AtribuiValor has read from it; closing first
                ' would leave nothing to copy.
                If pFecha = True Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzureMobile(True, True)
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Builds a SELECT of all 25 columns from BI_Mesa, then appends the condition and the order
    ''' text separated by spaces. Callers supply the full " WHERE ..." and any ORDER BY text
    ''' themselves, and either may be empty.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT id, nome, endereco, bairro, cidade, uf, cep, cnpj, inscricao_estadual, telefone, id_regiao, id_tipo_mesa, data_ultima_locacao, data_ultimo_acerto, desconto, percentual_recebimento, observacao, numero_relogio, identidade, celular, cpf, data_nascimento, data_alteracao, valor_partida, id_sincronismo")
        sbSQL.Append(" FROM BI_Mesa")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
End Class
