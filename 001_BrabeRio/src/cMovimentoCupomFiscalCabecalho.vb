Imports System.Data.SqlClient

''' <summary>
''' Maps one header row of the MovimentoCupomFiscalCabecalho table to properties and builds the SQL
''' that reads and writes it. Each keyed method identifies the row by Empresa, Codigo da ECF, Numero
''' do Cupom and Data, taken from its parameters rather than from the properties. All SQL text is
''' built in the shared sbSQL builder, so each method clears it first, and the text is still there
''' for the error log if execution fails.
''' </summary>
Public Class cMovimentoCupomFiscalCabecalho
#Region "Atributos"
    ''' <summary>
    ''' Table name spliced into every statement and also used as the DataSet table name in MontaDS.
    ''' </summary>
    Private Const mNomeTabela As String = "MovimentoCupomFiscalCabecalho"

    Public Property Empresa As Short
    Public Property CodigoECF As Short
    Public Property NumeroCupom As Integer
    ''' <summary>
    ''' Data is part of the row key used in every WHERE clause; DataCupom is a separate column that
    ''' is only written and read alongside it.
    ''' </summary>
    Public Property Data As Date
    Public Property DataCupom As Date
    ''' <summary>
    ''' Only the time part is meant here: Alterar and Incluir write it through sqlHoraSB, while the
    ''' two date columns go through sqlDataSB.
    ''' </summary>
    Public Property Hora As Date
    Public Property Periodo As String
    Public Property TipoMovimento As String
    Public Property CodigoCliente As Integer
    Public Property CodigoConveniado As Integer
    Public Property FormaPagamento As Short
    Public Property ValorRecebido As Decimal
    Public Property NumeroCheque As String
    Public Property CupomCancelado As Boolean
    Public Property CodigoUsuario As Short
    Public Property ValorDesconto As Decimal
    Public Property Nome As String
    Public Property CpfCnpj As String
#End Region

