Imports System.Data.SqlClient

Imports Npgsql
Imports System.Text

Public Class cBdFuncoesDiversas

    ''' <summary>
    ''' Dialect codes stored as a Byte, with values 1 to 6. The formatting subs below act only on
    ''' Access, SqlServer and SqlAzure, and TrocaColchete acts only on PostgreSQL. Any other value
    ''' passed to them appends or changes nothing.
    ''' </summary>
    Public Enum lBancoDados As Byte
        Access = 1
        SqlServer = 2
        PostgreSQL = 3
        MySql = 4
        Oracle = 5
        SqlAzure = 6
    End Enum

    ''' <summary>
    ''' Public defaults for the dialect argument, one holding SqlAzure and the other SqlServer.
    ''' Callers can pass them as pTipoBD to pick the matching boolean, date and text formatting.
    ''' </summary>
    Public bdEnumAzure As lBancoDados = lBancoDados.SqlAzure
    Public bdEnumSgp As lBancoDados = lBancoDados.SqlServer

    Public Property gSQL As String

    '-----------------------Funções para conexão SQL Azure-------------------
    Public Property gStringConexaoAzure As String
    ''' <summary>
    ''' None of the methods here open a connection. Each connection must already be open before any
    ''' Executa or Localizar call on it; otherwise ADO.NET raises an error, which the calling method
    ''' catches and writes to the log.
    ''' </summary>
    Public Property gStringConexaoAzureMobile As String
    'Conn
    Public Property gConnAzure As SqlClient.SqlConnection
    ''' <summary>
    ''' Connections, commands and readers come in sets with the same suffix. The Executa, Localizar
    ''' and FechaCmdDataReader methods for a suffix touch only that suffix's connection, command and
    ''' reader. Azure and AzureMobile use SqlClient; Sfa, Sgp and SgpNuvem use OleDb.
    ''' </summary>
    Public Property gConnAzureMobile As SqlClient.SqlConnection
    Public Property gConnSfa As OleDb.OleDbConnection

    Public Property gConnSgp As OleDb.OleDbConnection
    Public Property gConnSgpNuvem As OleDb.OleDbConnection
    Public Property gConnPostgre As NpgsqlConnection

    'Cmd
    Public Property gCmdAzure As SqlClient.SqlCommand
    ''' <summary>
    ''' Each Executa or Localizar call replaces the stored command with a new one without disposing
    ''' the previous one. Only the FechaCmdDataReader methods dispose a command, and they act on
    ''' whichever command the field holds at that moment.
    ''' </summary>
    Public Property gCmdAzureMobile As SqlClient.SqlCommand
    Public Property gCmdSfa As OleDb.OleDbCommand
    Public Property gCmdSgp As OleDb.OleDbCommand
    Public Property gCmdSgpNuvem As OleDb.OleDbCommand
    'DataReader
    Public Property gDrTabelaAzure As SqlClient.SqlDataReader
    ''' <summary>
    ''' Readers opened by the Localizar methods are kept here so the caller can read columns after
    ''' the call returns. The caller must close them with the matching FechaCmdDataReader method
    ''' once it has finished reading.
    ''' </summary>
    Public Property gDrTabelaAzureMobile As SqlClient.SqlDataReader
    Public Property gDrTabelaSfa As OleDb.OleDbDataReader
    Public Property gDrTabelaSgp As OleDb.OleDbDataReader
    Public Property gDrTabelaSgpNuvem As OleDb.OleDbDataReader

    ''' <summary>
    ''' Runs pSQL with ExecuteNonQuery on the Azure connection and returns True only when at least
    ''' one row is affected. An UPDATE or DELETE that matches nothing reports 0, and other
    ''' statements report -1; both give False and an "Erro/a" log entry with an empty description.
    ''' An exception gives False and an "Erro/b" entry carrying Err.Description and the SQL. pSQL is
    ''' passed ByRef but is not changed.
    ''' </summary>
    Public Function ExecutaCmdAzure(ByRef pSQL As String, ByVal pClasseRotinaOrigem As String) As Boolean
        ExecutaCmdAzure = False
        Try
            gCmdAzure = New SqlClient.SqlCommand(pSQL, gConnAzure)
            If gCmdAzure.ExecuteNonQuery > 0 Then
                ExecutaCmdAzure = True
            Else
                gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:ExecutaCmdAzure " & pClasseRotinaOrigem & " - Erro/a", "", pSQL)
            End If
        Catch
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:ExecutaCmdAzure " & pClasseRotinaOrigem & " - Erro/b", Err.Description, pSQL)
        End Try
    End Function

    ''' <summary>
    ''' Runs the statement the same way as ExecutaCmdAzure but returns the affected-row count
    ''' itself. A result of 0 can mean no matching rows or a caught and logged failure, and -1 comes
    ''' back for statements other than INSERT, UPDATE or DELETE. A success that affects zero rows
    ''' writes no log entry.
    ''' </summary>
    Public Function ExecutaCmdAzureQtd(ByRef pSQL As String, ByVal pClasseRotinaOrigem As String) As Integer
        ExecutaCmdAzureQtd = 0
        Try
            gCmdAzure = New SqlClient.SqlCommand(pSQL, gConnAzure)
            ExecutaCmdAzureQtd = gCmdAzure.ExecuteNonQuery
        Catch
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:ExecutaCmdAzureQtd " & pClasseRotinaOrigem & " - Erro", Err.Description, pSQL)
        End Try
    End Function


    ''' <summary>
    ''' Mirrors ExecutaCmdAzure on the mobile connection and its own command field. It returns True
    ''' for one or more affected rows, logs "Erro/a" for 0 or -1, and logs "Erro/b" with the error
    ''' text on an exception.
    ''' </summary>
    Public Function ExecutaCmdAzureMobile(ByRef pSQL As String, ByVal pClasseRotinaOrigem As String) As Boolean
        ExecutaCmdAzureMobile = False
        Try
            gCmdAzureMobile = New SqlClient.SqlCommand(pSQL, gConnAzureMobile)
            If gCmdAzureMobile.ExecuteNonQuery > 0 Then
                ExecutaCmdAzureMobile = True
            Else
                gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:ExecutaCmdAzureMobile " & pClasseRotinaOrigem & " - Erro/a", "", pSQL)
            End If
        Catch
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:ExecutaCmdAzureMobile " & pClasseRotinaOrigem & " - Erro/b", Err.Description, pSQL)
        End Try
    End Function

    ''' <summary>
    ''' Same True/False rule as ExecutaCmdAzure, but over OleDb on the Sfa connection. Its log
    ''' entries carry only pClasseRotinaOrigem plus "Erro/a" or "Erro/b", without this class and
    ''' method name.
    ''' </summary>
    Public Function ExecutaCmdSfa(ByRef pSQL As String, ByVal pClasseRotinaOrigem As String) As Boolean
        ExecutaCmdSfa = False
        Try
            gCmdSfa = New OleDb.OleDbCommand(pSQL, gConnSfa)
            If gCmdSfa.ExecuteNonQuery > 0 Then
                ExecutaCmdSfa = True
            Else
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - Erro/a", "", pSQL)
            End If
        Catch
            gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - Erro/b", Err.Description, pSQL)
        End Try
    End Function

    ''' <summary>
    ''' Same rule on the Sgp OleDb connection; log entries are prefixed only by pClasseRotinaOrigem.
    ''' </summary>
    Public Function ExecutaCmdSgp(ByRef pSQL As String, ByVal pClasseRotinaOrigem As String) As Boolean
        ExecutaCmdSgp = False
        Try
            gCmdSgp = New OleDb.OleDbCommand(pSQL, gConnSgp)
            If gCmdSgp.ExecuteNonQuery > 0 Then
                ExecutaCmdSgp = True
            Else
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - Erro/a", "", pSQL)
            End If
        Catch
            gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - Erro/b", Err.Description, pSQL)
        End Try
    End Function


    ''' <summary>
    ''' Same rule on the SgpNuvem OleDb connection; log entries are prefixed only by
    ''' pClasseRotinaOrigem.
    ''' </summary>
    Public Function ExecutaCmdSgpNuvem(ByRef pSQL As String, ByVal pClasseRotinaOrigem As String) As Boolean
        ExecutaCmdSgpNuvem = False
        Try
            gCmdSgpNuvem = New OleDb.OleDbCommand(pSQL, gConnSgpNuvem)
            If gCmdSgpNuvem.ExecuteNonQuery > 0 Then
                ExecutaCmdSgpNuvem = True
            Else
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - Erro/a", "", pSQL)
            End If
        Catch
            gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - Erro/b", Err.Description, pSQL)
        End Try
    End Function

    ''' <summary>
    ''' Closes the Azure reader, disposes the Azure command, or both, as the two flags ask, and
    ''' returns True if at least one was done. The reader is reached through gBdFuncoesDiversas
    ''' rather than Me, while the command is this instance's own field. Neither step closes the
    ''' connection. Any exception is caught and logged, and it turns the result to False even when
    ''' the reader was already closed.
    ''' </summary>
    Public Function FechaCmdDataReaderAzure(ByVal pFechaCmd As Boolean, pFechaDataReader As Boolean) As Boolean
        FechaCmdDataReaderAzure = False
        Try
            If pFechaDataReader = True Then
                ' The Nothing check lets this run safely before any reader has been opened.
                If Not gBdFuncoesDiversas.gDrTabelaAzure Is Nothing Then
                    gBdFuncoesDiversas.gDrTabelaAzure.Close()
                    FechaCmdDataReaderAzure = True
                End If
            End If

            ' There is no Nothing check here. Calling with pFechaCmd True before the first Executa
            ' or Localizar call therefore ends in the Catch branch and returns False.
            If pFechaCmd = True Then
                gCmdAzure.Dispose()
                FechaCmdDataReaderAzure = True
            End If

        Catch
            FechaCmdDataReaderAzure = False
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:FechaCmdDataReaderAzure - Erro", Err.Description, "")
        End Try
    End Function

    ''' <summary>
    ''' Same closing rules as FechaCmdDataReaderAzure, applied to the mobile reader and command.
    ''' </summary>
    Public Function FechaCmdDataReaderAzureMobile(ByVal pFechaCmd As Boolean, pFechaDataReader As Boolean) As Boolean
        FechaCmdDataReaderAzureMobile = False
        Try
            If pFechaDataReader = True Then
                If Not gBdFuncoesDiversas.gDrTabelaAzureMobile Is Nothing Then
                    gBdFuncoesDiversas.gDrTabelaAzureMobile.Close()
                    FechaCmdDataReaderAzureMobile = True
                End If
            End If

            If pFechaCmd = True Then
                gCmdAzureMobile.Dispose()
                FechaCmdDataReaderAzureMobile = True
            End If

        Catch
            FechaCmdDataReaderAzureMobile = False
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:FechaCmdDataReaderAzureMobile - Erro", Err.Description, "")
        End Try
    End Function


    ''' <summary>
    ''' Same closing rules as FechaCmdDataReaderAzure, applied to the Sfa reader and command.
    ''' </summary>
    Public Function FechaCmdDataReaderSfa(ByVal pFechaCmd As Boolean, pFechaDataReader As Boolean) As Boolean
        FechaCmdDataReaderSfa = False
        Try
            If pFechaDataReader = True Then
                If Not gBdFuncoesDiversas.gDrTabelaSfa Is Nothing Then
                    gBdFuncoesDiversas.gDrTabelaSfa.Close()
                    FechaCmdDataReaderSfa = True
                End If
            End If

            If pFechaCmd = True Then
                gCmdSfa.Dispose()
                FechaCmdDataReaderSfa = True
            End If

        Catch
            FechaCmdDataReaderSfa = False
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:FechaCmdDataReaderSfa - Erro", Err.Description, "")
        End Try
    End Function
    ''' <summary>
    ''' Same closing rules as FechaCmdDataReaderAzure, applied to the Sgp reader and command.
    ''' </summary>
    Public Function FechaCmdDataReaderSgp(ByVal pFechaCmd As Boolean, pFechaDataReader As Boolean) As Boolean
        FechaCmdDataReaderSgp = False
        Try
            If pFechaDataReader = True Then
                If Not gBdFuncoesDiversas.gDrTabelaSgp Is Nothing Then
                    gBdFuncoesDiversas.gDrTabelaSgp.Close()
                    FechaCmdDataReaderSgp = True
                End If
            End If

            If pFechaCmd = True Then
                gCmdSgp.Dispose()
                FechaCmdDataReaderSgp = True
            End If

        Catch
            FechaCmdDataReaderSgp = False
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:FechaCmdDataReaderSgp - Erro", Err.Description, "")
        End Try
    End Function


    ''' <summary>
    ''' Same closing rules as FechaCmdDataReaderAzure, applied to the SgpNuvem reader and command.
    ''' </summary>
    Public Function FechaCmdDataReaderSgpNuvem(ByVal pFechaCmd As Boolean, pFechaDataReader As Boolean) As Boolean
        FechaCmdDataReaderSgpNuvem = False
        Try
            If pFechaDataReader = True Then
                If Not gBdFuncoesDiversas.gDrTabelaSgpNuvem Is Nothing Then
                    gBdFuncoesDiversas.gDrTabelaSgpNuvem.Close()
                    FechaCmdDataReaderSgpNuvem = True
                End If
            End If

            If pFechaCmd = True Then
                gCmdSgpNuvem.Dispose()
                FechaCmdDataReaderSgpNuvem = True
            End If

        Catch
            FechaCmdDataReaderSgpNuvem = False
            gFuncoesDiversas.CriaLog("cBdFuncoesDiversas:FechaCmdDataReaderSgpNuvem - Erro", Err.Description, "")
        End Try
    End Function


    ''' <summary>
    ''' Rewrites the shared sbSQL builder in place so the query returns at most pQtdRegistro rows.
    ''' It replaces the first "SELECT" found (any case, anywhere in the text) with "SELECT TOP n";
    ''' for example, "select Nome from Cliente" with 5 becomes "SELECT TOP 5 Nome from Cliente".
    ''' Text without SELECT is left untouched. A second call on the same statement finds the SELECT
    ''' again and inserts another TOP, so call it once per built statement.
    ''' </summary>
    Public Sub LimitaQuantidadeRegistroSQL(ByVal pQtdRegistro As Int16)
        '--- Formata o registro conforme o banco de dados ---'
        Dim vPos As Integer = sbSQL.ToString().IndexOf("SELECT", System.StringComparison.OrdinalIgnoreCase)
        ' Remove(vPos, 6) drops exactly the six letters of the matched keyword. Its original case
        ' is lost, and uppercase text is inserted at the same position.
        If vPos >= 0 Then sbSQL.Remove(vPos, 6).Insert(vPos, "SELECT TOP " & pQtdRegistro)
    End Sub

    ''' <summary>
    ''' Runs the query in sbSQL on the Azure connection and leaves its reader in gDrTabelaAzure.
    ''' With pLeRegistro True it reads the first row and returns True only if one exists. With
    ''' pLeRegistro False it returns True as soon as the reader opens, positioned before the first
    ''' row. On an exception it logs the SQL with the caller name, closes the command and reader,
    ''' and returns False.
    ''' </summary>
    Public Function LocalizarRegistroAzure(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean, ByVal pClasseRotinaOrigem As String) As Boolean
        LocalizarRegistroAzure = False
        ' A limit of 0 or less leaves the statement as built. A positive limit rewrites sbSQL
        ' before it runs, and the rewritten text stays in the builder after the call.
        If pQtdRegistro > 0 Then LimitaQuantidadeRegistroSQL(pQtdRegistro)
        Try
            Try
                'pAtribuiValor (False/True) ==> Executa SQL de Insert, Update e Delete
                gCmdAzure = New SqlClient.SqlCommand(sbSQL.ToString(), gConnAzure)
                ' ExecuteReader replaces the reader field. If it throws, the field still holds the
                ' previous reader, and that is the one the Catch below closes.
                gDrTabelaAzure = gCmdAzure.ExecuteReader()
                If pLeRegistro Then
                    ' On True the reader stays on the first row, so the caller can read its
                    ' columns directly unless the Finally below closes it.
                    If gDrTabelaAzure.Read() Then
                        LocalizarRegistroAzure = True
                    Else
                        ' No row was found: the command and reader are closed at once, so the
                        ' caller gets False with nothing left open.
                        FechaCmdDataReaderAzure(True, True)
                    End If
                Else
                    LocalizarRegistroAzure = True
                End If
            Catch
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - cBdFuncoesDiversas:LocalizarRegistroAzure - Erro", Err.Description, sbSQL.ToString)
                FechaCmdDataReaderAzure(True, True)
            End Try
        Finally
            ' With pFecha True and pAtribuiValor False, the command and reader are closed even
            ' after success, so only the existence result survives. With pAtribuiValor True or
            ' pFecha False, the reader stays open and the caller must close it with
            ' FechaCmdDataReaderAzure. On the no-row and error paths this repeats a close that
            ' already happened.
            If pFecha And Not pAtribuiValor Then FechaCmdDataReaderAzure(True, True)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as LocalizarRegistroAzure on the mobile connection, leaving the reader in
    ''' gDrTabelaAzureMobile under the same open and close rules.
    ''' </summary>
    Public Function LocalizarRegistroAzureMobile(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean, ByVal pClasseRotinaOrigem As String) As Boolean
        LocalizarRegistroAzureMobile = False
        If pQtdRegistro > 0 Then LimitaQuantidadeRegistroSQL(pQtdRegistro)
        Try
            Try
                'pAtribuiValor (False/True) ==> Executa SQL de Insert, Update e Delete
                gCmdAzureMobile = New SqlClient.SqlCommand(sbSQL.ToString(), gConnAzureMobile)
                gDrTabelaAzureMobile = gCmdAzureMobile.ExecuteReader()
                If pLeRegistro Then
                    If gDrTabelaAzureMobile.Read() Then
                        LocalizarRegistroAzureMobile = True
                    Else
                        FechaCmdDataReaderAzureMobile(True, True)
                    End If
                Else
                    LocalizarRegistroAzureMobile = True
                End If
            Catch
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - cBdFuncoesDiversas:LocalizarRegistroAzureMobile - Erro", Err.Description, sbSQL.ToString)
                FechaCmdDataReaderAzureMobile(True, True)
            End Try
        Finally
            ' Same rule as the Azure version: close after success only when pFecha is True and
            ' pAtribuiValor is False; otherwise the caller owns the open reader.
            If pFecha And Not pAtribuiValor Then FechaCmdDataReaderAzureMobile(True, True)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as LocalizarRegistroAzure on the Sgp OleDb connection, with the reader kept in
    ''' gDrTabelaSgp.
    ''' </summary>
    Public Function LocalizarRegistroSgp(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean, ByVal pClasseRotinaOrigem As String) As Boolean
        LocalizarRegistroSgp = False
        If pQtdRegistro > 0 Then LimitaQuantidadeRegistroSQL(pQtdRegistro)
        Try
            Try
                'pAtribuiValor (False/True) ==> Executa SQL de Insert, Update e Delete
                gCmdSgp = New OleDb.OleDbCommand(sbSQL.ToString(), gConnSgp)
                gDrTabelaSgp = gCmdSgp.ExecuteReader()
                If pLeRegistro Then
                    If gDrTabelaSgp.Read() Then
                        LocalizarRegistroSgp = True
                    Else
                        FechaCmdDataReaderSgp(True, True)
                    End If
                Else
                    LocalizarRegistroSgp = True
                End If
            Catch
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - cBdFuncoesDiversas:LocalizarRegistroSgp - Erro", Err.Description, sbSQL.ToString)
                FechaCmdDataReaderSgp(True, True)
            End Try
        Finally
            ' Same rule: close here only when pFecha is True and pAtribuiValor is False; otherwise
            ' the caller must call FechaCmdDataReaderSgp.
            If pFecha And Not pAtribuiValor Then FechaCmdDataReaderSgp(True, True)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as LocalizarRegistroAzure on the Sfa OleDb connection, with the reader kept in
    ''' gDrTabelaSfa.
    ''' </summary>
    Public Function LocalizarRegistroSfa(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean, ByVal pClasseRotinaOrigem As String) As Boolean
        LocalizarRegistroSfa = False
        If pQtdRegistro > 0 Then LimitaQuantidadeRegistroSQL(pQtdRegistro)
        Try
            Try
                'pAtribuiValor (False/True) ==> Executa SQL de Insert, Update e Delete
                gCmdSfa = New OleDb.OleDbCommand(sbSQL.ToString(), gConnSfa)
                gDrTabelaSfa = gCmdSfa.ExecuteReader()
                If pLeRegistro Then
                    If gDrTabelaSfa.Read() Then
                        LocalizarRegistroSfa = True
                    Else
                        FechaCmdDataReaderSfa(True, True)
                    End If
                Else
                    LocalizarRegistroSfa = True
                End If
            Catch
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - cBdFuncoesDiversas:LocalizarRegistroSfa - Erro", Err.Description, sbSQL.ToString)
                FechaCmdDataReaderSfa(True, True)
            End Try
        Finally
            ' Same rule: close here only when pFecha is True and pAtribuiValor is False; otherwise
            ' the caller must call FechaCmdDataReaderSfa.
            If pFecha And Not pAtribuiValor Then FechaCmdDataReaderSfa(True, True)
        End Try
    End Function

    ''' <summary>
    ''' Same flow as LocalizarRegistroAzure on the SgpNuvem OleDb connection, with the reader kept
    ''' in gDrTabelaSgpNuvem.
    ''' </summary>
    Public Function LocalizarRegistroSgpNuvem(ByVal pQtdRegistro As Int16, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean, ByVal pClasseRotinaOrigem As String) As Boolean
        LocalizarRegistroSgpNuvem = False
        If pQtdRegistro > 0 Then LimitaQuantidadeRegistroSQL(pQtdRegistro)
        Try
            Try
                'pAtribuiValor (False/True) ==> Executa SQL de Insert, Update e Delete
                gCmdSgpNuvem = New OleDb.OleDbCommand(sbSQL.ToString(), gConnSgpNuvem)
                gDrTabelaSgpNuvem = gCmdSgpNuvem.ExecuteReader()
                If pLeRegistro Then
                    If gDrTabelaSgpNuvem.Read() Then
                        LocalizarRegistroSgpNuvem = True
                    Else
                        FechaCmdDataReaderSgpNuvem(True, True)
                    End If
                Else
                    LocalizarRegistroSgpNuvem = True
                End If
            Catch
                gFuncoesDiversas.CriaLog(pClasseRotinaOrigem & " - cBdFuncoesDiversas:LocalizarRegistroSgpNuvem - Erro", Err.Description, sbSQL.ToString)
                FechaCmdDataReaderSgpNuvem(True, True)
            End Try
        Finally
            ' Same rule: close here only when pFecha is True and pAtribuiValor is False; otherwise
            ' the caller must call FechaCmdDataReaderSgpNuvem.
            If pFecha And Not pAtribuiValor Then FechaCmdDataReaderSgpNuvem(True, True)
        End Try
    End Function

    ''' <summary>
    ''' Appends a boolean value and a fixed piece of SQL text to sbSQL for the given dialect.
    ''' pDelimitador sets the order: with 1, pString1 is the value and pString2 is appended after
    ''' it; with 2, pString1 goes first and pString2 is the value. Any other pDelimitador appends
    ''' nothing. Example: (2, "Ativo = ", "True", SqlServer) appends "Ativo = 1".
    ''' </summary>
    Public Sub sqlBoleanoSB(ByVal pDelimitador As Int16, ByVal pString1 As String, ByVal pString2 As String, ByVal pTipoBD As lBancoDados)

        Select Case pTipoBD
            ' Access receives the value text unchanged, so it must already be a boolean literal
            ' that Access accepts.
            Case lBancoDados.Access
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append(pString2)
                End If

            Case lBancoDados.SqlServer
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    ' Only the exact text "True" becomes 1; any other text, such as "False",
                    ' becomes 0.
                    If pString1 = "True" Then
                        sbSQL.Append(1)
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append(0)
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "True" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("1")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("0")
                    End If
                End If
            ' Same mapping as SqlServer: "True" becomes 1 and any other text becomes 0.
            Case lBancoDados.SqlAzure
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "True" Then
                        sbSQL.Append(1)
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append(0)
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "True" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("1")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("0")
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Appends a date literal without a time part, plus SQL text, in the same pDelimitador order as
    ''' sqlBoleanoSB. The text "00:00:00" marks an empty date and is written as Null. Any other
    ''' value is parsed with CDate, which follows the current culture and throws on text that is not
    ''' a date; nothing here catches that. Access gets #MM/dd/yyyy#, SqlServer 'dd/MM/yyyy' and
    ''' SqlAzure 'yyyy/MM/dd', so day and month order differ by dialect.
    ''' </summary>
    Public Sub sqlDataSB(ByVal pDelimitador As Int16, ByVal pString1 As String, ByVal pString2 As String, ByVal pTipoBD As lBancoDados)

        Select Case pTipoBD
            Case lBancoDados.Access
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    ' The check is a text comparison made before CDate runs, so only this exact
                    ' string gives Null. A date carrying a time part is formatted with the time
                    ' dropped.
                    If pString1 = "00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("#")
                        sbSQL.Append(Format(CDate(pString1), "MM/dd/yyyy"))
                        sbSQL.Append("#")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("#")
                        sbSQL.Append(Format(CDate(pString2), "MM/dd/yyyy"))
                        sbSQL.Append("#")
                    End If
                End If

            Case lBancoDados.SqlServer
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString1), "dd/MM/yyyy"))
                        sbSQL.Append("'")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString2), "dd/MM/yyyy"))
                        sbSQL.Append("'")
                    End If
                End If
            Case lBancoDados.SqlAzure
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    ' Azure also treats "01/01/0001 00:00:00" as empty. That is how an unset Date
                    ' reads under a day-first culture, so such values become Null rather than year
                    ' 1.
                    If pString1 = "00:00:00" Or pString1 = "01/01/0001 00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString1), "yyyy/MM/dd"))
                        sbSQL.Append("'")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Or pString2 = "01/01/0001 00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString2), "yyyy/MM/dd"))
                        sbSQL.Append("'")
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Appends a time literal in HH:mm:ss, plus SQL text, in the same pDelimitador order. Access
    ''' wraps the time in # and the other two dialects in single quotes, and any date part in the
    ''' input is dropped. The exact text "00:00:00" becomes Null, so midnight given in that form is
    ''' stored as Null. Example: (1, "14:05:09", ", ", SqlServer) appends "'14:05:09', ".
    ''' </summary>
    Public Sub sqlHoraSB(ByVal pDelimitador As Int16, ByVal pString1 As String, ByVal pString2 As String, ByVal pTipoBD As lBancoDados)

        Select Case pTipoBD

            Case lBancoDados.Access
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("#")
                        ' HH writes hours in 24-hour form, 0 to 23, whatever clock notation the
                        ' input used.
                        sbSQL.Append(Format(CDate(pString1), "HH:mm:ss"))
                        sbSQL.Append("#")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("#")
                        sbSQL.Append(Format(CDate(pString2), "HH:mm:ss"))
                        sbSQL.Append("#")
                    End If
                End If

            Case lBancoDados.SqlServer
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString1), "HH:mm:ss"))
                        sbSQL.Append("'")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString2), "HH:mm:ss"))
                        sbSQL.Append("'")
                    End If
                End If
            Case lBancoDados.SqlAzure
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString1), "HH:mm:ss"))
                        sbSQL.Append("'")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString2), "HH:mm:ss"))
                        sbSQL.Append("'")
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Appends a full date-and-time literal, plus SQL text, in the same pDelimitador order. The
    ''' literal is built from two Format calls joined by a space: Access gets #MM/dd/yyyy HH:mm:ss#,
    ''' SqlServer 'dd/MM/yyyy HH:mm:ss' and SqlAzure 'yyyy/MM/dd HH:mm:ss'. "00:00:00" gives Null in
    ''' all three. Only SqlAzure also maps "01/01/0001 00:00:00" to Null; Access and SqlServer parse
    ''' that text and write it as a value.
    ''' </summary>
    Public Sub sqlDataHoraSB(ByVal pDelimitador As Int16, ByVal pString1 As String, ByVal pString2 As String, ByVal pTipoBD As lBancoDados)

        Select Case pTipoBD

            Case lBancoDados.Access
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("#")
                        ' CDate runs separately for the date part and the time part, and both
                        ' calls parse the same input text.
                        sbSQL.Append(Format(CDate(pString1), "MM/dd/yyyy"))
                        sbSQL.Append(" ")
                        sbSQL.Append(Format(CDate(pString1), "HH:mm:ss"))
                        sbSQL.Append("#")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("#")
                        sbSQL.Append(Format(CDate(pString2), "MM/dd/yyyy"))
                        sbSQL.Append(" ")
                        sbSQL.Append(Format(CDate(pString2), "HH:mm:ss"))
                        sbSQL.Append("#")
                    End If
                End If

            Case lBancoDados.SqlServer
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString1), "dd/MM/yyyy"))
                        sbSQL.Append(" ")
                        sbSQL.Append(Format(CDate(pString1), "HH:mm:ss"))
                        sbSQL.Append("'")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString2), "dd/MM/yyyy"))
                        sbSQL.Append(" ")
                        sbSQL.Append(Format(CDate(pString2), "HH:mm:ss"))
                        sbSQL.Append("'")
                    End If
                End If
            Case lBancoDados.SqlAzure
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    If pString1 = "00:00:00" Or pString1 = "01/01/0001 00:00:00" Then
                        sbSQL.Append("Null")
                        sbSQL.Append(pString2)
                    Else
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString1), "yyyy/MM/dd"))
                        sbSQL.Append(" ")
                        sbSQL.Append(Format(CDate(pString1), "HH:mm:ss"))
                        sbSQL.Append("'")
                        sbSQL.Append(pString2)
                    End If
                ElseIf pDelimitador = 2 Then
                    If pString2 = "00:00:00" Or pString2 = "01/01/0001 00:00:00" Then
                        sbSQL.Append(pString1)
                        sbSQL.Append("Null")
                    Else
                        sbSQL.Append(pString1)
                        sbSQL.Append("'")
                        sbSQL.Append(Format(CDate(pString2), "yyyy/MM/dd"))
                        sbSQL.Append(" ")
                        sbSQL.Append(Format(CDate(pString2), "HH:mm:ss"))
                        sbSQL.Append("'")
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Appends an integer, plus SQL text, in the same pDelimitador order; all three dialects
    ''' produce identical output. CInt parses by the current culture, rounds a fractional value to
    ''' the nearest integer with halves going to the even one, and throws on non-numeric text or
    ''' values outside Int32. Example: (2, "Codigo = ", "42", SqlServer) appends "Codigo = 42".
    ''' </summary>
    Public Sub sqlNumeroSB(ByVal pDelimitador As Int16, ByVal pString1 As String, ByVal pString2 As String, ByVal pTipoBD As lBancoDados)

        Select Case pTipoBD
            Case lBancoDados.Access
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    sbSQL.Append(CInt(pString1))
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append(CInt(pString2))
                End If

            Case lBancoDados.SqlServer
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    sbSQL.Append(CInt(pString1))
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append(CInt(pString2))
                End If
            Case lBancoDados.SqlAzure
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    sbSQL.Append(CInt(pString1))
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append(CInt(pString2))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Appends a single-quoted text literal, plus SQL text, in the same pDelimitador order; the
    ''' output is identical for the three dialects. Only the value goes through
    ''' VerificaCaracterEspecial, which doubles embedded quotes; the other argument is appended as
    ''' it is. Example: (2, "Nome = ", "d'agua", SqlAzure) appends "Nome = 'd''agua'".
    ''' </summary>
    Public Sub sqlTextoSB(ByVal pDelimitador As Int16, ByVal pString1 As String, ByVal pString2 As String, ByVal pTipoBD As lBancoDados)

        Select Case pTipoBD
            Case lBancoDados.Access
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    sbSQL.Append("'")
                    sbSQL.Append(VerificaCaracterEspecial(pString1))
                    sbSQL.Append("'")
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append("'")
                    sbSQL.Append(VerificaCaracterEspecial(pString2))
                    sbSQL.Append("'")
                End If

            Case lBancoDados.SqlServer
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    sbSQL.Append("'")
                    sbSQL.Append(VerificaCaracterEspecial(pString1))
                    sbSQL.Append("'")
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append("'")
                    sbSQL.Append(VerificaCaracterEspecial(pString2))
                    sbSQL.Append("'")
                End If
            Case lBancoDados.SqlAzure
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    sbSQL.Append("'")
                    sbSQL.Append(VerificaCaracterEspecial(pString1))
                    sbSQL.Append("'")
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    sbSQL.Append(pString1)
                    sbSQL.Append("'")
                    sbSQL.Append(VerificaCaracterEspecial(pString2))
                    sbSQL.Append("'")
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Appends a decimal with four fixed decimal places, plus SQL text, in the same pDelimitador
    ''' order. CDec parses by the current culture, and Format pads positives to ten integer digits
    ''' and negatives to nine after the minus sign, rounding to four decimals. Commas are then
    ''' turned into dots, so a comma-decimal culture still yields a dot. Example: 12,5 becomes
    ''' "0000000012,5000" and then "0000000012.5000"; -3,25 becomes "-000000003.2500".
    ''' </summary>
    Public Sub sqlValorSB(ByVal pDelimitador As Int16, ByVal pString1 As String, ByVal pString2 As String, ByVal pTipoBD As lBancoDados)
        ' A fresh builder for each call confines the comma replacement to the formatted number, so
        ' commas in the fixed SQL text stay intact.
        Dim vValor As New System.Text.StringBuilder()
        Select Case pTipoBD
            Case lBancoDados.Access
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    vValor.Append(Format(CDec(pString1), "0000000000.0000;-000000000.0000").ToString)
                    vValor.Replace(",", ".")
                    sbSQL.Append(vValor.ToString)
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    vValor.Append(Format(CDec(pString2), "0000000000.0000;-000000000.0000").ToString)
                    vValor.Replace(",", ".")
                    sbSQL.Append(pString1)
                    sbSQL.Append(vValor.ToString)
                End If

            Case lBancoDados.SqlServer
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    vValor.Append(Format(CDec(pString1), "0000000000.0000;-000000000.0000").ToString)
                    vValor.Replace(",", ".")
                    sbSQL.Append(vValor.ToString)
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    vValor.Append(Format(CDec(pString2), "0000000000.0000;-000000000.0000").ToString)
                    vValor.Replace(",", ".")
                    sbSQL.Append(pString1)
                    sbSQL.Append(vValor.ToString)
                End If
            Case lBancoDados.SqlAzure
                '--- Formata o registro conforme o banco de dados ---'
                If pDelimitador = 1 Then
                    vValor.Append(Format(CDec(pString1), "0000000000.0000;-000000000.0000").ToString)
                    vValor.Replace(",", ".")
                    sbSQL.Append(vValor.ToString)
                    sbSQL.Append(pString2)
                ElseIf pDelimitador = 2 Then
                    vValor.Append(Format(CDec(pString2), "0000000000.0000;-000000000.0000").ToString)
                    vValor.Replace(",", ".")
                    sbSQL.Append(pString1)
                    sbSQL.Append(vValor.ToString)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Returns the text with every single quote doubled, so it can sit inside a quoted SQL literal;
    ''' "d'agua" becomes "d''agua". Characters are copied one at a time through 1-based Mid. The
    ''' Int16 counter makes input longer than 32767 characters throw OverflowException, and Nothing
    ''' input throws on .Length.
    ''' </summary>
    Public Function VerificaCaracterEspecial(ByVal pString As String) As String
        Dim vRetorno As String = ""
        Dim i As Int16

        For i = 1 To pString.Length
            vRetorno += Mid(pString, i, 1)
            If Mid(pString, i, 1) = "'" Then
                vRetorno += "'"
            End If
        Next
        VerificaCaracterEspecial = vRetorno
    End Function

    ''' <summary>
    ''' For PostgreSQL only, turns bracketed names into double-quoted lowercase names, so "SELECT
    ''' [NomeCliente] FROM [Pedido]" becomes SELECT "nomecliente" FROM "pedido". Every other dialect
    ''' gets the text back unchanged at once. Each replacement keeps the string length, so positions
    ''' already found stay valid while the loop runs.
    ''' </summary>
    Public Function TrocaColchete(ByVal pString As String, ByVal pTipoBD As lBancoDados) As String
        If pTipoBD <> lBancoDados.PostgreSQL Then
            TrocaColchete = pString
            Exit Function
        End If

        Dim I As Int16
        ' vInicio holds the position just after the last "[" seen, and 0 means none yet. A "]"
        ' that comes before any "[" is replaced by a quote without lowercasing anything.
        Dim vInicio As Int16 = 0

        If pTipoBD = lBancoDados.PostgreSQL Then
            ' Len and Mid use 1-based positions, and the Int16 counter limits the input to 32767
            ' characters.
            For I = 1 To Len(pString)
                If Mid(pString, I, 1) = "[" Then
                    Mid(pString, I, 1) = """"
                    vInicio = I + 1
                ElseIf Mid(pString, I, 1) = "]" Then
                    Mid(pString, I, 1) = """"
                    ' The Mid statement overwrites I - vInicio characters starting at vInicio,
                    ' which is the name between the brackets. For "[Ab]" at positions 1 to 4,
                    ' vInicio is 2 and the length 2 covers "Ab". vInicio is not reset afterwards,
                    ' so a later "]" with no new "[" lowercases everything back to the last "[".
                    If vInicio > 0 Then Mid(pString, vInicio, I - vInicio) = LCase(Mid(pString, vInicio, I - vInicio))
                End If
            Next
            TrocaColchete = pString
        Else
            TrocaColchete = pString
        End If
    End Function
End Class
