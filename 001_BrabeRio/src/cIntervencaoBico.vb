' Reads and writes rows of the IntervencaoBico table, each keyed by Empresa, Data, Codigo do Bico
' and Numero, by building SQL text in sbSQL and running it through the gBdFuncoesDiversas helpers
' on the Azure connection. Incluir, Alterar and Excluir return the result of ExecutaCmdAzure and
' log any exception through CriaLog, returning False. A lookup first builds a WHERE clause and
' passes it to PreparaSbSQL, which writes the SELECT into sbSQL. Localizar then has
' LocalizarRegistroAzure read a row, and AtribuiValor copies that row's columns from
' gDrTabelaAzure into the properties. Every method clears and refills sbSQL, so the text must be
' built immediately before it is executed.
Option Strict Off
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient

Public Class cIntervencaoBico
    Public Property Empresa As Short
    Public Property Data As Date
    Public Property CodigoBico As Short
    Public Property Numero As Short
    Public Property TipoCombustivel As String
    Public Property Motivo As String
    Public Property NomeInterventor As String
    Public Property CnpjInterventor As String
    Public Property CpfInterventor As String
    Public Property ValorLeituraAntiga As Decimal
    Public Property ValorLeituraNova As Decimal

    ''' <summary>
    ''' The SET list writes every property, key columns included, while the WHERE uses the
    ''' parameters. A row can therefore be moved to a new key by passing the old key and setting the
    ''' new one in the properties. Mode 2 passes the column prefix before the value, whereas Incluir
    ''' uses mode 1 with the value followed by its separator.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pCodigoBico As Short, ByVal pNumero As Short) As Boolean
        Dim xRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE IntervencaoBico SET ")
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Bico] = ", Me.CodigoBico.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Numero = ", Me.Numero.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", Me.TipoCombustivel, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Motivo = ", Me.Motivo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Nome do Interventor] = ", Me.NomeInterventor, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CNPJ do Interventor] = ", Me.CnpjInterventor, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CPF do Interventor] = ", Me.CpfInterventor, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Leitura Antiga] = ", Me.ValorLeituraAntiga.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Leitura Nova] = ", Me.ValorLeituraNova.ToString, gBdFuncoesDiversas.bdEnumAzure)

            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            ' The key date goes through PreparaData, while the SET value above passes
            ' Me.Data.ToString to sqlDataSB, so the two formats come from different helpers.
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Bico] = " & pCodigoBico.ToString)
            sbSQL.Append(" AND Numero = " & pNumero.ToString)

            ' The return value is whatever ExecutaCmdAzure reports. The code does not check how
            ' many rows were updated.
            xRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            ' xRetorno is still False here. The log records the SQL text built up to the point of
            ' failure.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return xRetorno
    End Function
    ''' <summary>
    ''' Deletes every row that matches all four key parts. With a full key, that is at most the one
    ''' row the key identifies.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pCodigoBico As Short, ByVal pNumero As Short) As Boolean
        Dim xRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM IntervencaoBico")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Bico] = " & pCodigoBico.ToString)
            sbSQL.Append(" AND Numero = " & pNumero.ToString)

            xRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return xRetorno
    End Function
    ''' <summary>
    ''' Takes every value from the properties, so they must be filled before the call. The last
    ''' sqlValorSB call closes the VALUES list with " )" instead of a comma.
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim xRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO IntervencaoBico ( Empresa, Data, [Codigo do Bico], Numero, [Tipo de Combustivel], ")
            sbSQL.Append("Motivo, [Nome do Interventor], [CNPJ do Interventor], [CPF do Interventor], [Valor Leitura Antiga], ")
            sbSQL.Append("[Valor Leitura Nova] ) VALUES ( ")
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoBico.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Numero.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Motivo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.NomeInterventor, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CnpjInterventor, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CpfInterventor, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorLeituraAntiga.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorLeituraNova.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            xRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return xRetorno
    End Function
    ''' <summary>
    ''' For example, Empresa 1, bico 3 and Numero 2 give " WHERE Empresa = 1 AND Data =
    ''' &lt;PreparaData output&gt; AND [Codigo do Bico] = 3 AND Numero = 2". Localizar(1, True,
    ''' True, True) asks for one record, reads it, copies it into the properties and closes the
    ''' reader.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pCodigoBico As Short, ByVal pNumero As Short) As Boolean
        Dim xRetorno As Boolean = False
        Dim xCondicao As String

        xCondicao = " WHERE Empresa = " & pEmpresa.ToString
        xCondicao = xCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        xCondicao = xCondicao & " AND [Codigo do Bico] = " & pCodigoBico.ToString
        xCondicao = xCondicao & " AND Numero = " & pNumero.ToString

        PreparaSbSQL(xCondicao)
        xRetorno = Localizar(1, True, True, True)
        Return xRetorno
    End Function
    ''' <summary>
    ''' Numero is left out of the filter, so several rows can match. No ORDER BY is passed, so this
    ''' query does not fix which matching row fills the properties.
    ''' </summary>
    Public Function LocalizarDataBico(ByVal pEmpresa As Short, ByVal pData As Date, ByVal pCodigoBico As Short) As Boolean
        Dim xRetorno As Boolean = False
        Dim xCondicao As String

        xCondicao = " WHERE Empresa = " & pEmpresa.ToString
        xCondicao = xCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        xCondicao = xCondicao & " AND [Codigo do Bico] = " & pCodigoBico.ToString

        PreparaSbSQL(xCondicao)
        xRetorno = Localizar(1, True, True, True)
        Return xRetorno
    End Function
    ''' <summary>
    ''' Runs any query the caller supplies and names the filled table IntervencaoBico. On error it
    ''' returns the same DataSet, empty or partly filled, so callers cannot tell a failure from an
    ''' empty result by the return value alone.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim xDs As New DataSet
        Dim xDa As New SqlDataAdapter

        Try
            xDa = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            xDa.Fill(xDs, "IntervencaoBico")

            Return xDs
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return xDs
        End Try
    End Function

    ''' <summary>
    ''' Copies the current row of gDrTabelaAzure into the properties. Option Strict Off lets each
    ''' column convert implicitly to the property's type. If a conversion fails, the earlier
    ''' properties keep their new values and the later ones keep their old values.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim i As Short

        Try
            i = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure.Item("Empresa")

            i = 2
            Me.Data = gBdFuncoesDiversas.gDrTabelaAzure.Item("Data")

            i = 3
            Me.CodigoBico = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Bico")

            i = 4
            Me.Numero = gBdFuncoesDiversas.gDrTabelaAzure.Item("Numero")

            i = 5
            Me.TipoCombustivel = gBdFuncoesDiversas.gDrTabelaAzure.Item("Tipo de Combustivel")

            i = 6
            Me.Motivo = gBdFuncoesDiversas.gDrTabelaAzure.Item("Motivo")

            i = 7
            Me.NomeInterventor = gBdFuncoesDiversas.gDrTabelaAzure.Item("Nome do Interventor")

            i = 8
            Me.CnpjInterventor = gBdFuncoesDiversas.gDrTabelaAzure.Item("CNPJ do Interventor")

            i = 9
            Me.CpfInterventor = gBdFuncoesDiversas.gDrTabelaAzure.Item("CPF do Interventor")

            i = 10
            Me.ValorLeituraAntiga = gBdFuncoesDiversas.gDrTabelaAzure.Item("Valor Leitura Antiga")

            i = 11
            Me.ValorLeituraNova = gBdFuncoesDiversas.gDrTabelaAzure.Item("Valor Leitura Nova")

        Catch ex As Exception
            ' The log records i, a step number from 1 to 11, which identifies the column whose
            ' read or conversion failed.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & i)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True whenever the helper finds a record, even if copying the row later fails. When
    ''' nothing is found, this method neither copies values nor closes the reader.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Dim xRetorno As Boolean = False

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            xRetorno = True

            If pAtribuiValor Then
                AtribuiValor()
                ' The reader is closed only after AtribuiValor has read gDrTabelaAzure. Closing it
                ' first would leave no current row to copy from.
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If

        Return xRetorno
    End Function
    ''' <summary>
    ''' The column list uses the same names that AtribuiValor reads. The spaces keep the condition
    ''' and the order clause apart, and an empty pTipoOrdem leaves only a trailing space. An example
    ''' result is "SELECT ... FROM IntervencaoBico  WHERE Empresa = 1 ... ".
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, Optional ByVal pTipoOrdem As String = "")
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Data, [Codigo do Bico], Numero, [Tipo de Combustivel], Motivo, [Nome do Interventor], [CNPJ do Interventor], [CPF do Interventor], [Valor Leitura Antiga], [Valor Leitura Nova]")
        sbSQL.Append(" FROM IntervencaoBico")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

End Class