#Region "Metodos Acesso BD"
    ''' <summary>
    ''' Overwrites every column, key columns included, with the current property values, finding the
    ''' row by the parameters. Because SET uses the properties and WHERE uses the parameters,
    ''' changing a key property moves the row to the new key. Returns False when the command fails
    ''' or an exception is raised; the exception is logged with the SQL built so far.
    ''' </summary>
    Public Function Alterar(pEmpresa As Short, pCodigoECF As Short, pNumeroCupom As Int32, pData As Date) As Boolean
        Dim bRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE " & mNomeTabela & " SET ")
            ' In these SET fragments the column text comes before the value, and only the first
            ' fragment lacks the leading comma, so reordering the lines means moving that comma as
            ' well.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo da ECF] = ", Me.CodigoECF.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Cupom] = ", Me.NumeroCupom.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data do Cupom] = ", Me.DataCupom.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlHoraSB(2, ", Hora = ", Me.Hora.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Periodo = ", Me.Periodo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo do Movimento] = ", Me.TipoMovimento, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Cliente] = ", Me.CodigoCliente.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Conveniado] = ", Me.CodigoConveniado.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Forma de Pagamento] = ", Me.FormaPagamento.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor Recebido] = ", Me.ValorRecebido.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Numero do Cheque] = ", Me.NumeroCheque, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Cupom Cancelado] = ", Me.CupomCancelado.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Usuario] = ", Me.CodigoUsuario.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor do Desconto] = ", Me.ValorDesconto.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Me.Nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [CPF CNPJ] = ", Me.CpfCnpj, gBdFuncoesDiversas.bdEnumAzure)

            ' Key values are appended as plain numbers; for example pEmpresa 3, pCodigoECF 2 and
            ' pNumeroCupom 1045 give " WHERE Empresa = 3 AND [Codigo da ECF] = 2 AND [Numero do
            ' Cupom] = 1045 AND Data = " followed by the PreparaData text for pData.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF)
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Alterar")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try

        Alterar = bRetorno
    End Function

    ''' <summary>
    ''' Changes only the Valor Recebido column of the keyed row, using the parameter, and leaves the
    ''' object's properties and the other columns untouched. The key conditions come in a different
    ''' order than in the other methods but cover the same four columns.
    ''' </summary>
    Public Function AlterarValorRecebido(pEmpresa As Short, pCodigoEcf As Short, pData As Date, pNumeroCupom As Integer, pValorRecebido As Decimal) As Boolean
        Dim bRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE " & mNomeTabela & " SET ")
            gBdFuncoesDiversas.sqlValorSB(2, "[Valor Recebido] = ", pValorRecebido.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Codigo da Ecf] = " & pCodigoEcf.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom.ToString)
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":AlterarValorRecebido")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":AlterarValorRecebido - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return bRetorno
    End Function

    ''' <summary>
    ''' Marks the cupom as cancelled by setting only Cupom Cancelado to true, so the row stays in
    ''' the table, unlike with Excluir. The properties are not updated, so CupomCancelado on this
    ''' object can differ from the database until the row is read again.
    ''' </summary>
    Public Function Cancelar(pEmpresa As Short, pCodigoECF As Short, pNumeroCupom As Int32, pData As Date) As Boolean
        Dim bRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE " & mNomeTabela & " SET ")
            gBdFuncoesDiversas.sqlBoleanoSB(2, "[Cupom Cancelado] = ", "True", gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF)
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Cancelar")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Cancelar - Erro", Err.Description, sbSQL.ToString)
        End Try

        Cancelar = bRetorno
    End Function

    ''' <summary>
    ''' Deletes the keyed row outright; the result is whatever ExecutaCmdAzure reports, or False
    ''' after a logged exception.
    ''' </summary>
    Public Function Excluir(pEmpresa As Short, pCodigoECF As Short, pNumeroCupom As Int32, pData As Date) As Boolean
        Dim bRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM " & mNomeTabela)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa)
            sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF)
            sbSQL.Append(" AND [Numero do Cupom] = " & pNumeroCupom)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Excluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try

        Excluir = bRetorno
    End Function

    ''' <summary>
    ''' Inserts a new row from the current properties, so every property, including the four key
    ''' columns, must be set before the call.
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim bRetorno As Boolean = False

        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO " & mNomeTabela & " ( Empresa, [Codigo da ECF], [Numero do Cupom], Data, [Data do Cupom], ")
            sbSQL.Append("Hora, Periodo, [Tipo do Movimento], [Codigo do Cliente], [Codigo do Conveniado], ")
            sbSQL.Append("[Forma de Pagamento], [Valor Recebido], [Numero do Cheque], [Cupom Cancelado], [Codigo do Usuario], ")
            sbSQL.Append("[Valor do Desconto], Nome, [CPF CNPJ] ) VALUES ( ")

            ' In the VALUES list the value comes before the separator, the reverse of the SET
            ' fragments in Alterar. Each call appends ", " and the last one closes the list with "
            ' )", so the values must stay in exactly the same order as the column list above.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoECF.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroCupom.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.DataCupom.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlHoraSB(1, Me.Hora.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Periodo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoMovimento, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoCliente.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoConveniado.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.FormaPagamento.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorRecebido.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.NumeroCheque, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.CupomCancelado.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoUsuario, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.ValorDesconto.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CpfCnpj, " )", gBdFuncoesDiversas.bdEnumAzure)
            bRetorno = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType().Name & ":Incluir")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try

        Incluir = bRetorno
    End Function

    ''' <summary>
    ''' Reads the keyed row and, when it is found, copies its columns into the properties and closes
    ''' the reader. Returns False without touching the properties when no row matches. No ordering
    ''' text is passed to PreparaSbSQL.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Short, pCodigoECF As Short, pNumeroCupom As Int32, pData As Date) As Boolean
        Dim bRetorno As Boolean = False
        Dim sWHERE As String = ""

        sWHERE = " WHERE Empresa = " & pEmpresa
        sWHERE += " AND [Codigo da ECF] = " & pCodigoECF
        sWHERE += " AND [Numero do Cupom] = " & pNumeroCupom
        sWHERE += " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        PreparaSbSQL(sWHERE, "")
        bRetorno = Localizar(1, True, True, True)

        Return bRetorno
    End Function

    ''' <summary>
    ''' Runs whatever SELECT is passed in against gConnAzure and returns the result as a DataSet
    ''' whose table is named after mNomeTabela. On failure the error is logged with the SQL and the
    ''' DataSet is still returned, so callers get an empty or partly filled set instead of Nothing.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim mDsLocal As New DataSet

        Try
            Dim da As New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            da.Fill(mDsLocal, mNomeTabela)
            MontaDS = mDsLocal

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":MontaDS - Erro", Err.Description, pSQL)
            MontaDS = mDsLocal
        End Try
    End Function

#End Region

#Region "Metodos Acesso BD Azure"
    ''' <summary>
    ''' Copies the current row of gDrTabelaAzure into the properties, relying on implicit conversion
    ''' of each column value to the property's type. xLocal records which step was running, so the
    ''' log names the failing column by a number from 1 to 18. Properties before that step already
    ''' hold the new row's values, and the rest keep their old ones.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Int16

        Try
            xLocal = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")
            xLocal = 2
            Me.CodigoECF = gBdFuncoesDiversas.gDrTabelaAzure("Codigo da ECF")
            xLocal = 3
            Me.NumeroCupom = gBdFuncoesDiversas.gDrTabelaAzure("Numero do Cupom")
            xLocal = 4
            Me.Data = gBdFuncoesDiversas.gDrTabelaAzure("Data")
            xLocal = 5
            Me.DataCupom = gBdFuncoesDiversas.gDrTabelaAzure("Data do Cupom")
            xLocal = 6
            Me.Hora = gBdFuncoesDiversas.gDrTabelaAzure("Hora")
            xLocal = 7
            Me.Periodo = gBdFuncoesDiversas.gDrTabelaAzure("Periodo")
            xLocal = 8
            Me.TipoMovimento = gBdFuncoesDiversas.gDrTabelaAzure("Tipo do Movimento")
            xLocal = 9
            Me.CodigoCliente = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Cliente")
            xLocal = 10
            Me.CodigoConveniado = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Conveniado")
            xLocal = 11
            Me.FormaPagamento = gBdFuncoesDiversas.gDrTabelaAzure("Forma de Pagamento")
            xLocal = 12
            Me.ValorRecebido = gBdFuncoesDiversas.gDrTabelaAzure("Valor Recebido")
            xLocal = 13
            Me.NumeroCheque = gBdFuncoesDiversas.gDrTabelaAzure("Numero do Cheque")
            xLocal = 14
            Me.CupomCancelado = gBdFuncoesDiversas.gDrTabelaAzure("Cupom Cancelado")
            xLocal = 15
            Me.CodigoUsuario = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Usuario")
            xLocal = 16
            Me.ValorDesconto = gBdFuncoesDiversas.gDrTabelaAzure("Valor do Desconto")
            xLocal = 17
            Me.Nome = gBdFuncoesDiversas.gDrTabelaAzure("Nome")
            xLocal = 18
            Me.CpfCnpj = gBdFuncoesDiversas.gDrTabelaAzure("CPF CNPJ")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType().Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the search to LocalizarRegistroAzure using the SQL left in sbSQL, so PreparaSbSQL
    ''' must run just before. When a row is found and pAtribuiValor is set, the values are copied
    ''' before the reader is closed, because AtribuiValor reads from the open reader. With
    ''' pAtribuiValor false, this method never closes the reader, even if pFecha is true.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Int16, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Dim bRetorno As Boolean = False

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType().Name & ":Localizar:") Then
            bRetorno = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If

        Return bRetorno
    End Function

    ''' <summary>
    ''' Builds the SELECT into sbSQL with the same 18 columns that AtribuiValor reads, then adds the
    ''' condition and the order text unchanged, each preceded by a space. For example, the condition
    ''' " WHERE Empresa = 3" with an empty order gives "... FROM MovimentoCupomFiscalCabecalho
    ''' WHERE Empresa = 3 ", and the extra spaces do no harm.
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, [Codigo da ECF], [Numero do Cupom], Data, [Data do Cupom], Hora, Periodo, ")
        sbSQL.Append("[Tipo do Movimento], [Codigo do Cliente], [Codigo do Conveniado], [Forma de Pagamento], ")
        sbSQL.Append("[Valor Recebido], [Numero do Cheque], [Cupom Cancelado], [Codigo do Usuario], ")
        sbSQL.Append("[Valor do Desconto], Nome, [CPF CNPJ] ")
        sbSQL.Append("FROM " & mNomeTabela)
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
