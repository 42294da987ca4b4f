''' <summary>
''' Reads and writes rows of the EquipamentoECF table, keyed by company and Numero do Caixa, with
''' model, serial number and inactivation date columns. Each method clears the shared sbSQL builder,
''' rebuilds its statement there and runs it through gBdFuncoesDiversas on the Azure connection, so
''' calls must not interleave. LocalizarCodigo fills this instance from the shared gDrTabelaAzure
''' reader through Localizar and AtribuiValor, and Incluir and Alterar write the properties back.
''' The write methods return False and log the statement text when an exception is raised.
''' </summary>
Public Class cEquipamentoECF

    Public Property Empresa As Int16
    Public Property CodigoModelo As String
    Public Property ModeloEquipamento As String
    Public Property NumeroSerie As String
    Public Property NumeroCaixa As Int16
    Public Property DataInativacao As Date

    ''' <summary>
    ''' Updates the row for pEmpresa and pNumeroCaixa with every property, key columns included. For
    ''' example, after loading caixa 2, setting NumeroCaixa = 5 and calling Alterar(emp, 2)
    ''' renumbers that row to 5. Short and Int16 are the same type.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Short,
                            ByVal pNumeroCaixa As Int16) As Boolean

        Dim mySalva As Boolean = False

        Try

            sbSQL.Clear()
            sbSQL.Append("UPDATE EquipamentoECF SET ")
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Codigo do Modelo] = ", Me.CodigoModelo, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Modelo do Equipamento] = ", Me.ModeloEquipamento, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Numero de Serie] = ", Me.NumeroSerie, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Caixa] = ", Me.NumeroCaixa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' The inactivation date is always written from the property's ToString, so an instance
            ' that was never loaded sends the Date default.
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data da Inativacao] = ", Me.DataInativacao.ToString, gBdFuncoesDiversas.bdEnumAzure)

            ' The key comes from the parameters, not from the properties written above.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append("   AND [Numero do Caixa] = " & pNumeroCaixa.ToString)

            mySalva = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.",
                                     Err.Description,
                                     sbSQL.ToString)
        End Try

        Return mySalva

    End Function

    ''' <summary>
    ''' Deletes by company and caixa, the same key used by Alterar and LocalizarCodigo, and returns
    ''' False on an exception.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Int16,
                             ByVal pNumeroCaixa As Int16) As Boolean

        Dim mySalva As Boolean = False

        Try

            sbSQL.Clear()
            sbSQL.Append("DELETE FROM EquipamentoECF")

            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append("   AND [Numero do Caixa] = " & pNumeroCaixa.ToString)

            mySalva = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.",
                                     Err.Description,
                                     sbSQL.ToString)
        End Try

        Return mySalva

    End Function

    ''' <summary>
    ''' Inserts the current property values. The six columns named here must stay in the same order
    ''' as the six helper calls below.
    ''' </summary>
    Public Function Incluir() As Boolean

        Dim mySalva As Boolean = False

        Try

            sbSQL.Clear()
            sbSQL.Append("INSERT INTO EquipamentoECF ( " &
                         "Empresa, " &
                         "[Codigo do Modelo], " &
                         "[Modelo do Equipamento], " &
                         "[Numero de Serie], " &
                         "[Numero do Caixa], " &
                         "[Data da Inativacao] ) VALUES ( ")

            ' Mode 1 calls pass the value first and then its trailing separator, and the last call
            ' closes the list with " )".
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CodigoModelo, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.ModeloEquipamento, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.NumeroSerie, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.NumeroCaixa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.DataInativacao.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            mySalva = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.",
                                     Err.Description,
                                     sbSQL.ToString)
        End Try

        Return mySalva

    End Function

    ''' <summary>
    ''' Loads the matching row into this instance and returns True when it is found. Localizar also
    ''' closes the reader because all its flags are True.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Int16,
                                    ByVal pNumeroCaixa As Int16) As Boolean

        Dim myAchou As Boolean = False

        Dim myCondicao As String = " WHERE Empresa = " & pEmpresa.ToString
        myCondicao = myCondicao & "   AND [Numero do Caixa] = " & pNumeroCaixa.ToString
        PreparaSbSQL(myCondicao, "")

        myAchou = Localizar(1, True, True, True)

        Return myAchou

    End Function

    ''' <summary>
    ''' Runs any SELECT in pSQL on gConnAzure and fills a table named EquipamentoECF. On an error it
    ''' logs and returns the DataSet as it is, possibly empty.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim myDS As New DataSet

        Dim myDA As New SqlClient.SqlDataAdapter

        Try

            myDA = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            myDA.Fill(myDS, "EquipamentoECF")
            Return myDS

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.",
                                     Err.Description,
                                     pSQL)
            Return myDS
        End Try

    End Function

#Region "Atribui valor"
    ''' <summary>
    ''' Copies the current reader record into the properties, and xLocal names the step for the log.
    ''' Only Data da Inativacao is checked for NULL, so a NULL in one of the other five columns
    ''' stops the copy at that step. Later properties then keep their old values.
    ''' </summary>
    Private Sub AtribuiValor()

        Dim xLocal As Short

        Try

            xLocal = 1
            Me.Empresa = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Empresa"), Int16)

            xLocal = 2
            Me.CodigoModelo = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Modelo"), String)

            xLocal = 3
            Me.ModeloEquipamento = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Modelo do Equipamento"), String)

            xLocal = 4
            Me.NumeroSerie = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Numero de Serie"), String)

            xLocal = 5
            Me.NumeroCaixa = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Numero do Caixa"), Int16)

            xLocal = 6
            ' A NULL inactivation date becomes a midnight time-only value, which equals the Date
            ' default. A caller therefore sees the same value as on an instance that was never
            ' loaded.
            If IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure.Item("Data da Inativacao")) Then
                Me.DataInativacao = CType("00:00:00", Date)
            Else
                Me.DataInativacao = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Data da Inativacao"), Date)
            End If

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.",
                                     Err.Description,
                                     "xLocal=" & xLocal)

        End Try

    End Sub
#End Region

#Region "Localiza"
    ''' <summary>
    ''' Returns True when a record is found. Properties are copied only when pAtribuiValor is True,
    ''' and the reader is closed here only when pFecha is also True.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short,
                               ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean,
                               ByVal pFecha As Boolean) As Boolean
        Dim mySalva As Boolean = False

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            mySalva = True
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If

        Return mySalva

    End Function
#End Region

#Region "Prepara sbSQL"
    ''' <summary>
    ''' The column names must match the ones AtribuiValor reads. The spaces keep the condition and
    ''' ordering fragments apart from FROM and from each other.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)

        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, [Codigo do Modelo], [Modelo do Equipamento], [Numero de Serie], [Numero do Caixa], [Data da Inativacao]")
        sbSQL.Append(" FROM EquipamentoECF")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub
#End Region

End Class
