''' <summary>
''' Reads and writes rows of the IntegracaoNuvem table, each identified by the five columns Empresa,
''' Data, Nome da Tabela, Chave de Acesso and Tipo de Operacao, with Integrado Em recording when the
''' row was integrated. Every method clears the shared sbSQL builder before building its SQL, and
''' writes run through gBdFuncoesDiversas.ExecutaCmdSgpNuvem. A lookup goes from LocalizarCodigo to
''' PreparaSbSQL, which leaves the SELECT in sbSQL, then to Localizar, which runs it and has
''' AtribuiValor copy the current reader row into the properties. Incluir and Alterar write the
''' property values, so the properties must be filled before either is called.
''' </summary>
Public Class cIntegracaoNuvem
    Public Property Empresa As Short
    Public Property Data As Date
    Public Property NomeTabela As String
    Public Property ChaveAcesso As String
    Public Property TipoOperacao As String
    Public Property IntegradoEm As Date

    ''' <summary>
    ''' The parameters locate the existing row, while every new value, key columns included, comes
    ''' from the properties, so a row's key can be changed by setting the properties and passing the
    ''' old key here. Returns False when the command fails or an exception is logged with the SQL
    ''' built so far.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pNomeTabela As String, ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        Alterar = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE IntegracaoNuvem SET ")
            ' The 2 here goes with arguments ordered as column fragment then value; Incluir passes
            ' 1 with the value first and the separator after.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataHoraSB(2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Nome da Tabela] = ", Me.NomeTabela, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Chave de Acesso] = ", Me.ChaveAcesso, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Operacao] = ", Me.TipoOperacao, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataHoraSB(2, ", [Integrado Em] = ", Me.IntegradoEm.ToString, gBdFuncoesDiversas.bdEnumSgp)
            ' Empresa is concatenated as a bare number, while dates and texts go through
            ' PreparaDataHora and PreparaTexto for bdEnumSgp; the same five-column filter recurs
            ' in DefineIntegrado, Excluir and LocalizarCodigo, so a key change must be made in all
            ' four.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaDataHora(pData, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Nome da Tabela] = " & gFuncoesDiversas.PreparaTexto(pNomeTabela, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Chave de Acesso] = " & gFuncoesDiversas.PreparaTexto(pChaveAcesso, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Tipo de Operacao] = " & gFuncoesDiversas.PreparaTexto(pTipoOperacao, gBdFuncoesDiversas.bdEnumSgp))
            Alterar = gBdFuncoesDiversas.ExecutaCmdSgpNuvem(sbSQL.ToString, Me.GetType.Name & ":Alterar")

        Catch Exc As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try

    End Function
    ' Marca como integrado a uma determinada nota fiscal de uma determinada empresa.
    Public Function DefineIntegrado(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pNomeTabela As String, ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        DefineIntegrado = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE IntegracaoNuvem SET ")
            ' Only Integrado Em changes, set to the current local time; the properties are not
            ' touched, so Me.IntegradoEm keeps its old value after this call.
            gBdFuncoesDiversas.sqlDataHoraSB(2, "[Integrado Em] = ", Now.ToString, gBdFuncoesDiversas.bdEnumSgp)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaDataHora(pData, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Nome da Tabela] = " & gFuncoesDiversas.PreparaTexto(pNomeTabela, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Chave de Acesso] = " & gFuncoesDiversas.PreparaTexto(pChaveAcesso, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Tipo de Operacao] = " & gFuncoesDiversas.PreparaTexto(pTipoOperacao, gBdFuncoesDiversas.bdEnumSgp))
            DefineIntegrado = gBdFuncoesDiversas.ExecutaCmdSgpNuvem(sbSQL.ToString, Me.GetType.Name & ":DefineIntegrado")

        Catch Exc As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":DefineIntegrado - Erro", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by the five key columns alone and ignores the properties.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pNomeTabela As String, ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        Excluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM IntegracaoNuvem")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaDataHora(pData, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Nome da Tabela] = " & gFuncoesDiversas.PreparaTexto(pNomeTabela, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Chave de Acesso] = " & gFuncoesDiversas.PreparaTexto(pChaveAcesso, gBdFuncoesDiversas.bdEnumSgp))
            sbSQL.Append(" AND [Tipo de Operacao] = " & gFuncoesDiversas.PreparaTexto(pTipoOperacao, gBdFuncoesDiversas.bdEnumSgp))
            Excluir = gBdFuncoesDiversas.ExecutaCmdSgpNuvem(sbSQL.ToString, Me.GetType.Name & ":Excluir")

        Catch Exc As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' All six values come from the properties; the column list and the six value calls must stay
    ''' in the same order, each call appending its value and then a separator, the last one closing
    ''' the VALUES list.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO IntegracaoNuvem ( Empresa, Data, [Nome da Tabela], [Chave de Acesso], [Tipo de Operacao], ")
            sbSQL.Append("[Integrado Em] ) VALUES ( ")
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataHoraSB(1, Me.Data.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.NomeTabela, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.ChaveAcesso, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoOperacao, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataHoraSB(1, Me.IntegradoEm, " )", gBdFuncoesDiversas.bdEnumSgp)
            Incluir = gBdFuncoesDiversas.ExecutaCmdSgpNuvem(sbSQL.ToString, Me.GetType.Name & ":Incluir")

        Catch Exc As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try

    End Function

    Public Function LocalizarCodigo(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pNomeTabela As String, ByVal pChaveAcesso As String, ByVal pTipoOperacao As String) As Boolean
        LocalizarCodigo = False

        Dim sCondicao As String

        sCondicao = " WHERE Empresa = " & pEmpresa
        sCondicao = sCondicao & " AND Data = " & gFuncoesDiversas.PreparaDataHora(pData, gBdFuncoesDiversas.bdEnumSgp)
        sCondicao = sCondicao & " AND [Nome da Tabela] = " & gFuncoesDiversas.PreparaTexto(pNomeTabela, gBdFuncoesDiversas.bdEnumSgp)
        sCondicao = sCondicao & " AND [Chave de Acesso] = " & gFuncoesDiversas.PreparaTexto(pChaveAcesso, gBdFuncoesDiversas.bdEnumSgp)
        sCondicao = sCondicao & " AND [Tipo de Operacao] = " & gFuncoesDiversas.PreparaTexto(pTipoOperacao, gBdFuncoesDiversas.bdEnumSgp)
        ' No ordering is passed; the arguments 1, True, True, True make Localizar read one record,
        ' copy it into the properties and close the reader on success.
        PreparaSbSQL(sCondicao, "")
        LocalizarCodigo = Localizar(1, True, True, True)

    End Function


    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim gDsDados = New DataSet

        Try
            Dim gDa = New OleDb.OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)

            ' Fill opens the connection if it is closed and leaves it closed again; the table is
            ' named IntegracaoNuvem whatever pSQL selects, so callers look it up by that name.
            gDa.Fill(gDsDados, "IntegracaoNuvem")

            Return gDsDados

        Catch ex As Exception
            ' On any error, the caller gets back the data set as filled so far, and the error is
            ' logged.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            Return gDsDados
        End Try
    End Function

    Private Sub AtribuiValor()
        Dim xLocal As Short

        Try
            ' xLocal names the column being read, so a log entry of xLocal=4 means Chave de Acesso
            ' failed; properties before it are already set and later ones keep their earlier
            ' values.
            xLocal = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaSgpNuvem("Empresa")
            xLocal = 2
            Me.Data = gBdFuncoesDiversas.gDrTabelaSgpNuvem("Data")
            xLocal = 3
            Me.NomeTabela = gBdFuncoesDiversas.gDrTabelaSgpNuvem("Nome da Tabela")
            xLocal = 4
            Me.ChaveAcesso = gBdFuncoesDiversas.gDrTabelaSgpNuvem("Chave de Acesso")
            xLocal = 5
            Me.TipoOperacao = gBdFuncoesDiversas.gDrTabelaSgpNuvem("Tipo de Operacao")
            xLocal = 6
            Me.IntegradoEm = gBdFuncoesDiversas.gDrTabelaSgpNuvem("Integrado Em")

        Catch Exc As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try

    End Sub

    ''' <summary>
    ''' The reader is closed here only when pAtribuiValor and pFecha are both True; with
    ''' pAtribuiValor False, pFecha is passed on but this method closes nothing.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Localizar = False

        If gBdFuncoesDiversas.LocalizarRegistroSgpNuvem(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                Me.AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderSgpNuvem(True, True)
                End If
            End If
        End If

    End Function

    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)

        ' pCondicao must carry its own WHERE and pTipoOrdem its own ordering clause, since only
        ' spaces are placed between the parts.
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Data, [Nome da Tabela], [Chave de Acesso], [Tipo de Operacao], ")
        sbSQL.Append("[Integrado Em] FROM IntegracaoNuvem")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub

End Class
