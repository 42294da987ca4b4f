' Reads and writes rows of the MovimentoBico table, one row per company, date, nozzle and
' intervention number, whose eleven columns are mirrored by the properties. Each method builds its
' SQL in the shared sbSQL builder, runs it through gBdFuncoesDiversas on the Azure connection and
' logs any exception with CriaLog instead of throwing it. Inserts and updates take their values
' from the properties. Lookups fill the properties back from the shared reader gDrTabelaAzure
' through Localizar and AtribuiValor. Since sbSQL is shared, the SQL must be built immediately
' before Localizar or the command call that consumes it.
Imports System.Data.SqlClient
Imports BrabeRio.mRnFuncoesDiversas
Imports BrabeRio.cFuncoesDiversas

Public Class cMovimentoBico

    Public Property Empresa() As Int16

    Public Property Data() As DateTime

    Public Property CodigoBico() As Int16

    Public Property NumeroIntervencao() As Int16

    Public Property TipoCombustivel() As String

    Public Property CodigoProduto() As Int16

    Public Property CodigoTanque() As Int16

    Public Property LeituraInicial() As Decimal

    Public Property LeituraFinal() As Decimal

    Public Property Afericao() As Decimal

    Public Property Venda() As Decimal

    ''' <summary>
    ''' The SET list also writes the four key columns from the properties, while the WHERE clause
    ''' uses the parameters, so a row can be moved to a new key by loading it, changing the
    ''' properties and passing the old key here. Returns False when the command fails or an
    ''' exception is caught.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Int16, pData As Date, pCodigoBico As Int16, pNumeroIntervencao As Int16) As Boolean

        Dim wRetorno As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoBico SET ")
            ' The first argument 2 places the column label before the value, so each call adds one
            ' "column = value" pair, and only the first label has no leading comma.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Bico] = ", CodigoBico.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero da Intervencao] = ", NumeroIntervencao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", TipoCombustivel, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Produto] = ", CodigoProduto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Tanque] = ", CodigoTanque.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Leitura Inicial] = ", LeituraInicial.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Leitura Final] = ", LeituraFinal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Afericao = ", Afericao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Venda = ", Venda.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' The key values are appended directly as numbers, and the date goes through
            ' PreparaData in the Azure format, as in the other key filters of this class.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Bico] = " & pCodigoBico.ToString)
            sbSQL.Append(" AND [Numero da Intervencao] = " & pNumeroIntervencao.ToString)
            wRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Alterar")
        Catch EX As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return wRetorno

    End Function

    ''' <summary>
    ''' Deletes at most the one row that matches all four key columns. It returns False when the
    ''' command fails or an exception is caught.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Int16, pData As Date, pCodigoBico As Int16, pNumeroIntervencao As Int16) As Boolean

        Dim wRetorno As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MovimentoBico")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Bico] = " & pCodigoBico.ToString)
            sbSQL.Append(" AND [Numero da Intervencao] = " & pNumeroIntervencao.ToString)
            wRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Excluir")
        Catch EX As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return wRetorno

    End Function

    ''' <summary>
    ''' Inserts a row using only the current property values, so the caller must set every property
    ''' first, key columns included.
    ''' </summary>
    Public Function Incluir() As Boolean

        Dim wRetorno As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MovimentoBico ( Empresa, Data, [Codigo do Bico], [Numero da Intervencao], [Tipo de Combustivel], ")
            sbSQL.Append("[Codigo do Produto], [Codigo do Tanque], [Leitura Inicial], [Leitura Final], Afericao, ")
            sbSQL.Append("Venda ) VALUES ( ")
            ' Here the first argument 1 places the value before the separator. Each value is
            ' followed by ", " except the last, which closes the VALUES list with " )".
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoBico.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, NumeroIntervencao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoProduto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoTanque.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, LeituraInicial.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, LeituraFinal.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Afericao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Venda.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)
            wRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Incluir")
        Catch EX As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return wRetorno

    End Function

    ''' <summary>
    ''' Returns True when a row with this key exists. In that case the row has been copied into the
    ''' properties and the reader is already closed, because Localizar is called with read, assign
    ''' and close all set. The ordering string is empty because the full key matches at most one
    ''' row.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Int16, pData As Date, pCodigoBico As Int16, pNumeroIntervencao As Int16) As Boolean

        Dim wRetorno As Boolean = False
        Dim wCondicao As String = " WHERE Empresa = " & pEmpresa.ToString
        wCondicao = wCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        wCondicao = wCondicao & " AND [Codigo do Bico] = " & pCodigoBico.ToString
        wCondicao = wCondicao & " AND [Numero da Intervencao] = " & pNumeroIntervencao.ToString

        PreparaSbSQL(wCondicao, "")
        wRetorno = Localizar(1, True, True, True)
        Return wRetorno

    End Function
    ''' <summary>
    ''' Fills a DataSet with a table named MovimentoBico from any SQL text. On failure it logs the
    ''' error and returns the DataSet anyway, empty or partly filled, so callers never receive
    ''' Nothing.
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet

        Dim wDS As New DataSet
        Dim wDA As New SqlClient.SqlDataAdapter
        Try
            wDA = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            Call wDA.Fill(wDS, "MovimentoBico")
            Return wDS
        Catch Ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return wDS
        End Try

    End Function

    ''' <summary>
    ''' Sums Venda + Afericao for one company and day. For example, rows with 100 + 20 and 50 + 0
    ''' give 170.
    ''' </summary>
    Public Function VolumeSaida(pEmpresa As Short, pData As Date,
                                pTipoCombustivel As String,
                                pCodigoTanque As Short,
                                pCodigoBico As Short) As Decimal

        ' SUM returns NULL when no row matches, and that case is caught by the IsDBNull test, so
        ' the result stays 0.
        VolumeSaida = 0
        Try
            sbSQL.Clear()
            sbSQL.Append("SELECT SUM(Venda + Afericao) AS Total")
            sbSQL.Append("  FROM MovimentoBico")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            ' The value "**" disables the fuel filter, and any other value, empty text included,
            ' filters on exactly that fuel type.
            If pTipoCombustivel = "**" Then
            Else
                sbSQL.Append(" AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gBdFuncoesDiversas.bdEnumAzure))
            End If
            ' A tank or nozzle code of zero or less adds no filter, so VolumeSaida(e, d, "**", 0,
            ' 0) sums every nozzle for the day.
            If pCodigoTanque > 0 Then
                sbSQL.Append(" AND [Codigo do Tanque] = " & pCodigoTanque.ToString)
            End If
            If pCodigoBico > 0 Then
                sbSQL.Append(" AND [Codigo do Bico] = " & pCodigoBico.ToString)
            End If
            ' Localizar reads the single aggregate row but neither assigns nor closes. The reader
            ' stays open for the Total column and is closed explicitly below.
            If Localizar(1, True, False, False) Then
                If IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure.Item("Total")) = False Then
                    VolumeSaida = gBdFuncoesDiversas.gDrTabelaAzure.Item("Total")
                End If
            End If
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        Catch EX As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":VolumeSaida - Erro desconhecido.", Err.Description, sbSQL.ToString)
            ' The reader is closed here as well, so an exception does not leave it open for the
            ' next query.
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try

    End Function

    ''' <summary>
    ''' Copies the current row of gDrTabelaAzure into the properties. wLocal records which column
    ''' was being read, so the log shows where a conversion failed. For example, xLocal=5 means the
    ''' failure was at Tipo de Combustivel. Properties assigned before the failure keep their new
    ''' values, and those after it keep their old ones.
    ''' </summary>
    Private Sub AtribuiValor()

        Dim wLocal As Int16
        Try
            wLocal = 1
            Empresa = gBdFuncoesDiversas.gDrTabelaAzure.Item("Empresa")

            wLocal = 2
            Data = gBdFuncoesDiversas.gDrTabelaAzure.Item("Data")

            wLocal = 3
            CodigoBico = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Bico")

            wLocal = 4
            NumeroIntervencao = gBdFuncoesDiversas.gDrTabelaAzure.Item("Numero da Intervencao")

            wLocal = 5
            TipoCombustivel = gBdFuncoesDiversas.gDrTabelaAzure.Item("Tipo de Combustivel")

            wLocal = 6
            CodigoProduto = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Produto")

            wLocal = 7
            CodigoTanque = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Tanque")

            wLocal = 8
            LeituraInicial = gBdFuncoesDiversas.gDrTabelaAzure.Item("Leitura Inicial")

            wLocal = 9
            LeituraFinal = gBdFuncoesDiversas.gDrTabelaAzure.Item("Leitura Final")

            wLocal = 10
            Afericao = gBdFuncoesDiversas.gDrTabelaAzure.Item("Afericao")

            wLocal = 11
            Venda = gBdFuncoesDiversas.gDrTabelaAzure.Item("Venda")


        Catch Ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & wLocal)
        End Try

    End Sub

    ''' <summary>
    ''' Runs whatever SQL is currently in sbSQL through LocalizarRegistroAzure. The four flags are
    ''' passed on unchanged.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Int16, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean

        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType().Name & ":Localizar:") Then
            Localizar = True
            ' The properties are filled only when assignment was requested. The extra close call
            ' runs only in that case and only when pFecha is set.
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Rebuilds sbSQL as a SELECT of all eleven columns in the order AtribuiValor reads them. A
    ''' condition is appended after a space, and then an ordering clause after another space. Both
    ''' may be empty, which leaves only trailing spaces.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)

        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Data, [Codigo do Bico], [Numero da Intervencao], [Tipo de Combustivel], [Codigo do Produto], [Codigo do Tanque], [Leitura Inicial], [Leitura Final], Afericao, Venda")
        sbSQL.Append(" FROM MovimentoBico")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub
End Class
