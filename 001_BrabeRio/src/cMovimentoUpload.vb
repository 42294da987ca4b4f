Imports System.Data.SqlClient

Public Class cMovimentoUpload
    Dim Conexao As New cConexaoAzure

#Region "Propriedades"

    ''' <summary>
    ''' Empresa, DataCompetencia, ArquivoOriginal, TipoSped and DataUpload together are the columns
    ''' that Alterar and LocalizarCodigo use in their WHERE clauses to single out one upload row;
    ''' the other properties are only read or written as data.
    ''' </summary>
    Public Property Empresa() As Short
        Get
            Return _Empresa
        End Get
        Set(ByVal value As Short)
            _Empresa = value
        End Set
    End Property
    Dim _Empresa As Short

    Public Property DataCompetencia() As Date
        Get
            Return _DataCompetencia
        End Get
        Set(ByVal value As Date)
            _DataCompetencia = value
        End Set
    End Property
    Dim _DataCompetencia As Date

    Public Property ArquivoOriginal() As Boolean
        Get
            Return _ArquivoOriginal
        End Get
        Set(ByVal value As Boolean)
            _ArquivoOriginal = value
        End Set
    End Property
    Dim _ArquivoOriginal As Boolean

    Public Property TipoSped() As Short
        Get
            Return _TipoSped
        End Get
        Set(ByVal value As Short)
            _TipoSped = value
        End Set
    End Property
    Dim _TipoSped As Short

    Public Property DataUpload() As Date
        Get
            Return _DataUpload
        End Get
        Set(ByVal value As Date)
            _DataUpload = value
        End Set
    End Property
    Dim _DataUpload As Date

    Public Property NomeArquivo() As String
        Get
            Return _NomeArquivo
        End Get
        Set(ByVal value As String)
            _NomeArquivo = value
        End Set
    End Property
    Dim _NomeArquivo As String

    Public Property CaminhoContainer() As String
        Get
            Return _CaminhoContainer
        End Get
        Set(ByVal value As String)
            _CaminhoContainer = value
        End Set
    End Property
    Dim _CaminhoContainer As String

    Public Property ArquivoComLmc() As Boolean
        Get
            Return _ArquivoComLmc
        End Get
        Set(ByVal value As Boolean)
            _ArquivoComLmc = value
        End Set
    End Property
    Dim _ArquivoComLmc As Boolean

    Public Property ArquivoComCupomFiscal() As Boolean
        Get
            Return _ArquivoComCupomFiscal
        End Get
        Set(ByVal value As Boolean)
            _ArquivoComCupomFiscal = value
        End Set
    End Property
    Dim _ArquivoComCupomFiscal As Boolean

    Public Property ArquivoComInventario() As Boolean
        Get
            Return _ArquivoComInventario
        End Get
        Set(ByVal value As Boolean)
            _ArquivoComInventario = value
        End Set
    End Property
    Dim _ArquivoComInventario As Boolean

    Public Property CodigoUsuario() As Short
        Get
            Return _CodigoUsuario
        End Get
        Set(ByVal value As Short)
            _CodigoUsuario = value
        End Set
    End Property
    Dim _CodigoUsuario As Short

    Public Property Observacao() As String
        Get
            Return _Observacao
        End Get
        Set(ByVal value As String)
            _Observacao = value
        End Set
    End Property
    Dim _Observacao As String

    ''' <summary>
    ''' Incluir overwrites this value with the number from ProximoSequencialUpload before inserting,
    ''' so anything set here beforehand is lost on insert. Alterar writes back whatever value the
    ''' property holds.
    ''' </summary>
    Public Property SequencialUpload() As Integer
        Get
            Return _SequencialUpload
        End Get
        Set(ByVal value As Integer)
            _SequencialUpload = value
        End Set
    End Property
    Dim _SequencialUpload As Integer

#End Region

