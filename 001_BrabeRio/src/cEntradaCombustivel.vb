''' <summary>
''' Reads and writes rows of the EntradaCombustivel table, where each row holds a quantity and a
''' fuel type for a company, a date and a tank code. It also sums those quantities. Every method
''' clears the shared sbSQL builder, rebuilds its statement there and runs it through
''' gBdFuncoesDiversas on the Azure connection, so the builder only ever holds the latest statement
''' and calls must not interleave. LocalizarCodigo fills this instance from the shared
''' gDrTabelaAzure reader through Localizar and AtribuiValor, and Incluir and Alterar write the
''' current property values back. The write methods return False and log the statement text when an
''' exception is raised.
''' </summary>
Public Class cEntradaCombustivel

    Public Property Empresa As Int16
    Public Property Data As Date
    Public Property CodigoTanque As Int16
    Public Property TipoCombustivel As String
    Public Property Quantidade As Decimal

    ''' <summary>
    ''' Writes every property into the row matched by the parameters, so the key columns can change
    ''' as well. For example, after LocalizarCodigo(1, d, 3), setting CodigoTanque = 4 and calling
    ''' Alterar(1, d, 3) moves that row to tank 4. Returns what ExecutaCmdAzure reports, or False if
    ''' an exception occurs.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Int16,
                            ByVal pData As Date,
                            ByVal pCodigoTanque As Int16) As Boolean

        Dim mySalva As Boolean = False

        Try

            sbSQL.Clear()
            sbSQL.Append("UPDATE EntradaCombustivel SET ")
            ' Mode 2 calls pass the column assignment text before the value, and every assignment
            ' after the first carries its own leading comma.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", Data = ", Me.Data.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Tanque] = ", Me.CodigoTanque.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Tipo de Combustivel] = ", Me.TipoCombustivel, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(2, ", Quantidade = ", Me.Quantidade.ToString, gBdFuncoesDiversas.bdEnumAzure)

            ' The key comes from the parameters, not from the properties just written into SET.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Tanque] = " & pCodigoTanque.ToString)

            mySalva = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")

        Catch
            ' The logged statement is whatever the builder held when the exception hit, so it may
            ' be incomplete.
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.",
                                     Err.Description,
                                     sbSQL.ToString)
        End Try

        Return mySalva

    End Function

    ''' <summary>
    ''' Deletes by the same three-column key that Alterar and LocalizarCodigo use, and returns False
    ''' on an exception.
    ''' </summary>
    Public Function Excluir(ByVal pEmpresa As Int16,
                             ByVal pData As Date,
                             ByVal pCodigoTanque As Int16) As Boolean

        Dim mySalva As Boolean = False

        Try

            sbSQL.Clear()
            sbSQL.Append("DELETE FROM EntradaCombustivel")

            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Codigo do Tanque] = " & pCodigoTanque.ToString)

            mySalva = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.",
                                     Err.Description,
                                     sbSQL.ToString)
        End Try

        Return mySalva

    End Function

    ''' <summary>
    ''' Inserts whatever the properties currently hold, so unset numbers go in as 0. Set every
    ''' property before calling.
    ''' </summary>
    Public Function Incluir() As Boolean

        Dim mySalva As Boolean = False

        Try

            sbSQL.Clear()
            sbSQL.Append("INSERT INTO EntradaCombustivel ( " &
                         "Empresa, " &
                         "Data, " &
                         "[Codigo do Tanque], " &
                         "[Tipo de Combustivel], " &
                         "Quantidade ) VALUES ( ")

            ' Mode 1 calls pass the value first and then the separator that follows it. The last
            ' call closes the VALUES list with " )", so the column list above and these five calls
            ' must stay in the same order.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.Data.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoTanque.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.TipoCombustivel, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlValorSB(1, Me.Quantidade.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)

            mySalva = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.",
                                     Err.Description,
                                     sbSQL.ToString)
        End Try

        Return mySalva

    End Function

    ''' <summary>
    ''' Loads the row for the key into this instance and returns True when it is found. The flags
    ''' (1, True, True, True) make Localizar read one record, copy it into the properties and close
    ''' the reader.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Int16,
                                    ByVal pData As Date,
                                    ByVal pCodigoTanque As Int16) As Boolean

        Dim myAchou As Boolean = False

        Dim myCondicao As String = " WHERE Empresa = " & pEmpresa.ToString
        myCondicao = myCondicao & " AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure)
        myCondicao = myCondicao & " AND [Codigo do Tanque] = " & pCodigoTanque.ToString
        PreparaSbSQL(myCondicao, "")

        myAchou = Localizar(1, True, True, True)

        Return myAchou

    End Function

    ''' <summary>
    ''' Runs any SELECT given in pSQL on gConnAzure and fills a table named EntradaCombustivel. On
    ''' an error it logs and returns the DataSet as it stands, so an empty result can mean a failure
    ''' or no rows.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim myDS As New DataSet

        Dim myDA As New SqlClient.SqlDataAdapter

        Try

            myDA = New SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            myDA.Fill(myDS, "EntradaCombustivel")
            Return myDS

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.",
                                     Err.Description,
                                     pSQL)
            Return myDS
        End Try

    End Function

    ''' <summary>
    ''' Sums Quantidade for one company and date, optionally narrowed by fuel type and tank. For
    ''' example, pTipoCombustivel "**" with pCodigoTanque 0 leaves only the Empresa and Data
    ''' filters, giving the total over all fuel types and tanks.
    ''' </summary>
    Public Function VolumeRecebido(ByVal pEmpresa As Int16,
                                   ByVal pData As Date,
                                   ByVal pTipoCombustivel As String,
                                   ByVal pCodigoTanque As Int16) As Decimal

        Dim myReturn As Decimal = 0

        Try

            sbSQL.Clear()
            sbSQL.Append("SELECT SUM([Quantidade]) AS Total")
            sbSQL.Append("  FROM EntradaCombustivel")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumAzure))
            ' "**" stands for any fuel type, so no fuel-type filter is added.
            If pTipoCombustivel = "**" Then
            Else
                sbSQL.Append(" AND [Tipo de Combustivel] = " & gFuncoesDiversas.PreparaTexto(pTipoCombustivel, gBdFuncoesDiversas.bdEnumAzure))
            End If
            ' A tank code of zero or below means all tanks.
            If pCodigoTanque > 0 Then
                sbSQL.Append(" AND [Codigo do Tanque] = " & pCodigoTanque.ToString)
            End If

            ' Reads the record without assigning or closing, so the reader stays on the row while
            ' Total is read. It is closed right after.
            If Localizar(1, True, False, False) Then
                ' SQL SUM over no matching rows yields NULL, and in that case the result stays 0.
                If IsDBNull(gBdFuncoesDiversas.gDrTabelaAzure.Item("Total")) Then
                Else
                    myReturn = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Total"), Decimal)
                End If
            End If
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)

        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":VolumeRecebido - Erro desconhecido.",
                                     Err.Description,
                                     sbSQL.ToString)
            ' Closes the reader on the error path too, matching the success path.
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try


        Return myReturn

    End Function

