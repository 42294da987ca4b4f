' Maps one MedicaoCombustivel row, keyed by company, date and tank code, to this object's five
' properties, and writes rows back with UPDATE, DELETE and INSERT statements built as text. Every
' method clears the sbSQL builder, assembles its statement there and runs it through
' gBdFuncoesDiversas on the Azure connection. Failures are caught, written with CriaLog and
' reported as False, zero or an unfilled DataSet. Reads go through PreparaSbSQL, then Localizar,
' which asks LocalizarRegistroAzure for the row and can copy it into the properties through
' AtribuiValor from the gDrTabelaAzure reader. EstoqueInicioDia follows the same path but reads an
' aggregate and closes the reader itself.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data.OleDb
Public Class cMedicaoCombustivel
    ''' <summary>
    ''' Empresa, Data and CodigoTanque hold the key columns. Incluir and Alterar write them from
    ''' these properties, while Alterar, Excluir and LocalizarCodigo match rows by their parameters
    ''' instead.
    ''' </summary>
    Public Property Empresa As Short

    Public Property Data As Date

    Public Property CodigoTanque As Short

    Public Property TipoCombustivel As String

    Public Property Quantidade As Decimal

    ''' <summary>
    ''' Altera no BD a medição definida pelos parâmetros pEmpresa, pData e pCodigoTanque
    ''' </summary>
    Public Function Alterar(pEmpresa As Short, pData As Date, pCodigoTanque As Short) As Boolean
        ' Stays False if any step throws; otherwise it carries whatever ExecutaCmdAzure returns.
        Dim xRegAfetado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE MedicaoCombustivel SET ")
            ' The SET list writes all five columns from the properties while the WHERE uses the
            ' parameters, so a row can be rekeyed. For example, after LocalizarCodigo(1, d, 3),
            ' setting CodigoTanque = 4 and calling Alterar(1, d, 3) moves that measurement to tank
            ' 4. In this mode each helper gets the "column = " prefix first and then the value.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Tanque] = ", CodigoTanque.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", TipoCombustivel, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Quantidade = ", Quantidade.ToString, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            ' PreparaData formats the date key for the Azure dialect, and Excluir, LocalizarCodigo
            ' and EstoqueInicioDia build their date condition the same way.
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados)))
            sbSQL.Append(" AND [Codigo do Tanque] = " & pCodigoTanque.ToString)
            xRegAfetado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            ' The logged SQL text shows how far the statement was built before the failure.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return xRegAfetado
    End Function

    ''' <summary>
    ''' Exclui no BD a medição definida pelos parâmetros pEmpresa, pData e pCodigoTanque
    ''' </summary>
    Public Function Excluir(pEmpresa As Short, pData As Date, pCodigoTanque As Short) As Boolean
        Dim xRegAfetado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM MedicaoCombustivel")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados)))
            sbSQL.Append(" AND [Codigo do Tanque] = " & pCodigoTanque.ToString)
            xRegAfetado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return xRegAfetado
    End Function

    ''' <summary>
    ''' Insere a medição no BD, utiliza as propriedades da Classe para obter os valores necessários
    ''' </summary>
    Public Function Incluir() As Boolean
        Dim xRegAfetado As Boolean = False
        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MedicaoCombustivel ( Empresa, Data, [Codigo do Tanque], [Tipo de Combustivel], Quantidade ) VALUES ( ")
            ' Here each helper gets the value and then the text that follows it: ", " between
            ' columns and " )" after Quantidade to close the VALUES list. The calls must therefore
            ' follow the column order of the INSERT list above.
            gBdFuncoesDiversas.sqlNumeroSB(1, Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, CodigoTanque.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Quantidade.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)
            xRegAfetado = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
        Return xRegAfetado
    End Function

    ''' <summary>
    ''' Pesquisa a medição no BD pela chave e caso a encontre atribui seus valores as propriedades.
    ''' </summary>
    Public Function LocalizarCodigo(pEmpresa As Short, pData As Date, pCodigoTanque As Short) As Boolean
        Dim xOK As Boolean = False
        Dim xSQL As String
        xSQL = " WHERE Empresa = " & pEmpresa.ToString
        xSQL += " AND Data = " & gFuncoesDiversas.PreparaData(pData, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados))
        xSQL += " AND [Codigo do Tanque] = " & pCodigoTanque.ToString
        PreparaSbSQL(xSQL, "")
        ' Reads one record, copies it into the properties and closes the reader. When no row
        ' matches, False is returned and the properties keep their earlier values.
        xOK = Localizar(1, True, True, True)
        Return xOK
    End Function


    ''' <summary>
    ''' Monta DataSet com sql passado no parâmetro 
    ''' </summary>
    Public Function MontaDS(pSQL As String) As DataSet
        Dim xDs As New DataSet      ' objeto DataSet
        Dim xDa As SqlDataAdapter = New SqlDataAdapter
        Try
            xDa = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            ' Whatever query is passed, the result table is named MedicaoCombustivel. On failure
            ' the same DataSet is returned after logging, so callers should check its tables
            ' before reading them.
            xDa.Fill(xDs, "MedicaoCombustivel")
            Return xDs
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return xDs
        End Try
    End Function

    Public Function EstoqueInicioDia(pEmpresa As Short, pData As Date, pTipoCombustivel As String,
                                     pCodigoTanque As Short) As Decimal
        ' Stays 0 when no row matches, because SUM then yields NULL, and also when any step
        ' throws.
        EstoqueInicioDia = 0
        Try
            sbSQL.Clear()
            sbSQL.Append("SELECT SUM([Quantidade]) AS Total")
            sbSQL.Append("  FROM MedicaoCombustivel")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados)))
            ' "**" drops the fuel-type filter, and a tank code of 0 or less drops the tank filter.
            ' So ("**", 0) sums every tank of the company on pData.
            If pTipoCombustivel = "**" Then
            Else
                sbSQL.Append(" AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto(pTipoCombustivel, CType(gBdFuncoesDiversas.bdEnumAzure, cFuncoesDiversas.lBancoDados)))
            End If
            If pCodigoTanque > 0 Then
                sbSQL.Append(" AND [Codigo do Tanque] = " & pCodigoTanque.ToString)
            End If
            ' This call neither copies values nor closes the reader, because the open reader is
            ' needed to read the Total column. It is closed explicitly below and in the Catch.
            If Localizar(1, True, False, False) Then
                If Not IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure("Total")) Then
                    EstoqueInicioDia = CDec(gBdFuncoesDiversas.gDrTabelaAzure("Total"))
                End If
            End If
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":EstoqueInicioDia - Erro desconhecido.", Err.Description, sbSQL.ToString)
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try
    End Function

