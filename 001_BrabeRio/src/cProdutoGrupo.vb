' Reads and writes rows of the ProdutoGrupo table, one row per company and code, holding a name
' plus CST, CFOP, PIS and COFINS codes and rates. Every method builds its SQL in the shared sbSQL
' builder and clears it first, so any SQL built earlier is lost. The lookup methods pass a WHERE
' clause to PreparaSbSQL and then call Localizar, which can copy the first row into the properties
' through AtribuiValor. Incluir and Alterar write the current property values back. Errors are
' caught and logged with the SQL text, and the method then returns False or an empty result.
Imports System.Data.SqlClient
Imports BrabeRio.mRnFuncoesDiversas


Public Class cProdutoGrupo

    ''' <summary>
    ''' These properties hold one row: AtribuiValor fills them after a lookup, and Incluir and
    ''' Alterar write them out.
    ''' </summary>
    Public Property Empresa As Short
    Public Property Codigo As Short
    Public Property Nome As String
    Public Property CstEntrada As String
    Public Property CfopEntrada As String
    Public Property CstSaida As String
    Public Property CfopSaida As String
    Public Property CstCofinsEntrada As String
    Public Property CstPisEntrada As String
    Public Property CstCofinsSaida As String
    Public Property CstPisSaida As String
    Public Property AliquotaCofins As Decimal
    Public Property AliquotaPis As Decimal

    ''' <summary>
    ''' Finds the row by pEmpresa and pCodigo but writes Empresa and Codigo from the properties, so
    ''' one call can also change the row's key.
    ''' </summary>
    Public Function Alterar(pEmpresa As Short,
                            pCodigo As Short) As Boolean
        Dim xResultado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE ProdutoGrupo SET ")
            ' Mode 2 passes the column prefix first and the value second, the reverse of Incluir's
            ' mode 1 calls.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Codigo = ", Codigo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CST de Entrada] = ", CstEntrada, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CFOP de Entrada] = ", CfopEntrada, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CST de Saida] = ", CstSaida, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CFOP de Saida] = ", CfopSaida, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Cst Cofins Entrada] = ", CstCofinsEntrada, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Cst Pis Entrada] = ", CstPisEntrada, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Cst Cofins Saida] = ", CstCofinsSaida, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Cst Pis Saida] = ", CstPisSaida, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Aliquota Cofins] = ", AliquotaCofins.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Aliquota Pis] = ", AliquotaPis.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & CInt(pEmpresa))
            sbSQL.Append(" AND Codigo = " & CInt(pCodigo))
            ' Returns whatever ExecutaCmdAzure reports; when an exception is thrown it is logged
            ' and the result stays False.
            xResultado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try
        Return xResultado
    End Function

    ''' <summary>
    ''' Deletes the row with this key and leaves the properties unchanged.
    ''' </summary>
    Public Function Excluir(pEmpresa As Short,
                            pCodigo As Short) As Boolean
        Dim xResultado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM ProdutoGrupo")
            sbSQL.Append(" WHERE Empresa = " & CInt(pEmpresa))
            sbSQL.Append(" AND Codigo = " & CInt(pCodigo))
            xResultado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
        Return xResultado
    End Function

    ''' <summary>
    ''' Passes False for pAtribuiValor, so a match returns True without overwriting the properties
    ''' already loaded.
    ''' </summary>
    Public Function ExisteCodigo(pEmpresa As Short,
                                 pCodigo As Integer) As Boolean
        Dim xResultado As Boolean = False
        Dim xCondicao As String
        'Verifica se existe o mesmo codigo
        xCondicao = " WHERE Empresa = " & CInt(pEmpresa)
        xCondicao &= " AND Codigo = " & pCodigo
        PreparaSbSQL(xCondicao)
        xResultado = Localizar(1, True, False)
        Return xResultado
    End Function

    ''' <summary>
    ''' Each value call must follow the order of the column list; each one adds the value and then
    ''' its separator.
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim xResultado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO ProdutoGrupo ( Empresa, Codigo, Nome, [CST de Entrada], [CFOP de Entrada], ")
            sbSQL.Append("[CST de Saida], [CFOP de Saida], [CST COFINS Entrada], [CST PIS Entrada], ")
            sbSQL.Append("[CST COFINS Saida], [CST PIS Saida], [Aliquota COFINS], [Aliquota PIS] ) VALUES ( ")
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CstEntrada, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CfopEntrada, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CstSaida, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CfopSaida, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CstCofinsEntrada, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CstPisEntrada, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CstCofinsSaida, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CstPisSaida, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, AliquotaCofins.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value ends the statement with " )" in place of the ", " used by the values
            ' before it.
            gBdFuncoesDiversas.sqlValorSB(1, AliquotaPis.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)
            xResultado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try
        Return xResultado
    End Function

    ''' <summary>
    ''' On a match, the first row's values are loaded into the properties through Localizar and
    ''' AtribuiValor.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Short, pCodigo As Short) As Boolean
        Dim xResultado As Boolean = False
        Dim xCondicao As String
        xCondicao = " WHERE Empresa = " & CInt(pEmpresa)
        xCondicao &= " AND Codigo = " & CInt(pCodigo)
        PreparaSbSQL(xCondicao)
        xResultado = Localizar(1, True)
        Return xResultado
    End Function

    Public Function LocalizarNome(pEmpresa As Short, pNome As String) As Boolean
        Dim xResultado As Boolean = False
        Dim xCondicao As String
        xCondicao = " WHERE Empresa = " & CInt(pEmpresa)
        ' The name is passed through PreparaTexto before it is joined into the condition, in place
        ' of plain concatenation.
        xCondicao &= " AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure)
        PreparaSbSQL(xCondicao)
        xResultado = Localizar(1, True)
        Return xResultado
    End Function

    ''' <summary>
    ''' Because the rows are sorted by Codigo descending, the row loaded is the company's highest
    ''' code, for example 9 out of 3, 7 and 9.
    ''' </summary>
    Public Function LocalizarUltimo(pEmpresa As Short) As Boolean
        Dim xResultado As Boolean = False
        Dim xCondicao As String
        xCondicao = " WHERE Empresa = " & CInt(pEmpresa)
        PreparaSbSQL(xCondicao, "ORDER BY Codigo DESC")
        xResultado = Localizar(1, True)
        Return xResultado
    End Function

    ''' <summary>
    ''' Fills a DataTable named ProdutoGrupo from any SQL the caller gives; on error the DataSet
    ''' comes back with no table filled.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim xDs As New DataSet
        Try
            'Define fonte de dados
            Dim xDr As New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            'Abre a tabela
            xDr.Fill(xDs, "ProdutoGrupo")
            Return xDs
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            Return xDs
        End Try
    End Function

    ''' <summary>
    ''' The result is one more than the highest code: codes 3 and 7 give 8, and a company with no
    ''' rows gives 1.
    ''' </summary>
    Public Function ProximoCodigo(pEmpresa As Short) As Short
        Dim xCodigo As Short = 1

        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo")
        sbSQL.Append(" FROM ProdutoGrupo")
        sbSQL.Append(" WHERE Empresa = ")
        sbSQL.Append(pEmpresa.ToString)
        sbSQL.Append(" ORDER BY Codigo DESC")

        ' All the flags are False so that this method can call Read on the shared reader itself;
        ' the first row read holds the largest Codigo.
        If Localizar(1, False, False, False) Then
            If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                xCodigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo") + 1
            End If
        End If
        ' The reader is closed here whatever the lookup returned, since Localizar was told not to
        ' close it.
        gBdFuncoesDiversas.gDrTabelaAzure.Close()

        Return xCodigo
    End Function

    ''' <summary>
    ''' Reads the current row of the shared gDrTabelaAzure reader, so a row must already be
    ''' positioned there.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xCampo As Short
        Try
            ' xCampo records how far the copy got, so the log can show the failed column: a
            ' failure on "Nome" logs xLocal=3.
            xCampo = 1
            Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            xCampo = 2
            Codigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo")
            xCampo = 3
            Nome = gBdFuncoesDiversas.gDrTabelaAzure("Nome")
            xCampo = 4
            CstEntrada = gBdFuncoesDiversas.gDrTabelaAzure("CST de Entrada")
            xCampo = 5
            CfopEntrada = gBdFuncoesDiversas.gDrTabelaAzure("CFOP de Entrada")
            xCampo = 6
            CstSaida = gBdFuncoesDiversas.gDrTabelaAzure("CST de Saida")
            xCampo = 7
            CfopSaida = gBdFuncoesDiversas.gDrTabelaAzure("CFOP de Saida")
            xCampo = 8
            CstCofinsEntrada = gBdFuncoesDiversas.gDrTabelaAzure("CST COFINS Entrada")
            xCampo = 9
            CstPisEntrada = gBdFuncoesDiversas.gDrTabelaAzure("CST PIS Entrada")
            xCampo = 10
            CstCofinsSaida = gBdFuncoesDiversas.gDrTabelaAzure("CST COFINS Saida")
            xCampo = 11
            CstPisSaida = gBdFuncoesDiversas.gDrTabelaAzure("CST PIS Saida")
            xCampo = 12
            AliquotaCofins = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota COFINS")
            xCampo = 13
            AliquotaPis = gBdFuncoesDiversas.gDrTabelaAzure("Aliquota PIS")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & CInt(xCampo))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when LocalizarRegistroAzure finds a row; the properties are set and the reader
    ''' closed only when pAtribuiValor is True.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short,
                               pLeRegistro As Boolean,
                               Optional pAtribuiValor As Boolean = True,
                               Optional pFecha As Boolean = True) As Boolean
        Dim xResultado As Boolean = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            xResultado = True
            If pAtribuiValor Then
                AtribuiValor()
                ' Closes here only when pFecha is also True; otherwise the caller must close the
                ' reader.
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
        Return xResultado
    End Function

    ''' <summary>
    ''' Uses the same column names that AtribuiValor reads, so a column added to one must also be
    ''' added to the other.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String,
                             Optional pTipoOrdem As String = "")

        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Codigo, Nome, [CST de Entrada], [CFOP de Entrada], ")
        sbSQL.Append("[CST de Saida], [CFOP de Saida], [CST COFINS Entrada], [CST PIS Entrada], ")
        sbSQL.Append("[CST COFINS Saida], [CST PIS Saida], [Aliquota COFINS], [Aliquota PIS] ")
        sbSQL.Append("FROM ProdutoGrupo")
        sbSQL.Append(" ")
        ' The condition and the order clause are joined with single spaces, so callers can pass
        ' them without leading spaces; an empty order clause only leaves a trailing space.
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
