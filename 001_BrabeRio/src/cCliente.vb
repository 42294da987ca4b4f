''' <summary>
''' Holds one customer record of the Cliente table in its properties and moves it between those
''' properties and the database using SQL text built in the shared sbSQL builder. Reads go through
''' PreparaSbSQL, which writes the SELECT, and then Localizar, which has gBdFuncoesDiversas run it
''' on the gDrTabelaAzure reader and, when asked, calls AtribuiValor to copy the current row into
''' the properties. Incluir, Alterar and Excluir build INSERT, UPDATE and DELETE text from the
''' properties and keys and pass it to ExecutaCmdAzure. Every method clears and refills sbSQL, so
''' each statement must be run before another method of the class is called. Incluir, Alterar,
''' Excluir and MontaDS catch errors and log them with the SQL text instead of throwing.
''' </summary>
Public Class cCliente
    Public Property Empresa As Int16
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
    ''' Writes every property back to the row chosen by pEmpresa and pCodigo. Empresa and Codigo are
    ''' also in the SET list, taken from Me, so the row takes the object's key and is renumbered
    ''' when Me.Codigo differs from pCodigo. Returns ExecutaCmdAzure's result, or False if building
    ''' or running the statement throws.
    ''' </summary>
    Public Function Alterar(pEmpresa As Int16, pCodigo As Integer) As Boolean
        Alterar = False
        Try

            sbSQL.Clear()

            sbSQL.Append("UPDATE Cliente SET ")
            ' With a first argument of 2, the calls here pass the column label before the value,
            ' so each one appends "label value". Every label after the first starts with a comma,
            ' which keeps the SET list valid.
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
            gBdFuncoesDiversas.sqlDataHoraSB(2, ", [Data da Alteracao] = ", Me.DataAlteracao, gBdFuncoesDiversas.bdEnumAzure)

            ' The keys are Int16 and Integer, so they are concatenated directly without quoting.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND Codigo = " & pCodigo)

            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")

        Catch
            ' The log receives the SQL as far as it was built, so the failing statement can be
            ' seen.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Deletes every row with the given Empresa and Codigo and returns ExecutaCmdAzure's result, or
    ''' False after logging if it throws.
    ''' </summary>
    Public Function Excluir(pEmpresa As Int16, pCodigo As Integer) As Boolean
        Excluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Cliente")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND Codigo = " & pCodigo)
            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Runs the same lookup as LocalizarCodigo but with pAtribuiValor False, so the properties are
    ''' left untouched and only the presence of a row is returned. Localizar's own close call is
    ''' skipped in this case, so closing rests on the pFecha argument handed to
    ''' LocalizarRegistroAzure.
    ''' </summary>
    Public Function ExisteCodigo(pEmpresa As Int16, pCodigo As Integer) As Boolean
        ExisteCodigo = False
        PreparaSbSQL(" WHERE Empresa = " & pEmpresa &
                     " AND Codigo = " & pCodigo, "")
        ExisteCodigo = Localizar(1, True, False, True)
    End Function
    ''' <summary>
    ''' The column list and the value calls below must keep the same order and count, nineteen each.
    ''' A column added to one needs a matching entry in the other.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO Cliente ( Empresa, Codigo, Nome, CNPJ, CPF, [Inscricao Estadual], [Inscricao Suframa], Endereco, Numero, ")
            sbSQL.Append("Complemento, Bairro, Cidade, Estado, CEP, [Codigo do Pais], ")
            sbSQL.Append("Telefone, Fax, Email, [Data da Alteracao] ) VALUES ( ")
            ' With a first argument of 1, the value comes first and the separator after it, so
            ' each call appends "value, ". The last call closes the list with " )".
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
            gBdFuncoesDiversas.sqlDataHoraSB(1, Me.DataAlteracao, " )", gBdFuncoesDiversas.bdEnumAzure)

            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try

    End Function
    ''' <summary>
    ''' Loads the row for the key into the properties. The reader is then closed because pFecha is
    ''' True.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Int16, pCodigo As Integer) As Boolean
        LocalizarCodigo = False
        PreparaSbSQL(" WHERE Empresa = " & pEmpresa &
                     " AND Codigo = " & pCodigo, "")
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Unlike the numeric keys, the name goes through PreparaTexto before it is concatenated into
    ''' the condition.
    ''' </summary>
    Public Function LocalizarNome(pEmpresa As Int16, pNome As String) As Boolean
        LocalizarNome = False
        PreparaSbSQL(" WHERE Empresa = " & pEmpresa &
                     " AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure), "")
        LocalizarNome = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Sorting by Codigo descending and asking Localizar for one record loads the customer with the
    ''' company's highest code. For example, codes 3, 7 and 12 load 12.
    ''' </summary>
    Public Function LocalizarUltimo(pEmpresa As Int16) As Boolean
        LocalizarUltimo = False
        PreparaSbSQL(" WHERE Empresa = " & pEmpresa, "ORDER BY Codigo DESC")
        LocalizarUltimo = Localizar(1, True, True, True)
    End Function
    ''' <summary>
    ''' Fills a table named "Cliente" from any query text over gConnAzure. On failure the error is
    ''' logged and the same DataSet is still returned, so callers get an object rather than Nothing
    ''' and must check its tables.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim Ds = New DataSet
        Dim da As SqlClient.SqlDataAdapter
        Try
            da = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            da.Fill(Ds, "Cliente")
            MontaDS = Ds
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            MontaDS = Ds
        End Try
    End Function
    ''' <summary>
    ''' Returns one more than the company's highest code, or 1 when the company has no customers.
    ''' For example, a highest code of 41 gives 42.
    ''' </summary>
    Public Function ProximoCodigo(ByVal pEmpresa As Int16) As Integer

        ProximoCodigo = 1

        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo")
        sbSQL.Append(" FROM Cliente")
        sbSQL.Append(" WHERE Empresa = ")
        sbSQL.Append(pEmpresa.ToString)
        sbSQL.Append(" ORDER BY Codigo DESC")

        ' All three flags are False, so Localizar neither reads, copies nor closes. This method
        ' reads the first row itself, and that row holds the highest code because of the
        ' descending order.
        If Localizar(1, False, False, False) Then
            If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                ProximoCodigo = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo") + 1
            End If
        End If

        ' The reader is closed whether or not a row was found.
        gBdFuncoesDiversas.gDrTabelaAzure.Close()

    End Function
    ''' <summary>
    ''' Copies the current row of gDrTabelaAzure into the properties by column name. The names must
    ''' match the column list in PreparaSbSQL.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xCase As Int16
        Try

            ' xCase records which column is being read so the log can name it. For example, if
            ' Nome holds a value that cannot convert to String, the log shows xLocal=3; Empresa
            ' and Codigo are already set, and the later properties keep their old values.
            xCase = 1 : Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure.Item("Empresa")
            xCase = 2 : Me.Codigo = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo")
            xCase = 3 : Me.Nome = gBdFuncoesDiversas.gDrTabelaAzure.Item("Nome")
            xCase = 4 : Me.CNPJ = gBdFuncoesDiversas.gDrTabelaAzure.Item("CNPJ")
            xCase = 5 : Me.CPF = gBdFuncoesDiversas.gDrTabelaAzure.Item("CPF")
            xCase = 6 : Me.InscricaoEstadual = gBdFuncoesDiversas.gDrTabelaAzure.Item("Inscricao Estadual")
            xCase = 7 : Me.InscricaoSuframa = gBdFuncoesDiversas.gDrTabelaAzure.Item("Inscricao Suframa")
            xCase = 8 : Me.Endereco = gBdFuncoesDiversas.gDrTabelaAzure.Item("Endereco")
            xCase = 9 : Me.Numero = gBdFuncoesDiversas.gDrTabelaAzure.Item("Numero")
            xCase = 10 : Me.Complemento = gBdFuncoesDiversas.gDrTabelaAzure.Item("Complemento")
            xCase = 11 : Me.Bairro = gBdFuncoesDiversas.gDrTabelaAzure.Item("Bairro")
            xCase = 12 : Me.Cidade = gBdFuncoesDiversas.gDrTabelaAzure.Item("Cidade")
            xCase = 13 : Me.Estado = gBdFuncoesDiversas.gDrTabelaAzure.Item("Estado")
            xCase = 14 : Me.CEP = gBdFuncoesDiversas.gDrTabelaAzure.Item("CEP")
            xCase = 15 : Me.CodigoPais = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Pais")
            xCase = 16 : Me.Telefone = gBdFuncoesDiversas.gDrTabelaAzure.Item("Telefone")
            xCase = 17 : Me.Fax = gBdFuncoesDiversas.gDrTabelaAzure.Item("Fax")
            xCase = 18 : Me.Email = gBdFuncoesDiversas.gDrTabelaAzure.Item("Email")
            xCase = 19 : Me.DataAlteracao = gBdFuncoesDiversas.gDrTabelaAzure.Item("Data da Alteracao")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xCase)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when LocalizarRegistroAzure finds a record with the given settings. The row is
    ''' copied into the properties only when pAtribuiValor is True, and the reader and command are
    ''' closed here only if pFecha is also True.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                Me.AtribuiValor()
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If
    End Function
    ''' <summary>
    ''' Writes a SELECT of all nineteen columns into sbSQL, followed by the condition and then the
    ''' ordering, each after a space. An empty pTipoOrdem just leaves a trailing space.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)

        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Codigo, Nome, CNPJ, CPF, [Inscricao Estadual], [Inscricao Suframa], Endereco, Numero, Complemento, Bairro, Cidade, Estado, CEP, [Codigo do Pais], Telefone, Fax, Email, [Data da Alteracao] FROM Cliente")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub
End Class