#Region "Métodos/Funções Auxiliares"

    ''' <summary>
    ''' Atribui valores as Propriedades da Classe.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Short
        Try
            ' xLocal records which column is being converted, so a logged "xLocal=4" points to
            ' Tipo de Combustivel, for example a NULL there, which CStr cannot convert. Properties
            ' set before the failure keep their new values.
            xLocal = 1
            Empresa = CShort(gBdFuncoesDiversas.gDrTabelaAzure("Empresa"))
            xLocal = 2
            Data = CDate(gBdFuncoesDiversas.gDrTabelaAzure("Data"))
            xLocal = 3
            CodigoTanque = CShort(gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Tanque"))
            xLocal = 4
            TipoCombustivel = CStr(gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Combustivel"))
            xLocal = 5
            Quantidade = CDec(gBdFuncoesDiversas.gDrTabelaAzure("Quantidade"))
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & xLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Localiza o registro com a sentença preparada em sbSQL.
    ''' </summary>
    Private Function Localizar(pQtdRegistro As Short, pLeRegistro As Boolean, pAtribuiValor As Boolean, pFecha As Boolean) As Boolean
        Dim xOK As Boolean = False

        ' Funcao Boolean para Fechar a Leitura do Registro.

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            xOK = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
            End If
        End If
        Return xOK
    End Function

    ''' <summary>
    ''' Prepara sentença de pesquisa para banco de dados (sql).
    ''' </summary>
    Private Sub PreparaSbSQL(pCondicao As String, pTipoOrdem As String)
        sbSQL.Clear()
        ' These column names must match the names AtribuiValor reads from gDrTabelaAzure.
        sbSQL.Append("SELECT Empresa, Data, [Codigo do Tanque], [Tipo de Combustivel], Quantidade")
        sbSQL.Append(" FROM MedicaoCombustivel")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
