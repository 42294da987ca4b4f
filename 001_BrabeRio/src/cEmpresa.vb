' Maps rows of the Empresa table to an object with one property per column, and writes those
' properties back. Lookups call PreparaSbSQL to build a SELECT of every column in the shared
' builder sbSQL. Localizar then runs it through LocalizarRegistroAzure, and AtribuiValor copies
' the current row of the shared reader gDrTabelaAzure into the properties. Incluir, Alterar and
' Excluir build INSERT, UPDATE and DELETE text in the same builder and return the result of
' ExecutaCmdAzure, or False after logging an exception. Because the builder and the reader are
' shared, each method clears sbSQL before use, and a call must finish with the reader before
' another query starts.
Imports System.Data.SqlClient

Public Class cEmpresa

    ''' <summary>
    ''' The constructor sets nothing, so properties hold their type defaults (Nothing, 0, False)
    ''' until a lookup fills them or the caller assigns them.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Codigo is the row key used by every lookup and by ProximoCodigo, and Incluir stores it as
    ''' given, so the caller must set it before inserting.
    ''' </summary>
    Public Property Codigo As Short
    Public Property RazaoSocial As String
    Public Property NomeFantasia As String
    Public Property Endereco As String
    Public Property Numero As String
    Public Property Complemento As String
    Public Property Bairro As String
    Public Property Cidade As String
    Public Property Estado As String
    Public Property CEP As String
    Public Property CNPJ As String
    Public Property InscricaoEstadual As String
    Public Property InscricaoMunicipal As String
    Public Property InscricaoSuframa As String
    Public Property Distribuidora As String
    Public Property Inativo As Boolean
    Public Property ResponsavelLegal As String
    Public Property CodigoGrupo As Short
    Public Property TipoEmpresaPosto As Boolean
    Public Property TipoEmpresaConveniencia As Boolean
    Public Property Telefone As String
    Public Property Fax As String
    Public Property Email As String
    Public Property EmailNFe As String
    Public Property IPBD As String
    Public Property TipoBD As String
    Public Property NomeBD As String
    Public Property PortaBD As String
    Public Property UsuarioBD As String
    Public Property SenhaBD As String
    Public Property CodigoContabilista As Short
    Public Property CodigoBD As Short
    Public Property CadastroCentralizado As Boolean
    Public Property Matriz As Boolean
    Public Property Filiais As String
    Public Property TipoRegimeTributario As String
    Public Property IPBDNuvem As String
    Public Property EntradaCombustivelSpedContribuicao As Boolean
    Public Property SenhaBDNuvem As String

    ' Set by AtribuiValor: True only when every column of the row was copied.
    Private mValorAtribuido As Boolean

    ''' <summary>
    ''' Overwrites all 39 columns of the row whose key is pCodigo with the current property values,
    ''' Codigo included. A partly filled object therefore writes its defaults over the stored
    ''' values.
    ''' </summary>
    Public Function Alterar(ByVal pCodigo As Short) As Boolean
        Dim xSQL As String
        Dim xExecutou As Boolean = False

        Try
            ' sbSQL is shared by every method here, so without this Clear the UPDATE would be
            ' appended to whatever text the previous call left behind.
            sbSQL.Clear()
            sbSQL.Append("UPDATE Empresa SET ")
            ' Only this first assignment lacks a leading comma, and every later one starts with ",
            ' ". An extra column must therefore be added after this call, with the same ", "
            ' prefix, to keep the SET list valid.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Codigo = ", Codigo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Razao Social] = ", RazaoSocial, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Nome Fantasia] = ", NomeFantasia, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Endereco = ", Endereco, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Numero = ", Numero, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Complemento = ", Complemento, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Bairro = ", Bairro, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Cidade = ", Cidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Estado = ", Estado, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CEP = ", CEP, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CNPJ = ", CNPJ, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Inscricao Estadual] = ", InscricaoEstadual, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Inscricao Municipal] = ", InscricaoMunicipal, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Inscricao Suframa] = ", InscricaoSuframa, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Distribuidora = ", Distribuidora, gBdFuncoesDiversas.bdEnumAzure)
            ' Boolean properties are passed as their ToString text ("True"/"False"), and
            ' sqlBoleanoSB is left to turn that into the database form, as sqlNumeroSB does for
            ' the Short codes.
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Inativo = ", Inativo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Responsavel Legal] = ", ResponsavelLegal, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Grupo] = ", CodigoGrupo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Tipo de Empresa Posto] = ", TipoEmpresaPosto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Tipo de Empresa Conveniencia] = ", TipoEmpresaConveniencia.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Telefone = ", Telefone, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Fax = ", Fax, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Email = ", Email, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Email NFe] = ", EmailNFe, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [IP BD] = ", IPBD, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo BD] = ", TipoBD, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Nome BD] = ", NomeBD, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Porta BD] = ", PortaBD, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Usuario BD] = ", UsuarioBD, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Senha BD] = ", SenhaBD, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Contabilista] = ", CodigoContabilista.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo BD] = ", CodigoBD.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Cadastro Centralizado] = ", CadastroCentralizado.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Matriz = ", Matriz.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Filiais = ", Filiais, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Regime Tributario] = ", TipoRegimeTributario, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [IP BD Nuvem] = ", IPBDNuvem, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Entrada Combustivel Sped Contribuicao] = ", EntradaCombustivelSpedContribuicao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Senha BD Nuvem] = ", SenhaBDNuvem, gBdFuncoesDiversas.bdEnumAzure)
            ' The filter uses pCodigo, not the Codigo property. With Codigo = 5 and pCodigo = 3,
            ' row 3 is updated and its key becomes 5.
            sbSQL.Append(" WHERE Codigo = " & pCodigo)

            xSQL = sbSQL.ToString

            ' The returned flag comes straight from ExecutaCmdAzure, and the class name plus
            ' ":Alterar" is passed along as the label for that call.
            xExecutou = gBdFuncoesDiversas.ExecutaCmdAzure(xSQL, Me.GetType.Name & ":Alterar")
        Catch Exc As Exception
            ' An exception is logged with the target code, and xExecutou keeps its initial False.
            ' A False returned by ExecutaCmdAzure without an exception is passed back without an
            ' entry here.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, "Codigo=" & pCodigo)
        End Try

        Return xExecutou
    End Function

    ''' <summary>
    ''' Deletes by pCodigo alone, so it works on an object whose properties were never loaded.
    ''' </summary>
    Public Function Excluir(ByVal pCodigo As Short) As Boolean
        Dim xSQL As String
        Dim xExecutou As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Empresa")
            sbSQL.Append(" WHERE Codigo = " & pCodigo)

            xSQL = sbSQL.ToString

            xExecutou = gBdFuncoesDiversas.ExecutaCmdAzure(xSQL, Me.GetType.Name & ":Excluir")
        Catch Exc As Exception
            ' The log detail is the SQL text built so far, not just the code as in Alterar.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try

        Return xExecutou
    End Function

    ''' <summary>
    ''' The column list and the value calls below must stay in the same order and count, 39 each,
    ''' because the values are matched to columns by position.
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim xExecutou As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO Empresa ( Codigo, [Razao Social], [Nome Fantasia], Endereco, Numero, ")
            sbSQL.Append("Complemento, Bairro, Cidade, Estado, CEP, ")
            sbSQL.Append("CNPJ, [Inscricao Estadual], [Inscricao Municipal], [Inscricao Suframa], Distribuidora, ")
            sbSQL.Append("Inativo, [Responsavel Legal], [Codigo do Grupo], [Tipo de Empresa Posto], [Tipo de Empresa Conveniencia], ")
            sbSQL.Append("Telefone, Fax, Email, [Email NFe], [IP BD], ")
            sbSQL.Append("[Tipo BD], [Nome BD], [Porta BD], [Usuario BD], [Senha BD], ")
            sbSQL.Append("[Codigo do Contabilista], [Codigo BD], [Cadastro Centralizado], ")
            sbSQL.Append("Matriz, Filiais, [Tipo de Regime Tributario], [IP BD Nuvem], [Entrada Combustivel Sped Contribuicao], [Senha BD Nuvem] ) VALUES ( ")
            ' In these calls the value comes before the separator text, the reverse of Alterar,
            ' where the column label comes first.
            gBdFuncoesDiversas.sqlNumeroSB(1, Codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, RazaoSocial, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, NomeFantasia, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Endereco, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Numero, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Complemento, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Bairro, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Cidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Estado, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CEP, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CNPJ, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, InscricaoEstadual, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, InscricaoMunicipal, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, InscricaoSuframa, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Distribuidora, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Inativo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, ResponsavelLegal, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoGrupo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, TipoEmpresaPosto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, TipoEmpresaConveniencia.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Telefone, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Fax, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Email, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, EmailNFe, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, IPBD, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoBD, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, NomeBD, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, PortaBD, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, UsuarioBD, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, SenhaBD, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoContabilista.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoBD.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, CadastroCentralizado.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Matriz.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Filiais, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoRegimeTributario, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, IPBDNuvem, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, EntradaCombustivelSpedContribuicao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value is followed by " )" instead of ", ", which closes the VALUES list. An
            ' extra column needs both a new column name above and a ", " separator before this
            ' call.
            gBdFuncoesDiversas.sqlTextoSB(1, SenhaBDNuvem, " )", gBdFuncoesDiversas.bdEnumAzure)

            Dim xSQL As String
            xSQL = sbSQL.ToString
            xExecutou = gBdFuncoesDiversas.ExecutaCmdAzure(xSQL, Me.GetType.Name & ":Incluir")
        Catch Exc As Exception
            ' The log uses the Codigo property because there is no key parameter here.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, "Codigo=" & Codigo)
        End Try

        Return xExecutou
    End Function

    ''' <summary>
    ''' Returns True only when a row with this code is found and all of its columns are copied. The
    ''' arguments ask Localizar to read one record, assign values and close the reader.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pCodigo As Short) As Boolean
        Dim xRetorno As Boolean = False

        Dim xCondicao As String
        xCondicao = " WHERE Codigo = " & pCodigo
        PreparaSbSQL(xCondicao, "")
        xRetorno = Localizar(1, True, True, True)

        Return xRetorno
    End Function

    Public Function LocalizarRazaoSocial(ByVal pRazaoSocial As String) As Boolean
        Dim xRetorno As Boolean = False

        ' The name goes through PreparaTexto with the database kind cast to the enum it expects,
        ' while numeric codes are concatenated directly. There is no ORDER BY, so the query does
        ' not fix which row is copied when several rows share a name.
        PreparaSbSQL(" WHERE [Razao Social] = " & gFuncoesDiversas.PreparaTexto(pRazaoSocial, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados)), "")
        xRetorno = Localizar(1, True, True, True)

        Return xRetorno
    End Function

    Public Function LocalizarUltimo() As Boolean
        Dim xRetorno As Boolean = False

        ' With no WHERE and a descending order, the first row read has the highest Codigo. An
        ' empty table makes Localizar, and so this method, return False.
        PreparaSbSQL("", "ORDER BY Codigo DESC")
        xRetorno = Localizar(1, True, True, True)

        Return xRetorno
    End Function

    ''' <summary>
    ''' Runs any SELECT text on gConnAzure into a table named "Empresa", apart from the shared
    ''' reader. On error it logs the SQL and still returns the DataSet, empty or partly filled, so
    ''' callers cannot tell a failure from an empty result by the return value.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim xDS As New DataSet

        Try
            Dim xDA As New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            xDA.Fill(xDS, "Empresa")

            MontaDS = xDS
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            MontaDS = xDS
        End Try
    End Function

    ''' <summary>
    ''' Starts from 1, so an empty table, or a lookup that finds nothing, yields 1. If the highest
    ''' code is 7, the result is 8.
    ''' </summary>
    Public Function ProximoCodigo() As Short
        Dim xRetorno As Short = 1

        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo")
        sbSQL.Append(" FROM Empresa")
        sbSQL.Append(" ORDER BY Codigo DESC")

        ' Reading and assigning are both turned off and closing is not requested, so the reader is
        ' left open for the Read below. That Read fetches only the Codigo column selected above,
        ' not the full column list from PreparaSbSQL.
        If Localizar(1, False, False, False) Then
            If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                ' If the highest stored code is 32767, the sum 32768 does not fit a Short and
                ' CShort throws OverflowException.
                xRetorno = CShort(gBdFuncoesDiversas.gDrTabelaAzure("Codigo") + 1)
            End If
        End If

        ' The reader is closed here because Localizar was told not to close it.
        gBdFuncoesDiversas.gDrTabelaAzure.Close()

        Return xRetorno
    End Function

    ''' <summary>
    ''' Copies the current reader row into the properties, reading columns by name. This is why the
    ''' SELECT in PreparaSbSQL must include every name read here.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Short
        ' This is reset first, so a failed copy reports False even if an earlier copy on this
        ' object succeeded.
        mValorAtribuido = False

        Try
            ' xLocal records the step before each read, so the log shows where the copy stopped.
            ' For example, xLocal=12 points at Inscricao Estadual.
            xLocal = 1
            Codigo = CType(gBdFuncoesDiversas.gDrTabelaAzure("Codigo"), Short)

            xLocal = 2
            ' A NULL column arrives as DBNull, which CType cannot turn into String, Short or
            ' Boolean. The copy then stops at that column: earlier properties hold the new row's
            ' values, and later ones keep their old values.
            RazaoSocial = CType(gBdFuncoesDiversas.gDrTabelaAzure("Razao Social"), String)

            xLocal = 3
            NomeFantasia = CType(gBdFuncoesDiversas.gDrTabelaAzure("Nome Fantasia"), String)

            xLocal = 4
            Endereco = CType(gBdFuncoesDiversas.gDrTabelaAzure("Endereco"), String)

            xLocal = 5
            Numero = CType(gBdFuncoesDiversas.gDrTabelaAzure("Numero"), String)

            xLocal = 6
            Complemento = CType(gBdFuncoesDiversas.gDrTabelaAzure("Complemento"), String)

            xLocal = 7
            Bairro = CType(gBdFuncoesDiversas.gDrTabelaAzure("Bairro"), String)

            xLocal = 8
            Cidade = CType(gBdFuncoesDiversas.gDrTabelaAzure("Cidade"), String)

            xLocal = 9
            Estado = CType(gBdFuncoesDiversas.gDrTabelaAzure("Estado"), String)

            xLocal = 10
            CEP = CType(gBdFuncoesDiversas.gDrTabelaAzure("CEP"), String)

            xLocal = 11
            CNPJ = CType(gBdFuncoesDiversas.gDrTabelaAzure("CNPJ"), String)

            xLocal = 12
            InscricaoEstadual = CType(gBdFuncoesDiversas.gDrTabelaAzure("Inscricao Estadual"), String)

            xLocal = 13
            InscricaoMunicipal = CType(gBdFuncoesDiversas.gDrTabelaAzure("Inscricao Municipal"), String)

            xLocal = 14
            InscricaoSuframa = CType(gBdFuncoesDiversas.gDrTabelaAzure("Inscricao Suframa"), String)

            xLocal = 15
            Distribuidora = CType(gBdFuncoesDiversas.gDrTabelaAzure("Distribuidora"), String)

            xLocal = 16
            Inativo = CType(gBdFuncoesDiversas.gDrTabelaAzure("Inativo"), Boolean)

            xLocal = 17
            ResponsavelLegal = CType(gBdFuncoesDiversas.gDrTabelaAzure("Responsavel Legal"), String)

            xLocal = 18
            CodigoGrupo = CType(gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Grupo"), Short)

            xLocal = 19
            TipoEmpresaPosto = CType(gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Empresa Posto"), Boolean)

            xLocal = 20
            TipoEmpresaConveniencia = CType(gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Empresa Conveniencia"), Boolean)

            xLocal = 21
            Telefone = CType(gBdFuncoesDiversas.gDrTabelaAzure("Telefone"), String)

            xLocal = 22
            Fax = CType(gBdFuncoesDiversas.gDrTabelaAzure("Fax"), String)

            xLocal = 23
            Email = CType(gBdFuncoesDiversas.gDrTabelaAzure("Email"), String)

            xLocal = 24
            EmailNFe = CType(gBdFuncoesDiversas.gDrTabelaAzure("Email NFe"), String)

            xLocal = 25
            IPBD = CType(gBdFuncoesDiversas.gDrTabelaAzure("IP BD"), String)

            xLocal = 26
            TipoBD = CType(gBdFuncoesDiversas.gDrTabelaAzure("Tipo BD"), String)

            xLocal = 27
            NomeBD = CType(gBdFuncoesDiversas.gDrTabelaAzure("Nome BD"), String)

            xLocal = 28
            PortaBD = CType(gBdFuncoesDiversas.gDrTabelaAzure("Porta BD"), String)

            xLocal = 29
            UsuarioBD = CType(gBdFuncoesDiversas.gDrTabelaAzure("Usuario BD"), String)

            xLocal = 30
            SenhaBD = CType(gBdFuncoesDiversas.gDrTabelaAzure("Senha BD"), String)

            xLocal = 31
            CodigoContabilista = CType(gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Contabilista"), Short)

            xLocal = 32
            CodigoBD = CType(gBdFuncoesDiversas.gDrTabelaAzure("Codigo BD"), Short)

            xLocal = 33
            CadastroCentralizado = CType(gBdFuncoesDiversas.gDrTabelaAzure("Cadastro Centralizado"), Boolean)

            xLocal = 34
            Matriz = CType(gBdFuncoesDiversas.gDrTabelaAzure("Matriz"), Boolean)

            xLocal = 35
            Filiais = CType(gBdFuncoesDiversas.gDrTabelaAzure("Filiais"), String)

            xLocal = 36
            TipoRegimeTributario = CType(gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Regime Tributario"), String)

            xLocal = 37
            IPBDNuvem = CType(gBdFuncoesDiversas.gDrTabelaAzure("IP BD Nuvem"), String)

            xLocal = 38
            EntradaCombustivelSpedContribuicao = CType(gBdFuncoesDiversas.gDrTabelaAzure("Entrada Combustivel Sped Contribuicao"), Boolean)

            xLocal = 39
            SenhaBDNuvem = CType(gBdFuncoesDiversas.gDrTabelaAzure("Senha BD Nuvem"), String)
            ' This is reached only after all 39 assignments succeed, so True means a complete
            ' copy.
            mValorAtribuido = True
        Catch Exc As Exception
            ' The error is logged, and Localizar reports failure for a row that was only partly
            ' copied.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps LocalizarRegistroAzure. It returns True when a record is found, and False if
    ''' AtribuiValor then logs a failure.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        ' Assignment and closing happen only when LocalizarRegistroAzure reports a record. When
        ' pAtribuiValor is False, the reader is left for the caller, as ProximoCodigo does.
        Dim xRetorno As Boolean = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            xRetorno = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then
                    ' The reader is closed only after AtribuiValor has read from it, because
                    ' closing first would leave no row to copy.
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
                ' A found record still yields False when AtribuiValor failed partway through, so
                ' callers see the partial copy as a failed lookup.
                xRetorno = mValorAtribuido
            End If
        End If
        Return xRetorno
    End Function

    ''' <summary>
    ''' pCondicao must carry its own WHERE keyword and pTipoOrdem its own ORDER BY, and either may
    ''' be empty. LocalizarUltimo passes "" and "ORDER BY Codigo DESC", which gives "... FROM
    ''' Empresa  ORDER BY Codigo DESC".
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo, [Razao Social], [Nome Fantasia], Endereco, Numero, Complemento, Bairro, Cidade, Estado, CEP, CNPJ, [Inscricao Estadual], [Inscricao Municipal], [Inscricao Suframa], Distribuidora, Inativo, [Responsavel Legal], [Codigo do Grupo], [Tipo de Empresa Posto], [Tipo de Empresa Conveniencia], Telefone, Fax, Email, [Email NFe], [IP BD], [Tipo BD], [Nome BD], [Porta BD], [Usuario BD], [Senha BD], [Codigo do Contabilista], [Codigo BD], [Cadastro Centralizado], Matriz, Filiais, [Tipo de Regime Tributario], [IP BD Nuvem], [Entrada Combustivel Sped Contribuicao], [Senha BD Nuvem]")
        sbSQL.Append(" FROM Empresa ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
End Class