#Region "Metodos e Funções"

    ''' <summary>
    ''' The p-parameters give the key values the row has now, and the Me properties supply the new
    ''' values for every column, key columns included. A row loaded by LocalizarCodigo can therefore
    ''' be updated, or even have its key changed, by altering properties and passing the old key
    ''' here. Returns False when an exception is caught and logged with the SQL text built so far.
    ''' </summary>
    Public Function Alterar(ByVal pEmpresa As Short, ByVal pDataCompetencia As Date, ByVal pArquivoOriginal As Boolean, ByVal pTipoSped As Short, ByVal pDataUpload As Date) As Boolean
        Alterar = False
        Try
            ' sbSQL is shared with the other methods of this class and is not declared here, so it
            ' is cleared before the statement is rebuilt.
            sbSQL.Clear()
            sbSQL.Append("UPDATE MovimentoUploadSped SET ")
            ' In mode 2 each helper call receives the column text and then the value. Every column
            ' text after this one starts with a comma, so the Empresa call must stay first for the
            ' SET list to read correctly.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Empresa = ", Me.Empresa.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data de Competencia] = ", Me.DataCompetencia.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Arquivo Original] = ", Me.ArquivoOriginal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Tipo de Sped] = ", Me.TipoSped.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataHoraSB(2, ", [Data do Upload] = ", Me.DataUpload.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Nome do Arquivo] = ", Me.NomeArquivo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Caminho do Container] = ", Me.CaminhoContainer.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Codigo do Usuario] = ", Me.CodigoUsuario.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Arquivo com LMC] = ", Me.ArquivoComLmc.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Arquivo com Cupom Fiscal] = ", Me.ArquivoComCupomFiscal.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(2, ", [Arquivo com Inventario] = ", Me.ArquivoComInventario.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Observacao = ", Me.Observacao.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Sequencial do Upload] = ", Me.SequencialUpload.ToString, gBdFuncoesDiversas.bdEnumAzure)
            ' The WHERE clause is built from the parameters, not from the properties, which is
            ' what lets the SET list above replace key columns.
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            sbSQL.Append(" AND [Data de Competencia] = " & gFuncoesDiversas.PreparaData(pDataCompetencia, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Arquivo Original] = " & gFuncoesDiversas.PreparaBooleano(pArquivoOriginal, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Tipo de Sped] = " & pTipoSped)
            sbSQL.Append(" AND [Data do Upload] = " & gFuncoesDiversas.PreparaDataHora(pDataUpload, gBdFuncoesDiversas.bdEnumAzure))
            ' The outcome of ExecutaCmdAzure becomes the result. Alterar keeps the False set at
            ' the start only if an exception occurs.
            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Assigns the next sequence number and then inserts all thirteen columns from the current
    ''' property values. Returns False when an exception is caught and logged.
    ''' </summary>
    Public Function Incluir() As Boolean
        Incluir = False
        Try
            'Essa rotina, aqui, retorna um número autoincremental
            SequencialUpload = ProximoSequencialUpload(Empresa, TipoSped, DataCompetencia, ArquivoOriginal)

            sbSQL.Clear()
            sbSQL.Append("INSERT INTO MovimentoUploadSped (  Empresa, [Data de Competencia], [Arquivo Original], [Tipo de Sped], [Data do Upload], [Nome do Arquivo],")
            sbSQL.Append("[Caminho do Container], [Codigo do Usuario], [Arquivo com LMC], [Arquivo com Cupom Fiscal], [Arquivo com Inventario], [Observacao], [Sequencial do Upload] ) VALUES ( ")
            ' In mode 1 the argument order is reversed from Alterar: the value comes first, then
            ' the separator that follows it. The column order here must match the column list on
            ' the two lines above.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.Empresa.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataSB(1, Me.DataCompetencia.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.ArquivoOriginal.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.TipoSped.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlDataHoraSB(1, Me.DataUpload.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.NomeArquivo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.CaminhoContainer.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.CodigoUsuario.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.ArquivoComLmc.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.ArquivoComCupomFiscal.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlBoleanoSB(1, Me.ArquivoComInventario.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.Observacao.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            ' The last value is followed by " )" instead of a comma, which closes the VALUES list.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.SequencialUpload.ToString, " )", gBdFuncoesDiversas.bdEnumAzure)
            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Counts per company, SPED type, competence date and original flag, but not per upload date.
    ''' For example, if rows with sequences 1, 2 and 3 exist for the same four values, the
    ''' descending query returns 3 first and the result is 4. With no matching row, or on any caught
    ''' error, the default of 1 is returned.
    ''' </summary>
    Public Function ProximoSequencialUpload(ByVal pEmpresa As Short, ByVal pTipoSped As String, ByVal pDataCompetencia As Date, ByVal pArquivoOriginal As Boolean) As Short
        Dim dtv As DataView = New DataView
        ProximoSequencialUpload = 1
        Try
            sbSQL.Clear()
            sbSQL.Append("SELECT [Sequencial do Upload]")
            sbSQL.Append(" FROM MovimentoUploadSped")
            sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
            ' pTipoSped arrives as a String (Incluir passes the Short TipoSped) and is turned back
            ' into a Short here before it goes into the SQL.
            sbSQL.Append(" AND [Tipo de Sped] = " & CShort(pTipoSped).ToString)
            sbSQL.Append(" AND [Data de Competencia] = " & gFuncoesDiversas.PreparaData(pDataCompetencia, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" AND [Arquivo Original] = " & gFuncoesDiversas.PreparaBooleano(pArquivoOriginal, gBdFuncoesDiversas.bdEnumAzure))
            sbSQL.Append(" ORDER BY [Sequencial do Upload] DESC")

            ' The flags ask Localizar not to read, assign or close. The reader is left open so
            ' this method can read only the first row, which holds the highest sequence because of
            ' the DESC order.
            If Me.Localizar(1, False, False, False) Then
                If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                    ' The column value plus one is converted implicitly to the Short return type.
                    ProximoSequencialUpload = gBdFuncoesDiversas.gDrTabelaAzure("Sequencial do Upload") + 1
                End If
            End If
            ' The reader is closed whether or not a row was found, because Localizar was told not
            ' to close it.
            gBdFuncoesDiversas.gDrTabelaAzure.Close()
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ProximoSequencialUpload - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Builds a WHERE clause on all five key columns, wraps it in the full column SELECT through
    ''' PreparaSbSQL, and asks Localizar to read, assign and close. On True the properties hold the
    ''' found row; on False they keep their previous values.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pEmpresa As Short, ByVal pDataCompetencia As Date, ByVal pArquivoOriginal As Boolean, ByVal pTipoSped As Short, ByVal pDataUpload As Date) As Boolean
        Dim sCondicao As String
        LocalizarCodigo = False
        sCondicao = " WHERE Empresa = " & pEmpresa.ToString
        sCondicao = sCondicao & " AND [Data de Competencia] = " & gFuncoesDiversas.PreparaData(pDataCompetencia, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao = sCondicao & " AND [Arquivo Original] = " & gFuncoesDiversas.PreparaBooleano(pArquivoOriginal.ToString, gBdFuncoesDiversas.bdEnumAzure)
        sCondicao = sCondicao & " AND [Tipo de Sped] = " & pTipoSped
        sCondicao = sCondicao & " AND [Data do Upload] = " & gFuncoesDiversas.PreparaDataHora(pDataUpload, gBdFuncoesDiversas.bdEnumAzure)
        PreparaSbSQL(sCondicao)
        LocalizarCodigo = Me.Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' Runs any SELECT the caller supplies on gConnAzure and loads the rows into a DataSet table
    ''' named "MovimentoUploadSped". On error the failure is logged with the SQL and the DataSet is
    ''' returned as it stands, so callers get an object back even when the query failed.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim dts As DataSet = New DataSet
        Dim dta As SqlDataAdapter = New SqlDataAdapter
        Try
            dta = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            dta.Fill(dts, "MovimentoUploadSped")
            MontaDS = dts
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            MontaDS = dts
        End Try
    End Function

#End Region

#Region "Funções Auxiliares"

    ''' <summary>
    ''' Copies each column of the current row of gDrTabelaAzure into the matching property. The
    ''' reader must already be positioned on a row. Values are converted implicitly to each property
    ''' type.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim iLocal As Short
        Try
            ' iLocal records which assignment was running, so the log shows where a failure
            ' happened. For example, "xLocal=12" means the Observacao assignment threw, for
            ' instance on a value that could not convert. Properties assigned before that step
            ' keep their new values, and later ones keep their old values.
            iLocal = 1
            Me.Empresa = gBdFuncoesDiversas.gDrTabelaAzure("Empresa")

            iLocal = 2
            Me.DataCompetencia = gBdFuncoesDiversas.gDrTabelaAzure("Data de Competencia")

            iLocal = 3
            Me.ArquivoOriginal = gBdFuncoesDiversas.gDrTabelaAzure("Arquivo Original")

            iLocal = 4
            Me.TipoSped = gBdFuncoesDiversas.gDrTabelaAzure("Tipo de Sped")

            iLocal = 5
            Me.DataUpload = gBdFuncoesDiversas.gDrTabelaAzure("Data do Upload")

            iLocal = 6
            Me.NomeArquivo = gBdFuncoesDiversas.gDrTabelaAzure("Nome do Arquivo")

            iLocal = 7
            Me.CaminhoContainer = gBdFuncoesDiversas.gDrTabelaAzure("Caminho do Container")

            iLocal = 8
            Me.CodigoUsuario = gBdFuncoesDiversas.gDrTabelaAzure("Codigo do Usuario")

            iLocal = 9
            Me.ArquivoComLmc = gBdFuncoesDiversas.gDrTabelaAzure("Arquivo com LMC")

            iLocal = 10
            Me.ArquivoComCupomFiscal = gBdFuncoesDiversas.gDrTabelaAzure("Arquivo com Cupom Fiscal")

            iLocal = 11
            Me.ArquivoComInventario = gBdFuncoesDiversas.gDrTabelaAzure("Arquivo com Inventario")

            iLocal = 12
            Me.Observacao = gBdFuncoesDiversas.gDrTabelaAzure("Observacao")

            iLocal = 13
            Me.SequencialUpload = gBdFuncoesDiversas.gDrTabelaAzure("Sequencial do Upload")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & iLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps LocalizarRegistroAzure, passing the four flags through to it. Here, values are copied
    ''' into the properties and the reader is closed only when pAtribuiValor is True. With
    ''' pAtribuiValor False, this method does not close the reader even if pFecha is True, and the
    ''' caller handles the reader itself, as ProximoSequencialUpload does.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Localizar = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor = True Then
                'Atribui os valores encontrados aos atributos da classe cMovimentoUpload e Fecha o ponteiro de leitura do banco de dados.
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Replaces the shared sbSQL with the full column SELECT followed by pCondicao and pTipoOrdem.
    ''' The condition must bring its own WHERE keyword, as LocalizarCodigo's does, and the ordering
    ''' text is empty by default.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, Optional ByVal pTipoOrdem As String = "")
        sbSQL.Clear()
        sbSQL.Append("SELECT  Empresa, [Data de Competencia], [Arquivo Original], [Tipo de Sped], [Data do Upload], [Nome do Arquivo], [Caminho do Container], [Codigo do Usuario], ")
        sbSQL.Append(" [Arquivo com LMC], [Arquivo com Cupom Fiscal], [Arquivo com Inventario],  [Observacao], [Sequencial do Upload]")
        sbSQL.Append(" FROM MovimentoUploadSped")
        sbSQL.Append(" " & pCondicao & " " & pTipoOrdem)
    End Sub

    ''' <summary>
    ''' Returns the same column list and table as PreparaSbSQL, without any condition. The text is
    ''' built in a local builder, which shadows the shared sbSQL, so a query being prepared
    ''' elsewhere in the class is not disturbed.
    ''' </summary>
    Public Function ObtenhaSelectPadrao() As String
        Dim sbSQL As New System.Text.StringBuilder
        sbSQL.Append("SELECT  Empresa, [Data de Competencia], [Arquivo Original], [Tipo de Sped], [Data do Upload], [Nome do Arquivo], [Caminho do Container], [Codigo do Usuario], ")
        sbSQL.Append(" [Arquivo com LMC], [Arquivo com Cupom Fiscal], [Arquivo com Inventario],  [Observacao], [Sequencial do Upload]")
        sbSQL.Append(" FROM MovimentoUploadSped")
        Return sbSQL.ToString
    End Function

#End Region

End Class
