' Maps rows of the ConfiguracaoDiversa table, keyed by company and name, onto the public
' properties and back. Insert, update and delete build SQL text in the shared sbSQL builder
' through the gBdFuncoesDiversas helpers and run it with ExecutaCmdAzure. Lookups build a SELECT
' in sbSQL with PreparaSbSQL, then Localizar calls LocalizarRegistroAzure and AtribuiValor copies
' the current row of gDrTabelaAzure into the properties. Because sbSQL is shared, each method
' clears it first, and its text must be used before another call rebuilds it. Failures are logged
' with CriaLog and the method returns False.
Imports System.Data.SqlClient

Public Class cConfiguracaoDiversa

    Public Property Empresa() As Short
    Public Property Nome() As String
    Public Property CampoUtilizado() As String
    Public Property Data() As Date
    Public Property Hora() As Date
    Public Property Codigo() As Integer
    Public Property Valor() As Decimal
    Public Property Verdadeiro() As Boolean
    Public Property Texto() As String

    ''' <summary>
    ''' Altera um conteudo na tabela
    ''' </summary>
    ''' <returns>True=Acertou ou False=Nao acertou</returns>

    Public Function Alterar(ByVal pEmpresa As Short, ByVal pNome As String) As Boolean
        ' The result stays False unless the ExecutaCmdAzure result is reached and returned; an
        ' exception while building the text is logged and leaves False.
        Alterar = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE ConfiguracaoDiversa SET ")
            ' In these mode-2 calls the column text comes before the value, while Incluir's mode-1
            ' calls pass the value before a trailing separator. The SET list also writes Empresa
            ' and Nome from the properties, so the key can change: Alterar(1, "A") with Nome = "B"
            ' turns row A into B.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Campo Utilizado] = ", CampoUtilizado, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Hora = ", Hora.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Codigo = ", Codigo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Valor = ", Valor.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", Verdadeiro = ", Verdadeiro.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Texto = ", Texto, gBdFuncoesDiversas.bdEnumAzure)
            ' The row is found by the parameters, the old key, not by the properties that were
            ' just written into SET.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append("   AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure))
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Exclui um conteudo na tabela
    ''' </summary>
    ''' <returns>True=Acertou ou False=Nao acertou</returns>

    Public Function Excluir(ByVal pEmpresa As Short, ByVal pNome As String) As Boolean
        ' Only the key parameters matter here; the properties are neither read nor changed.
        Excluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM ConfiguracaoDiversa")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append("   AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure))
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Inclui um conteudo na tabela
    ''' </summary>
    ''' <returns>True=Acertou ou False=Nao acertou</returns>

    Public Function Incluir() As Boolean
        Incluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO ConfiguracaoDiversa ( Empresa, Nome, [Campo Utilizado], Data, Hora, Codigo, ")
            sbSQL.Append("Valor, Verdadeiro, Texto ) VALUES ( ")
            ' Values come from the properties in the same order as the column list above, each
            ' followed by ", " except the last.
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CampoUtilizado, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Hora.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Valor.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Verdadeiro, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value closes the VALUES list with " )" instead of a separator.
            gBdFuncoesDiversas.sqlTextoSB(1, Texto, " )", gBdFuncoesDiversas.bdEnumAzure)
            Return gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Localiza um elemento na tabela através do Codigo Unico.
    ''' </summary>
    ''' <returns>True = encontrado ou False = nao encontrado</returns>
    Public Function LocalizarCodigo(ByVal pEmpresa As Short, ByVal pNome As String) As Boolean
        LocalizarCodigo = False

        Dim cmdSQL As String
        cmdSQL = " WHERE Empresa = " & pEmpresa.ToString
        cmdSQL &= "   AND Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure)

        ' The empty order argument leaves no ORDER BY. Localizar(1, True, True, True) reads one
        ' record, copies it into the properties and closes the reader.
        PreparaSbSQL(cmdSQL, "")
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    Public Function MontaDS(ByVal pSQL As String) As DataSet

        Dim ds As New DataSet
        Dim da As New SqlDataAdapter

        Try

            ' On failure the DataSet is returned as Fill left it, so callers may receive no table
            ' at all.
            da = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            da.Fill(ds, "ConfiguracaoDiversa")
            MontaDS = ds

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = ds
        End Try

    End Function

#Region "Funcoes e Rotinas genericas para rotinas internas"

    Private Sub AtribuiValor()
        ' xLocal records which column was being read, so a log entry like xLocal=7 points to
        ' Valor. Properties after the failing column keep their earlier values.
        Dim xLocal As Int16

        Try

            xLocal = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure.Item("Empresa")

            xLocal = 2
            Me.Nome = gBdFuncoesDiversas.gDrTabelaAzure.Item("Nome")

            xLocal = 3
            Me.CampoUtilizado = gBdFuncoesDiversas.gDrTabelaAzure.Item("Campo Utilizado")

            xLocal = 4
            ' A null Data becomes "00:00:00", which converts implicitly to midnight on the minimum
            ' Date value.
            If IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure.Item("Data")) Then
                Me.Data = "00:00:00"
            Else
                Me.Data = gBdFuncoesDiversas.gDrTabelaAzure.Item("Data")
            End If

            xLocal = 5
            ' Hora gets the same null handling as Data.
            If IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure.Item("Hora")) Then
                Me.Hora = "00:00:00"
            Else
                Me.Hora = gBdFuncoesDiversas.gDrTabelaAzure.Item("Hora")
            End If

            xLocal = 6
            Me.Codigo = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo")

            xLocal = 7
            Me.Valor = gBdFuncoesDiversas.gDrTabelaAzure.Item("Valor")

            xLocal = 8
            Me.Verdadeiro = gBdFuncoesDiversas.gDrTabelaAzure.Item("Verdadeiro")

            xLocal = 9
            Me.Texto = gBdFuncoesDiversas.gDrTabelaAzure.Item("Texto")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    Private Function Localizar(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean

        Localizar = False

        ' No SQL is passed here, so the SELECT prepared by PreparaSbSQL must already be in sbSQL
        ' when this is called.
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType().Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                AtribuiValor()
                ' The reader is closed here only after the values were copied. When pAtribuiValor
                ' is False, this method leaves the reader as LocalizarRegistroAzure left it.
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' pCondicao must carry its own WHERE keyword. For example, LocalizarCodigo(1, "X") yields the
    ''' SELECT followed by " WHERE Empresa = 1   AND Nome = " and the prepared text, then a trailing
    ''' space for the empty order.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Nome, [Campo Utilizado], Data, Hora, Codigo, Valor, Verdadeiro, Texto")
        sbSQL.Append(" FROM ConfiguracaoDiversa")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

        Exit Sub
    End Sub

#End Region

End Class
