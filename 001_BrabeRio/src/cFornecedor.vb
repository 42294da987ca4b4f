''' <summary>
''' Maps one supplier row of the Fornecedor table, keyed by Empresa plus Codigo, to properties and
''' builds the SQL that inserts, updates, deletes and looks up such rows. Every statement is
''' assembled in the shared builder sbSQL, so each public method clears it first and must finish
''' building before anything else touches it. Lookups run PreparaSbSQL, which builds the SELECT,
''' then Localizar, which hands off to gBdFuncoesDiversas.LocalizarRegistroAzure and reads through
''' the shared reader gDrTabelaAzure; AtribuiValor then copies the current row into the properties.
''' Alterar, Excluir and Incluir return the Boolean from ExecutaCmdAzure, and any exception raised
''' while building or running is logged through CriaLog with the SQL text and ends as False.
''' </summary>
Public Class cFornecedor
    Public Property Empresa As Short
    Public Property Codigo As Integer
    Public Property Nome As String
    Public Property CNPJ As String
    Public Property CPF As String
    Public Property InscricaoEstadual As String
    Public Property InscricaoSuframa As String
    Public Property Endereco As String
    Public Property Numero As String
    Public Property Complemento As String
    Public Property Bairro As String
    Public Property Cidade As String
    Public Property Estado As String
    Public Property CEP As String
    Public Property CodigoPais As String
    Public Property Telefone As String
    Public Property Fax As String
    Public Property Email As String
    Public Property DataAlteracao As DateTime

    ''' <summary>
    ''' Writes every column from the current properties, the key columns Empresa and Codigo
    ''' included, while the row to change is chosen by the parameters. So pEmpresa=1, pCodigo=5 with
    ''' Me.Codigo=7 gives "... Codigo = 7 ... WHERE Empresa = 1 AND Codigo = 5", which renumbers the
    ''' row.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Short, ByVal pCodigo As Integer) As Boolean
        Dim wOK As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE Fornecedor SET ")
            ' Only this first entry has no leading comma; every later label starts with ", " so
            ' the SET list joins correctly, and a new column must follow the same pattern.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Codigo = ", Me.Codigo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Me.Nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CNPJ = ", Me.CNPJ, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CPF = ", Me.CPF, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Inscricao Estadual] = ", Me.InscricaoEstadual, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Inscricao Suframa] = ", Me.InscricaoSuframa, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Endereco = ", Me.Endereco, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Numero = ", Me.Numero, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Complemento = ", Me.Complemento, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Bairro = ", Me.Bairro, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Cidade = ", Me.Cidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Estado = ", Me.Estado, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CEP = ", Me.CEP, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo do Pais] = ", Me.CodigoPais, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Telefone = ", Me.Telefone, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Fax = ", Me.Fax, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Email = ", Me.Email, gBdFuncoesDiversas.bdEnumAzure)
            ' CStr turns the date into text using the current culture's format before
            ' sqlDataHoraSB receives it.
            gBdFuncoesDiversas.sqlDataHoraSB(2, ", [Data da Alteracao] = ", CStr(Me.DataAlteracao), gBdFuncoesDiversas.bdEnumAzure)
            ' Short and Integer convert to plain digits, so the key values are appended without
            ' quoting.
            sbSQL.Append(" WHERE Empresa = " & CStr(pEmpresa))
            sbSQL.Append(" AND Codigo = " & CStr(pCodigo))
            wOK = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")

        Catch ex As Exception
            ' The logged SQL is whatever sbSQL held when the exception was raised, so it may be
            ' only partly built.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try

        Alterar = wOK
    End Function

    ''' <summary>
    ''' Reads no property; only rows matching both key values are deleted.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Short, ByVal pCodigo As Integer) As Boolean
        Dim wOK As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Fornecedor")
            sbSQL.Append(" WHERE Empresa = " & CStr(pEmpresa))
            sbSQL.Append(" AND Codigo = " & CStr(pCodigo))
            wOK = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try

        Excluir = wOK
    End Function

    Public Function ExisteCodigo(ByVal pEmpresa As Short, ByVal pCodigo As Integer) As Boolean
        Dim wOK As Boolean = False
        Dim wCondicao As String

        wCondicao = " WHERE Empresa = " & CStr(pEmpresa)
        wCondicao &= " AND Codigo = " & CStr(pCodigo)

        Call PreparaSbSQL(wCondicao, "")
        ' With pAtribuiValor False, the row is not copied into the properties, and Localizar
        ' itself does not call FechaCmdDataReaderAzure; pFecha is still passed on to
        ' LocalizarRegistroAzure.
        wOK = Localizar(1, True, False, True)

        Return wOK
    End Function

    ''' <summary>
    ''' Codigo is taken from the property as it stands and is not generated here; ProximoCodigo
    ''' yields one above the company's current highest code.
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim wOK As Boolean = False

        Try
            sbSQL.Clear()
            ' The column list order must match the order of the value calls below, since values
            ' are matched to columns by position.
            sbSQL.Append("INSERT INTO Fornecedor ( Empresa, Codigo, Nome, CNPJ, CPF, [Inscricao Estadual], [Inscricao Suframa], Endereco, Numero, ")
            sbSQL.Append("Complemento, Bairro, Cidade, Estado, CEP, [Codigo do Pais], ")
            sbSQL.Append("Telefone, Fax, Email, [Data da Alteracao] ) VALUES ( ")
            ' In these mode 1 calls, the value comes before its trailing separator, so each value
            ' is followed by ", ".
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CNPJ, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CPF, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.InscricaoEstadual, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.InscricaoSuframa, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Endereco, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Numero, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Complemento, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Bairro, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Cidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Estado, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CEP, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CodigoPais, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Telefone, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Fax, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Email, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value carries " )" instead of a comma, which closes the VALUES list.
            gBdFuncoesDiversas.sqlDataHoraSB(1, CStr(Me.DataAlteracao), " )", gBdFuncoesDiversas.bdEnumAzure)
            wOK = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try

        Incluir = wOK
    End Function

    Public Function LocalizarCodigo(ByVal pEmpresa As Short, ByVal pCodigo As Integer) As Boolean
        Dim wOK As Boolean = False
        Dim wCondicao As String

        wCondicao = " WHERE Empresa = " & CStr(pEmpresa)
        wCondicao &= " AND Codigo = " & CStr(pCodigo)

        Call PreparaSbSQL(wCondicao, "")
        ' Reads the row, copies it into the properties and closes the reader; returns False and
        ' leaves the properties unchanged when no row matches.
        wOK = Localizar(1, True, True, True)

        Return wOK
    End Function

    Public Function LocalizarNome(ByVal pEmpresa As Short, ByVal pNome As String) As Boolean
        Dim wOK As Boolean = False
        Dim wCondicao As String

        wCondicao = " WHERE Empresa = " & CStr(pEmpresa)
        ' The name goes through PreparaTexto for quoting, and the match is exact equality.
        wCondicao &= " AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure)

        Call PreparaSbSQL(wCondicao, "")
        ' No ORDER BY is given, so when two suppliers share a name the query itself does not fix
        ' which one is loaded.
        wOK = Localizar(1, True, True, True)

        Return wOK
    End Function

    Public Function LocalizarUltimo(ByVal pEmpresa As Short) As Boolean
        Dim wOK As Boolean = False
        Dim wCondicao As String

        wCondicao = " WHERE Empresa = " & CStr(pEmpresa)

        ' Descending order puts the highest Codigo first, so with codes 3, 9 and 12 in the
        ' company, the supplier with 12 is loaded.
        Call PreparaSbSQL(wCondicao, "ORDER BY Codigo DESC")
        wOK = Localizar(1, True, True, True)

        Return wOK
    End Function

    ''' <summary>
    ''' Runs any SQL text given on gConnAzure and fills a table named "Fornecedor"; Fill opens and
    ''' closes the connection itself when it is closed.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim wDs As New DataSet

        Try
            Dim wDa As New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            wDa.Fill(wDs, "Fornecedor")
            MontaDS = wDs

        Catch ex As Exception
            ' Failures are logged but not raised. The caller gets an empty or partly filled
            ' data set.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            MontaDS = wDs
            Exit Function
        End Try

    End Function

    ''' <summary>
    ''' Returns the company's highest Codigo plus one, or 1 when the company has no rows. Example:
    ''' highest 41 gives 42.
    ''' </summary>
    Public Function ProximoCodigo(ByVal pEmpresa As Int16) As Integer
        Dim wRetorno As Integer = 1

        ' Built directly rather than through PreparaSbSQL, because only Codigo is selected.
        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo")
        sbSQL.Append(" FROM Fornecedor")
        sbSQL.Append(" WHERE Empresa = ")
        sbSQL.Append(pEmpresa.ToString)
        sbSQL.Append(" ORDER BY Codigo DESC")

        ' No flag is set for reading, copying or closing. AtribuiValor must not run here, since
        ' the other columns are absent, and the explicit Read below takes the first row, which is
        ' the highest code.
        If Localizar(1, False, False, False) Then
            If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                wRetorno = gBdFuncoesDiversas.gDrTabelaAzure("Codigo") + 1
            End If
        End If

        ' Localizar was told not to close, so the reader is closed here on both paths.
        gBdFuncoesDiversas.gDrTabelaAzure.Close()
        Return wRetorno

    End Function

    ''' <summary>
    ''' Copies the reader's current row into the properties. wIdxCampo records which field (1 to 19)
    ''' was being read, so a log with xLocal=5 points at CPF, for example a DBNull that cannot
    ''' convert to String. Fields read before the failure keep their new values and later ones keep
    ''' their old values.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim wIdxCampo As Int16
        Try
            wIdxCampo = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            wIdxCampo = 2
            Me.Codigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo")
            wIdxCampo = 3
            Me.Nome = gBdFuncoesDiversas.gDrTabelaAzure("Nome")
            wIdxCampo = 4
            Me.CNPJ = gBdFuncoesDiversas.gDrTabelaAzure("CNPJ")
            wIdxCampo = 5
            Me.CPF = gBdFuncoesDiversas.gDrTabelaAzure("CPF")
            wIdxCampo = 6
            Me.InscricaoEstadual = gBdFuncoesDiversas.gDrTabelaAzure("Inscricao Estadual")
            wIdxCampo = 7
            Me.InscricaoSuframa = gBdFuncoesDiversas.gDrTabelaAzure("Inscricao Suframa")
            wIdxCampo = 8
            Me.Endereco = gBdFuncoesDiversas.gDrTabelaAzure("Endereco")
            wIdxCampo = 9
            Me.Numero = gBdFuncoesDiversas.gDrTabelaAzure("Numero")
            wIdxCampo = 10
            Me.Complemento = gBdFuncoesDiversas.gDrTabelaAzure("Complemento")
            wIdxCampo = 11
            Me.Bairro = gBdFuncoesDiversas.gDrTabelaAzure("Bairro")
            wIdxCampo = 12
            Me.Cidade = gBdFuncoesDiversas.gDrTabelaAzure("Cidade")
            wIdxCampo = 13
            Me.Estado = gBdFuncoesDiversas.gDrTabelaAzure("Estado")
            wIdxCampo = 14
            Me.CEP = gBdFuncoesDiversas.gDrTabelaAzure("CEP")
            wIdxCampo = 15
            Me.CodigoPais = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Pais")
            wIdxCampo = 16
            Me.Telefone = gBdFuncoesDiversas.gDrTabelaAzure("Telefone")
            wIdxCampo = 17
            Me.Fax = gBdFuncoesDiversas.gDrTabelaAzure("Fax")
            wIdxCampo = 18
            Me.Email = gBdFuncoesDiversas.gDrTabelaAzure("Email")
            wIdxCampo = 19
            Me.DataAlteracao = gBdFuncoesDiversas.gDrTabelaAzure("Data da Alteracao")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & CStr(wIdxCampo))
        End Try

    End Sub

    ''' <summary>
    ''' Runs whatever SELECT the caller has just built in sbSQL. It returns True only when
    ''' LocalizarRegistroAzure succeeds. When pAtribuiValor is set, it then copies the row and, if
    ''' pFecha is also set, closes the command and reader.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Dim wOK As Boolean = False

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            wOK = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If

        Localizar = wOK
    End Function

    ''' <summary>
    ''' The column names here must match those read in AtribuiValor. An empty pTipoOrdem only leaves
    ''' trailing spaces, which the SQL ignores.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Codigo, Nome, CNPJ, CPF, [Inscricao Estadual], [Inscricao Suframa], Endereco, Numero, Complemento, Bairro, Cidade, Estado, CEP, [Codigo do Pais], Telefone, Fax, Email, [Data da Alteracao] FROM Fornecedor")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