#Region "Atribui valor"
    ''' <summary>
    ''' Copies the current gDrTabelaAzure record into the properties. xLocal records which column
    ''' was being read, so the log shows where a cast failed. Properties before the failing column
    ''' already hold new values, while later ones keep their old ones.
    ''' </summary>
    Private Sub AtribuiValor()

        Dim xLocal As Short

        Try

            xLocal = 1
            Me.Empresa = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Empresa"), Int16)

            xLocal = 2
            Me.Data = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Data"), Date)

            xLocal = 3
            Me.CodigoTanque = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Tanque"), Int16)

            xLocal = 4
            Me.TipoCombustivel = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Tipo de Combustivel"), String)

            xLocal = 5
            Me.Quantidade = CType(gBdFuncoesDiversas.gDrTabelaAzure.Item("Quantidade"), Decimal)

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.",
                                     Err.Description,
                                     "xLocal=" & xLocal)

        End Try

    End Sub
#End Region

#Region "Localiza"
    ''' <summary>
    ''' Returns True when LocalizarRegistroAzure finds a record. Properties are loaded only when
    ''' pAtribuiValor is True, and the reader is closed here only when pFecha is also True.
    ''' Otherwise the caller must close it, as VolumeRecebido does.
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
    ''' The column names here must match the ones AtribuiValor reads. The spaces around pCondicao
    ''' and pTipoOrdem keep those fragments separate from the FROM clause and from each other, and
    ''' an empty pTipoOrdem simply leaves a trailing space.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)

        sbSQL.Clear()
        sbSQL.Append("SELECT Empresa, Data, [Codigo do Tanque], [Tipo de Combustivel], Quantidade")
        sbSQL.Append(" FROM EntradaCombustivel")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)

    End Sub
#End Region

End Class
