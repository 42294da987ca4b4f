' Reads standard email records (sender, subject, body) from the EmailPadrao table over the shared
' Azure connection, either into the current instance or into a list of new instances.
' LocalizarCodigo builds a WHERE clause, PreparaSbSQL wraps it in the full SELECT inside sbSQL,
' and Localizar calls gBdFuncoesDiversas.LocalizarRegistroAzure, then copies the current reader
' row into Me. ObtenhaEmailsPadrao appends optional filters to ObtenhaSelectPadrao, and
' ObtenhaListaEmailPadrao runs that text on the global command and reader, mapping each row
' through the AtribuiValor overload that takes a target. Both paths use the global gCmdAzure and
' gDrTabelaAzure, so starting a second query before the first is closed replaces the shared
' reader.
Imports System.Data.SqlClient
Imports System.Text

Public Class cEmailPadrao

    Public Property Competencia As String
    Public Property TipoSped As Short
    Public Property CodigoTipoEmail As Short
    Public Property EmailRemetente As String
    Public Property Assunto As String
    Public Property TextoEmail As String
    Private _TipoDestinatario As String
    Public ReadOnly Property TipoDestinatario() As String
        Get
            Return _TipoDestinatario
        End Get
    End Property

    ''' <summary>
    ''' Fills Me from the row matching all three keys and returns whether Localizar found it. For
    ''' example, pTipoSped 1 and pCodigoTipoEmail 3 add "AND [Tipo de Sped] = 1 AND [Codigo do Tipo
    ''' de Email] = 3" after the Competencia test.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pCompetencia As String, ByVal pTipoSped As Short,
                                    ByVal pCodigoTipoEmail As Short) As Boolean
        Dim xRetorno As Boolean = False
        Dim xSQL As String
        xSQL = " WHERE Competencia = " & gFuncoesDiversas.PreparaTexto(pCompetencia, gBdFuncoesDiversas.bdEnumAzure)
        xSQL += " AND [Tipo de Sped] = " & pTipoSped
        xSQL += " AND [Codigo do Tipo de Email] = " & pCodigoTipoEmail
        ' The empty order string means the query has no ORDER BY.
        PreparaSbSQL(xSQL, "")
        ' Requests one record, read and assigned to Me, with the reader closed afterwards.
        xRetorno = Localizar(1, True, True, True)
        Return xRetorno
    End Function

    ''' <summary>
    ''' Each filter applies only when it is set. An empty string or a zero code means any value, so
    ''' with all defaults every EmailPadrao row is returned.
    ''' </summary>
    Public Function ObtenhaEmailsPadrao(Optional pCompetencia As String = "", Optional pTipoSped As Short = 0,
                                        Optional pCodigoTipoEmail As Short = 0,
                                    Optional pAcao As String = "") As List(Of cEmailPadrao)

        Dim oSql As New StringBuilder
        oSql.Append(ObtenhaSelectPadrao())
        ' WHERE 1=1 lets every optional filter begin with AND, whichever filters are present.
        oSql.Append(" WHERE 1=1 ")
        If Not String.IsNullOrEmpty(pCompetencia) Then
            ' Doubling single quotes keeps a value such as O'Neil inside the string literal.
            oSql.Append(String.Format(" AND Competencia = '{0}'", pCompetencia.Replace("'", "''")))
        End If

        If pTipoSped > 0 Then
            oSql.Append(String.Format(" AND [Tipo de Sped] = {0}", pTipoSped))
        End If

        If pCodigoTipoEmail > 0 Then
            oSql.Append(String.Format(" AND [Codigo do Tipo de Email] = {0}", pCodigoTipoEmail))
        End If

        If Not String.IsNullOrEmpty(pAcao) Then
            ' pAcao filters indirectly: it keeps emails whose type code belongs to a
            ' TipoEmailPadrao row with that Acao.
            oSql.Append(String.Format(" AND [Codigo do Tipo de Email] IN ( SELECT Codigo FROM TipoEmailPadrao WHERE Acao = '{0}' )", pAcao.Replace("'", "''")))
        End If

        Return ObtenhaListaEmailPadrao(oSql.ToString())

    End Function
    ''' <summary>
    ''' Accepts any SQL whose columns match ObtenhaSelectPadrao and returns one new instance per
    ''' row, or an empty list when there are no rows.
    ''' </summary>
    Public Function ObtenhaListaEmailPadrao(pSQL As String) As List(Of cEmailPadrao)
        Dim listaComonentes As New List(Of cEmailPadrao)()

        Dim item As cEmailPadrao
        sbSQL.Clear()
        gBdFuncoesDiversas.gCmdAzure = New SqlCommand(pSQL, gBdFuncoesDiversas.gConnAzure)
        gBdFuncoesDiversas.gDrTabelaAzure = gBdFuncoesDiversas.gCmdAzure.ExecuteReader

        ' The Finally closes the command and reader even when mapping a row throws. The exception
        ' still reaches the caller, because that AtribuiValor overload does not catch it.
        Try
            While gBdFuncoesDiversas.gDrTabelaAzure.Read

                item = New cEmailPadrao
                AtribuiValor(item)

                listaComonentes.Add(item)
            End While
        Finally
            gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
        End Try

        Return listaComonentes
    End Function

    ''' <summary>
    ''' Fills a table named "EmailPadrao". On any error it logs the SQL and returns the DataSet as
    ''' it stands, so an empty result does not by itself show a failure.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim xDs As DataSet = New DataSet()
        Dim xDa As SqlDataAdapter = New SqlDataAdapter

        Try

            xDa = New SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            xDa.Fill(xDs, "EmailPadrao")

            Return xDs

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            Return xDs
        End Try
    End Function

    ''' <summary>
    ''' Errors are logged with xLocal, the step reached (1 for Competencia through 6 for Texto do
    ''' Email), and are then swallowed. If reading Assunto fails, for example, the log shows
    ''' xLocal=5 and TextoEmail keeps its previous value.
    ''' </summary>
    Private Sub AtribuiValor()
        Dim xLocal As Short
        Try
            xLocal = 1
            Me.Competencia = gBdFuncoesDiversas.gDrTabelaAzure.Item("Competencia")

            xLocal = 2
            Me.TipoSped = gBdFuncoesDiversas.gDrTabelaAzure.Item("Tipo de Sped")

            xLocal = 3
            Me.CodigoTipoEmail = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Tipo de Email")

            xLocal = 4
            Me.EmailRemetente = gBdFuncoesDiversas.gDrTabelaAzure.Item("Email do Remetente")

            xLocal = 5
            Me.Assunto = gBdFuncoesDiversas.gDrTabelaAzure.Item("Assunto")

            xLocal = 6
            Me.TextoEmail = gBdFuncoesDiversas.gDrTabelaAzure.Item("Texto do Email")

        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.",
                Err.Description, "xLocal=" & xLocal)

        End Try
    End Sub
    ''' <summary>
    ''' Uses the same column mapping on a given instance, without error handling, so failures
    ''' propagate to ObtenhaListaEmailPadrao.
    ''' </summary>
    Private Sub AtribuiValor(ByRef pEmailPadrao As cEmailPadrao)
        Dim xLocal As Short = 0

        xLocal = 1
        pEmailPadrao.Competencia = gBdFuncoesDiversas.gDrTabelaAzure.Item("Competencia")

        xLocal = 2
        pEmailPadrao.TipoSped = gBdFuncoesDiversas.gDrTabelaAzure.Item("Tipo de Sped")

        xLocal = 3
        pEmailPadrao.CodigoTipoEmail = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo do Tipo de Email")

        xLocal = 4
        pEmailPadrao.EmailRemetente = gBdFuncoesDiversas.gDrTabelaAzure.Item("Email do Remetente")

        xLocal = 5
        pEmailPadrao.Assunto = gBdFuncoesDiversas.gDrTabelaAzure.Item("Assunto")

        xLocal = 6
        pEmailPadrao.TextoEmail = gBdFuncoesDiversas.gDrTabelaAzure.Item("Texto do Email")

    End Sub
    ''' <summary>
    ''' Returns True only when LocalizarRegistroAzure reports a record. Only in that case, and only
    ''' when pAtribuiValor is set, are values copied into Me.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean,
                           ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        Dim xRetorno As Boolean = False
        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha,
                                                Me.GetType.Name & ":Localizar:") Then
            xRetorno = True
            If pAtribuiValor Then
                AtribuiValor()
                ' Closing has to follow AtribuiValor, which reads from the open reader.
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
        Return xRetorno
    End Function

    ''' <summary>
    ''' pCondicao and pTipoOrdem are appended as given, so each must be empty or a complete WHERE or
    ''' ORDER BY clause.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)

        sbSQL.Clear()

        sbSQL.Append("SELECT  Competencia, [Tipo de Sped], [Codigo do Tipo de Email], [Email do Remetente], Assunto, [Texto do Email]")
        sbSQL.Append(" FROM EmailPadrao")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

    ''' <summary>
    ''' This column list must stay in step with PreparaSbSQL and both AtribuiValor overloads, which
    ''' read these columns by name.
    ''' </summary>
    Public Function ObtenhaSelectPadrao() As String
        Dim oSql As New StringBuilder
        oSql.Append("SELECT  Competencia, [Tipo de Sped], [Codigo do Tipo de Email], [Email do Remetente], Assunto, [Texto do Email]")
        oSql.Append(" FROM EmailPadrao")

        Return oSql.ToString()

    End Function

End Class
