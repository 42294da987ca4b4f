' Stand-in for Microsoft SQL Server, which this machine lacks: a small TDS 7.4 server on 127.0.0.1:1433
' (another port as the first argument) that hands every statement on to PostgreSQL on 127.0.0.1:5432
' through Npgsql. The catalog named at login is the PostgreSQL database of the same name (lower case),
' opened with the login's user and password. It speaks what System.Data.SqlClient uses: PRELOGIN (no
' encryption), LOGIN7, SQL batches, sp_executesql RPC calls, transaction requests and attention, and it
' answers with the column types that PostgreSQL reports. It rewrites only the T-SQL that the programs
' send: [Names] to "names", TOP n to LIMIT n, @parameters to $n, INFORMATION_SCHEMA.TABLES to the
' catalog's own tables, table.column in the ORDER BY of a UNION to the bare column. Once per database it creates the function ISNULL, the operators and the cast that let text + text,
' bit (boolean) columns compared with and set to 1/0, and text compared with a number work. Every
' session uses DateStyle 'ISO, DMY', so 'yyyy/MM/dd' and 'dd/MM/yyyy' literals both read right.
Module SqlServer
    Private ReadOnly lBancosPreparados As New HashSet(Of String)

    ' Run once per database. Operators that exist already are left as they are.
    Private Const PreparaSQL As String =
        "CREATE OR REPLACE FUNCTION public.isnull(anyelement, anyelement) RETURNS anyelement LANGUAGE sql IMMUTABLE AS 'SELECT COALESCE($1, $2)';" &
        "CREATE OR REPLACE FUNCTION public.tds_bool_igual(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 = ($2 <> 0)';" &
        "CREATE OR REPLACE FUNCTION public.tds_bool_diferente(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT $1 <> ($2 <> 0)';" &
        "CREATE OR REPLACE FUNCTION public.tds_texto_numero(text) RETURNS numeric LANGUAGE sql IMMUTABLE STRICT AS 'SELECT COALESCE(NULLIF(btrim($1), ''''), ''0'')::numeric';" &
        "CREATE OR REPLACE FUNCTION public.tds_texto_igual(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT public.tds_texto_numero($1) = $2';" &
        "CREATE OR REPLACE FUNCTION public.tds_texto_diferente(text, integer) RETURNS boolean LANGUAGE sql IMMUTABLE STRICT AS 'SELECT public.tds_texto_numero($1) <> $2';" &
        "DO $$ DECLARE d text; BEGIN FOREACH d IN ARRAY ARRAY[" &
        "'+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat)'," &
        "'= (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tds_bool_igual, NEGATOR = <>)'," &
        "'<> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tds_bool_diferente, NEGATOR = =)'," &
        "'= (LEFTARG = text, RIGHTARG = integer, FUNCTION = public.tds_texto_igual, NEGATOR = <>)'," &
        "'<> (LEFTARG = text, RIGHTARG = integer, FUNCTION = public.tds_texto_diferente, NEGATOR = =)'] LOOP " &
        "BEGIN EXECUTE 'CREATE OPERATOR public.' || d; EXCEPTION WHEN duplicate_function THEN NULL; END; END LOOP; END $$;" &
        "UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;"

    Sub Main(pArgs As String())
        Dim lPorta As Integer = If(pArgs.Length > 0, CInt(pArgs(0)), 1433)
        Dim lServidor As New TcpListener(IPAddress.Loopback, lPorta)
        lServidor.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & lPorta)
        Do
            Dim lSessao As New Sessao(lServidor.AcceptTcpClient())
            Dim lThread As New Threading.Thread(AddressOf lSessao.Atende) With {.IsBackground = True}
            lThread.Start()
        Loop
    End Sub

    ' Sets the session's DateStyle and prepares its database, once per database (by oid, as a reloaded
    ' database is a new one).
    Public Sub PreparaBanco(pConexao As NpgsqlConnection)
        Using lCmd As New NpgsqlCommand("SET DateStyle = 'ISO, DMY'; SELECT oid::text FROM pg_database WHERE datname = current_database()", pConexao)
            Dim lOid = CStr(lCmd.ExecuteScalar())
            SyncLock lBancosPreparados
                If lBancosPreparados.Add(lOid) Then
                    lCmd.CommandText = PreparaSQL
                    lCmd.ExecuteNonQuery()
                End If
            End SyncLock
        End Using
    End Sub
End Module

' One client connection: reads TDS messages, answers each with one tabular-result message.
Class Sessao
    Private Shared ReadOnly Fichas As New Regex("'(?:[^']|'')*'?|""[^""]*""?|\[[^\]]*\]?|--[^\n]*|/\*[\s\S]*?\*/|@@?\w+|\w+|\s+|.", RegexOptions.Compiled)
    Private Shared ReadOnly TabelasDoCatalogo As New Regex("\bINFORMATION_SCHEMA\.TABLES\b(\s+AS\s+\w+)?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly Base As New DateTime(1900, 1, 1)
    Private Shared UltimaTransacao As Long
    Private ReadOnly Cliente As TcpClient
    Private ReadOnly Rede As NetworkStream
    Private ReadOnly Resposta As New MemoryStream
    Private ReadOnly W As New BinaryWriter(Resposta)
    Private Pg As NpgsqlConnection
    Private TamanhoPacote As Integer = 4096
    Private Transacao As Long

    Public Sub New(pCliente As TcpClient)
        Cliente = pCliente
        Rede = pCliente.GetStream()
    End Sub

    Public Sub Atende()
        Try
            Do
                Dim lTipo, lStatus As Byte
                Dim lDados = LeMensagem(lTipo, lStatus)
                If lDados Is Nothing Then Exit Do
                Resposta.SetLength(0)
                ' Status 0x08: a pooled connection is reused, so an open transaction ends.
                If (lStatus And 8) <> 0 AndAlso Transacao <> 0 Then Transacao = 0 : Executa("ROLLBACK")
                Dim r As New BinaryReader(New MemoryStream(lDados))
                If lTipo = 1 OrElse lTipo = 3 OrElse lTipo = 14 Then r.ReadBytes(r.ReadInt32() - 4) ' ALL_HEADERS
                Select Case lTipo
                    Case 18 : PreLogin()
                    Case 16 : Login(lDados)
                    Case 1 : Lote(Encoding.Unicode.GetString(r.ReadBytes(lDados.Length)), Nothing, Nothing, False)
                    Case 3 : Rpc(r)
                    Case 14 : GerenciaTransacao(r)
                    Case 6 : Done(&HFD, &H20, 0, 0) ' attention: the request has been answered already
                End Select
                Envia()
            Loop
        Catch ex As Exception
            Console.WriteLine("Sessao: " & ex.Message)
        Finally
            Pg?.Dispose()
            Cliente.Close()
        End Try
    End Sub

    Private Function LeMensagem(ByRef pTipo As Byte, ByRef pStatus As Byte) As Byte()
        Dim lDados As New MemoryStream, lCab(7) As Byte
        pStatus = 0
        Do
            If Rede.ReadAtLeast(lCab, 8, False) < 8 Then Return Nothing
            pTipo = lCab(0) : pStatus = pStatus Or lCab(1)
            Dim lCorpo(lCab(2) * 256 + lCab(3) - 9) As Byte
            Rede.ReadExactly(lCorpo)
            lDados.Write(lCorpo)
        Loop Until (lCab(1) And 1) = 1
        Return lDados.ToArray()
    End Function

    Private Sub Envia()
        Dim lDados = Resposta.ToArray(), lPos = 0
        Do
            Dim n = Math.Min(TamanhoPacote - 8, lDados.Length - lPos)
            Dim lPacote(n + 7) As Byte
            lPacote(0) = 4 : lPacote(1) = If(lPos + n >= lDados.Length, 1, 0)
            lPacote(2) = (n + 8) >> 8 : lPacote(3) = (n + 8) And 255 : lPacote(6) = 1
            Buffer.BlockCopy(lDados, lPos, lPacote, 8, n)
            Rede.Write(lPacote)
            lPos += n
        Loop Until lPos >= lDados.Length
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS
        Dim lOpcoes = {New Byte() {16, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim lPos = lOpcoes.Length * 5 + 1
        For i = 0 To lOpcoes.Length - 1
            W.Write(CByte(i)) : W.Write(CByte(lPos >> 8)) : W.Write(CByte(lPos And 255))
            W.Write(CByte(0)) : W.Write(CByte(lOpcoes(i).Length))
            lPos += lOpcoes(i).Length
        Next
        W.Write(CByte(255))
        For Each lOpcao In lOpcoes : W.Write(lOpcao) : Next
    End Sub

    Private Sub Login(d As Byte())
        Dim Campo = Function(p As Integer) d.Skip(BitConverter.ToUInt16(d, p)).Take(BitConverter.ToUInt16(d, p + 2) * 2).ToArray()
        Dim lUsuario = Encoding.Unicode.GetString(Campo(40)), lBanco = Encoding.Unicode.GetString(Campo(68)).ToLowerInvariant()
        ' The password's bytes are XORed with 0xA5 after swapping their halves.
        Dim lSenha = Encoding.Unicode.GetString(Campo(44).Select(Function(b) CByte(((b Xor &HA5) << 4 Or (b Xor &HA5) >> 4) And 255)).ToArray())
        TamanhoPacote = Math.Max(512, BitConverter.ToInt32(d, 8))
        Try
            Dim lCs As New NpgsqlConnectionStringBuilder With {.Host = "127.0.0.1", .Port = 5432, .Database = If(lBanco = "", "postgres", lBanco),
                .Username = lUsuario, .Password = lSenha, .CommandTimeout = 0, .Pooling = False}
            Pg = New NpgsqlConnection(lCs.ConnectionString)
            Pg.Open()
            PreparaBanco(Pg)
        Catch ex As Exception
            Erro(18456, 14, "Login failed for user '" & lUsuario & "'. " & ex.Message)
            Done(&HFD, 2, 0, 0)
            Return
        End Try
        EnvChange(1, lBanco, "master")
        ' The collation reported is case-insensitive, but comparisons run in PostgreSQL, where
        ' text = text is case-sensitive by default: 'a' = 'A' is false here and true on SQL Server
        ' with this collation.
        EnvChange(7, New Byte() {9, 4, &HD0, 0, &H34}, New Byte() {}) ' collation Latin1_General_CI_AS
        EnvChange(2, "us_english", "")
        Token(&HAD, Sub()
                        W.Write(CByte(1)) : W.Write(New Byte() {&H74, 0, 0, 4}) ' TDS 7.4
                        BVar("Microsoft SQL Server") : W.Write(New Byte() {16, 0, 0, 0})
                    End Sub)
        EnvChange(4, TamanhoPacote.ToString(), "4096")
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub GerenciaTransacao(r As BinaryReader)
        Dim lPedido = r.ReadUInt16(), lId = Transacao
        Try
            ' The isolation level asked for at begin is ignored, a save point request (9) only
            ' gets a DONE, and a rollback to a named save point rolls back the whole transaction,
            ' where SQL Server honours each of these.
            If lPedido = 5 Then ' begin
                Executa("BEGIN")
                Transacao = Threading.Interlocked.Increment(UltimaTransacao)
                EnvChange(8, BitConverter.GetBytes(Transacao), New Byte() {})
            ElseIf lPedido = 7 OrElse lPedido = 8 Then ' commit, rollback
                Transacao = 0
                Executa(If(lPedido = 7, "COMMIT", "ROLLBACK"))
                EnvChange(If(lPedido = 7, 9, 10), New Byte() {}, BitConverter.GetBytes(lId))
            End If
            Done(&HFD, 0, 0, 0)
        Catch ex As Exception
            Erro(50000, 16, ex.Message) : Done(&HFD, 2, 0, 0)
        End Try
    End Sub

    Private Sub Rpc(r As BinaryReader)
        Dim lTamanho = r.ReadUInt16(), lNome = "sp_executesql"
        If lTamanho = &HFFFF Then
            If r.ReadUInt16() <> 10 Then lNome = "?" ' 10 = sp_executesql
        Else
            lNome = Encoding.Unicode.GetString(r.ReadBytes(lTamanho * 2))
        End If
        r.ReadUInt16()
        Dim lNomes As New List(Of String), lValores As New List(Of Object)
        Do While r.BaseStream.Position < r.BaseStream.Length
            lNomes.Add(Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)))
            ' The status byte is skipped, so OUTPUT parameters never come back, where SQL Server
            ' returns each one in a RETURNVALUE token.
            r.ReadByte()
            lValores.Add(LeValor(r))
        Loop
        If Not lNome.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ' Any other procedure, whether named or given by id (sp_prepare, sp_execute and the
            ' like), fails with 2812 here, though SQL Server would run it.
            Erro(2812, 16, "Could not find stored procedure '" & lNome & "'.") : Done(&HFE, 2, 0, 0)
        Else
            Lote(CStr(lValores(0)), lNomes.Skip(2).ToList(), lValores.Skip(2).ToList(), True)
        End If
    End Sub

    ' One RPC parameter: its TYPE_INFO, then its value.
    Private Function LeValor(r As BinaryReader) As Object
        Dim lTipo = r.ReadByte(), n As Integer
        Select Case lTipo
            Case &H30 : Return r.ReadByte()
            Case &H34 : Return r.ReadInt16()
            Case &H38 : Return r.ReadInt32()
            Case &H7F : Return r.ReadInt64()
            Case &H32 : Return r.ReadByte() <> 0
            Case &H3B : Return r.ReadSingle()
            Case &H3E : Return r.ReadDouble()
            Case &H3D : Return DataHora(r, 8)
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                r.ReadByte() : n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Select Case lTipo
                    Case &H26 : Return If(n = 1, r.ReadByte(), If(n = 2, r.ReadInt16(), If(n = 4, r.ReadInt32(), r.ReadInt64())))
                    Case &H68 : Return r.ReadByte() <> 0
                    Case &H6D : Return If(n = 4, r.ReadSingle(), r.ReadDouble())
                    Case &H6E : Return If(n = 4, r.ReadInt32() / 10000D, (CLng(r.ReadInt32()) << 32 Or r.ReadUInt32()) / 10000D)
                    Case &H6F : Return DataHora(r, n)
                    Case Else : Return New Guid(r.ReadBytes(16))
                End Select
            Case &H6A, &H6C
                r.ReadByte()
                Dim lPrecisao = r.ReadByte(), lEscala = r.ReadByte()
                n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim lPositivo = r.ReadByte() = 1, b(15) As Byte
                r.Read(b, 0, n - 1)
                Return New SqlDecimal(lPrecisao, lEscala, lPositivo, BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), BitConverter.ToInt32(b, 12))
            Case &H28, &H29, &H2A ' date, time, datetime2
                Dim lEscala = If(lTipo = &H28, 7, r.ReadByte())
                n = r.ReadByte()
                If n = 0 Then Return DBNull.Value
                Dim b = r.ReadBytes(n), lTamHora = If(lTipo = &H28, 0, If(lTipo = &H29, n, n - 3)), lHora As Long = 0
                For i = lTamHora - 1 To 0 Step -1 : lHora = lHora * 256 + b(i) : Next
                lHora *= CLng(10 ^ (7 - lEscala))
                If lTipo = &H29 Then Return New TimeSpan(lHora)
                Return New DateTime(1, 1, 1).AddDays(b(lTamHora) + b(lTamHora + 1) * 256 + b(lTamHora + 2) * 65536).AddTicks(lHora)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD, &H63, &H23, &H22
                Dim lLongo = lTipo < &H64 ' ntext, text, image
                Dim lMax = If(lLongo, r.ReadInt32(), r.ReadUInt16())
                If lTipo <> &HA5 AndAlso lTipo <> &HAD AndAlso lTipo <> &H22 Then r.ReadBytes(5) ' collation
                Dim b As Byte()
                If lLongo Then
                    n = r.ReadInt32()
                    If n = -1 Then Return DBNull.Value
                    b = r.ReadBytes(n)
                ElseIf lMax = &HFFFF Then ' PLP: total length, then chunks up to a zero length
                    If r.ReadUInt64() = UInt64.MaxValue Then Return DBNull.Value
                    Dim lPartes As New MemoryStream
                    Do
                        n = r.ReadInt32()
                        lPartes.Write(r.ReadBytes(n))
                    Loop While n > 0
                    b = lPartes.ToArray()
                Else
                    n = r.ReadUInt16()
                    If n = &HFFFF Then Return DBNull.Value
                    b = r.ReadBytes(n)
                End If
                If lTipo = &HE7 OrElse lTipo = &HEF OrElse lTipo = &H63 Then Return Encoding.Unicode.GetString(b)
                If lTipo = &HA7 OrElse lTipo = &HAF OrElse lTipo = &H23 Then Return Encoding.Latin1.GetString(b)
                Return b
        End Select
        ' The exception reaches Atende and ends the session, so a parameter of any other TDS type
        ' drops the connection instead of being used as SQL Server would use it.
        Throw New NotSupportedException("TDS type " & lTipo)
    End Function

    Private Shared Function DataHora(r As BinaryReader, n As Integer) As DateTime
        If n = 4 Then Return Base.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
        Return Base.AddDays(r.ReadInt32()).AddTicks(r.ReadUInt32() * 100000L \ 3) ' 1/300 s
    End Function

    ' A parameter goes to PostgreSQL as text of unknown type, which takes the type its place asks for.
    Private Shared Function Texto(v As Object) As Object
        If v Is DBNull.Value Then Return v
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return "\x" & Convert.ToHexString(CType(v, Byte()))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub Lote(pSql As String, pNomes As List(Of String), pValores As List(Of Object), pRpc As Boolean)
        Dim lMapa As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), lUsados As New List(Of Integer)
        Dim lAfetados = -1, lSql = ""
        Try
            lSql = Traduz(pSql, pNomes, lUsados, lMapa)
            Using lCmd As New NpgsqlCommand(lSql, Pg)
                For Each i In lUsados
                    lCmd.Parameters.Add(New NpgsqlParameter With {.Value = Texto(pValores(i)), .NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown})
                Next
                If Transacao <> 0 Then Executa("SAVEPOINT tds")
                Using lLeitor = lCmd.ExecuteReader()
                    Do
                        If lLeitor.FieldCount > 0 Then Resultado(lLeitor, lMapa, If(pRpc, &HFF, &HFD))
                    Loop While lLeitor.NextResult()
                    lAfetados = lLeitor.RecordsAffected
                End Using
                If Transacao <> 0 Then Executa("RELEASE SAVEPOINT tds")
            End Using
        Catch ex As Exception
            Console.WriteLine(ex.Message.Split(Chr(10))(0) & " | " & If(lSql = "", pSql, lSql))
            ' Like SQL Server, a failed statement does not end the transaction.
            If Transacao <> 0 Then Executa("ROLLBACK TO SAVEPOINT tds")
            Dim lPg = TryCast(ex, PostgresException)
            ' Every failure goes out as error 50000 with the PostgreSQL SQLSTATE in the text, so
            ' code that tests SqlException.Number for SQL Server's own numbers, such as a
            ' duplicate key's, sees other values here.
            Erro(50000, 16, If(lPg Is Nothing, ex.Message, lPg.SqlState & ": " & lPg.MessageText))
            Done(If(pRpc, &HFE, &HFD), 2, 0, 0)
            Return
        End Try
        If pRpc Then
            If lAfetados >= 0 Then Done(&HFF, &H11, 0, lAfetados)
            W.Write(CByte(&H79)) : W.Write(0) ' RETURNSTATUS
            Done(&HFE, 0, 0, 0)
        Else
            Done(&HFD, If(lAfetados >= 0, &H10, 0), 0, Math.Max(lAfetados, 0))
        End If
    End Sub

    Private Function Traduz(pSql As String, pNomes As List(Of String), pUsados As List(Of Integer), pMapa As Dictionary(Of String, String)) As String
        pSql = TabelasDoCatalogo.Replace(pSql, Function(m) "(SELECT * FROM information_schema.tables WHERE table_schema = 'public')" &
                                                   If(m.Groups(1).Success, m.Groups(1).Value, " AS tables"))
        Dim f = Fichas.Matches(pSql).Select(Function(m) m.Value).ToList()
        For i = 0 To f.Count - 1
            Dim t = f(i)
            If t.StartsWith("[") Then ' [Name] -> "name"; the spelling is kept for the result's column names
                t = t.Trim("["c, "]"c)
                pMapa.TryAdd(t, t)
                f(i) = """" & t.ToLowerInvariant().Replace("""", """""") & """"
            ElseIf t.StartsWith("@") AndAlso pNomes IsNot Nothing Then
                Dim k = pNomes.FindIndex(Function(x) x.Equals(t, StringComparison.OrdinalIgnoreCase))
                If k < 0 Then Continue For
                If Not pUsados.Contains(k) Then pUsados.Add(k)
                f(i) = "$" & (pUsados.IndexOf(k) + 1)
            ElseIf Char.IsLetter(t(0)) Then
                pMapa.TryAdd(t, t)
            End If
        Next
        ' After a UNION, SQL Server sorts by the first SELECT's columns, so a table-qualified column of its
        ' ORDER BY (table.column) is read as the bare column, as PostgreSQL wants it.
        Dim lNivelUniao = 0, lUniao As New HashSet(Of Integer), lOrdem = -1
        For i = 0 To f.Count - 1
            Select Case f(i)
                Case "(" : lNivelUniao += 1
                Case ")" : lUniao.Remove(lNivelUniao) : lNivelUniao -= 1 : If lNivelUniao < lOrdem Then lOrdem = -1
                Case ";" : lUniao.Clear() : lOrdem = -1
            End Select
            If f(i).Equals("UNION", StringComparison.OrdinalIgnoreCase) Then lUniao.Add(lNivelUniao)
            If f(i).Equals("ORDER", StringComparison.OrdinalIgnoreCase) AndAlso lUniao.Contains(lNivelUniao) Then lOrdem = lNivelUniao
            If lOrdem <> lNivelUniao OrElse f(i) = "" OrElse Not (Char.IsLetter(f(i)(0)) OrElse f(i)(0) = """"c) Then Continue For
            Dim j = Proxima(f, i)
            If j < f.Count AndAlso f(j) = "." Then f(i) = "" : f(j) = ""
        Next
        ' SELECT TOP n ... -> SELECT ... LIMIT n, at the end of that SELECT (a closing parenthesis, a ; or the end).
        For i = 0 To f.Count - 1
            If Not f(i).Equals("SELECT", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim j = Proxima(f, i), k = Proxima(f, j)
            If k >= f.Count OrElse Not f(j).Equals("TOP", StringComparison.OrdinalIgnoreCase) OrElse Not f(k).All(AddressOf Char.IsDigit) Then Continue For
            Dim lLimite = " LIMIT " & f(k), lNivel = 0, m = k + 1
            f(j) = "" : f(k) = ""
            Do While m < f.Count
                If f(m) = "(" Then lNivel += 1
                If f(m) = ")" Then lNivel -= 1
                If lNivel < 0 OrElse (lNivel = 0 AndAlso f(m) = ";") Then Exit Do
                m += 1
            Loop
            If m < f.Count Then f(m) = lLimite & " " & f(m) Else f.Add(lLimite)
        Next
        Return String.Concat(f)
    End Function

    Private Shared Function Proxima(f As List(Of String), i As Integer) As Integer
        Do
            i += 1
        Loop While i < f.Count AndAlso String.IsNullOrWhiteSpace(f(i))
        Return i
    End Function

    ' COLMETADATA, the rows and a DONE for one result set. Decimal columns take the largest scale of
    ' their values; text and bytes longer than 8000 bytes go as (n)varchar(max).
    Private Sub Resultado(rd As NpgsqlDataReader, pMapa As Dictionary(Of String, String), pDone As Byte)
        Dim n = rd.FieldCount, lLinhas As New List(Of Object()), lTipos(n - 1) As Byte, lTam(n - 1) As Integer
        Do While rd.Read()
            Dim v(n - 1) As Object
            rd.GetValues(v)
            lLinhas.Add(v)
        Loop
        W.Write(CByte(&H81)) : W.Write(CUShort(n))
        For i = 0 To n - 1
            Dim t = rd.GetFieldType(i)
            Select Case Type.GetTypeCode(t)
                Case TypeCode.Int16 : lTipos(i) = &H26 : lTam(i) = 2
                Case TypeCode.Int32 : lTipos(i) = &H26 : lTam(i) = 4
                Case TypeCode.Int64 ' COUNT and SUM of integers are bigint in PostgreSQL, int in SQL Server
                    ' The type sent depends on the rows: a bigint column whose values all fit in
                    ' int goes as int, where SQL Server always reports a bigint column as bigint.
                    lTipos(i) = &H26 : lTam(i) = 4
                    For Each v In lLinhas
                        If v(i) IsNot DBNull.Value AndAlso (CLng(v(i)) > Integer.MaxValue OrElse CLng(v(i)) < Integer.MinValue) Then lTam(i) = 8
                    Next
                Case TypeCode.Boolean : lTipos(i) = &H68 : lTam(i) = 1
                ' A PostgreSQL real also goes as float, so the client reads a Double where a SQL
                ' Server real column gives a Single.
                Case TypeCode.Double, TypeCode.Single : lTipos(i) = &H6D : lTam(i) = 8
                Case TypeCode.DateTime : lTipos(i) = &H6F : lTam(i) = 8
                Case TypeCode.Decimal : lTipos(i) = &H6A : lTam(i) = 0
                Case Else
                    If t Is GetType(DateOnly) OrElse t Is GetType(TimeOnly) OrElse t Is GetType(TimeSpan) Then
                        lTipos(i) = &H6F : lTam(i) = 8 ' date; time as a datetime on 1900-01-01, as the code reads it into a Date
                    Else
                        lTipos(i) = If(t Is GetType(Byte()), &HA5, &HE7) : lTam(i) = 8000
                    End If
            End Select
            For Each v In lLinhas
                If v(i) Is DBNull.Value Then Continue For
                ' Precision is always sent as 38 and the scale is taken from the values, where SQL
                ' Server sends the column's declared precision and scale: 1.5 and 2.25 in one
                ' column give scale 2, so 1.5 comes back as 1.50.
                If lTipos(i) = &H6A Then lTam(i) = Math.Max(lTam(i), (Decimal.GetBits(CDec(v(i)))(3) >> 16) And 255)
                If lTipos(i) = &HE7 Then v(i) = Convert.ToString(v(i), Globalization.CultureInfo.InvariantCulture)
                If lTipos(i) = &HE7 AndAlso CStr(v(i)).Length > 4000 OrElse lTipos(i) = &HA5 AndAlso CType(v(i), Byte()).Length > 8000 Then lTam(i) = &HFFFF
            Next
            W.Write(0) : W.Write(CUShort(1)) ' user type, flags: nullable
            W.Write(lTipos(i))
            If lTipos(i) = &H6A Then
                W.Write(CByte(17)) : W.Write(CByte(38)) : W.Write(CByte(lTam(i)))
            ElseIf lTipos(i) = &HE7 OrElse lTipos(i) = &HA5 Then
                W.Write(CUShort(lTam(i)))
                If lTipos(i) = &HE7 Then W.Write(New Byte() {9, 4, &HD0, 0, &H34})
            Else
                W.Write(CByte(lTam(i)))
            End If
            Dim lNome = rd.GetName(i)
            ' PostgreSQL names some unnamed expressions itself, such as count for COUNT(*), and
            ' that name is sent, where SQL Server gives such a column an empty name.
            BVar(If(lNome = "?column?", "", If(pMapa.ContainsKey(lNome), pMapa(lNome), lNome)))
        Next
        For Each v In lLinhas
            W.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim x = v(i)
                If lTipos(i) = &HE7 OrElse lTipos(i) = &HA5 Then
                    Dim b As Byte() = If(x Is DBNull.Value, Nothing, If(lTipos(i) = &HA5, x, Encoding.Unicode.GetBytes(CStr(x))))
                    If lTam(i) <> &HFFFF Then
                        W.Write(If(b Is Nothing, CUShort(&HFFFF), CUShort(b.Length)))
                        If b IsNot Nothing Then W.Write(b)
                    ElseIf b Is Nothing Then
                        W.Write(UInt64.MaxValue)
                    Else
                        W.Write(CULng(b.Length))
                        If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
                        W.Write(0)
                    End If
                    Continue For
                End If
                If x Is DBNull.Value Then W.Write(CByte(0)) : Continue For
                Select Case lTipos(i)
                    Case &H26
                        W.Write(CByte(lTam(i)))
                        If lTam(i) = 2 Then W.Write(CShort(x)) Else If lTam(i) = 4 Then W.Write(CInt(x)) Else W.Write(CLng(x))
                    Case &H68 : W.Write(CByte(1)) : W.Write(CBool(x))
                    Case &H6D : W.Write(CByte(8)) : W.Write(CDbl(x))
                    Case &H6F
                        If TypeOf x Is DateOnly Then x = CType(x, DateOnly).ToDateTime(TimeOnly.MinValue)
                        If TypeOf x Is TimeOnly Then x = CType(x, TimeOnly).ToTimeSpan()
                        Dim d As DateTime = If(TypeOf x Is TimeSpan, Base + CType(x, TimeSpan), CDate(x))
                        Dim lTicks = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0)) ' 1/300 s
                        W.Write(CByte(8)) : W.Write((d.Date - Base).Days + CInt(lTicks \ 25920000)) : W.Write(CUInt(lTicks Mod 25920000))
                    Case &H6A
                        Dim s As New SqlDecimal(CDec(x))
                        s = SqlDecimal.AdjustScale(s, lTam(i) - s.Scale, False)
                        W.Write(CByte(17)) : W.Write(CByte(If(s.IsPositive, 1, 0)))
                        For Each lParte In s.Data : W.Write(lParte) : Next
                End Select
            Next
        Next
        Done(pDone, &H11, &HC1, lLinhas.Count)
    End Sub

    Private Sub Executa(pSql As String)
        Using lCmd As New NpgsqlCommand(pSql, Pg) : lCmd.ExecuteNonQuery() : End Using
    End Sub

    Private Sub BVar(p As String)
        W.Write(CByte(p.Length)) : W.Write(Encoding.Unicode.GetBytes(p))
    End Sub

    ' A token whose body pCorpo writes, preceded by the body's length.
    Private Sub Token(pTipo As Byte, pCorpo As Action)
        W.Write(pTipo)
        Dim lPos = Resposta.Position
        W.Write(CUShort(0))
        pCorpo()
        Dim lFim = Resposta.Position
        Resposta.Position = lPos : W.Write(CUShort(lFim - lPos - 2)) : Resposta.Position = lFim
    End Sub

    Private Sub EnvChange(pTipo As Byte, pNovo As Object, pAntigo As Object)
        Token(&HE3, Sub()
                        W.Write(pTipo)
                        For Each v In {pNovo, pAntigo}
                            If TypeOf v Is String Then
                                BVar(CStr(v))
                            Else
                                W.Write(CByte(CType(v, Byte()).Length)) : W.Write(CType(v, Byte()))
                            End If
                        Next
                    End Sub)
    End Sub

    Private Sub Erro(pNumero As Integer, pClasse As Byte, pTexto As String)
        If pTexto.Length > 4000 Then pTexto = pTexto.Substring(0, 4000)
        Token(&HAA, Sub()
                        W.Write(pNumero) : W.Write(CByte(1)) : W.Write(pClasse)
                        W.Write(CUShort(pTexto.Length)) : W.Write(Encoding.Unicode.GetBytes(pTexto))
                        BVar("SqlServer") : BVar("") : W.Write(1)
                    End Sub)
    End Sub

    Private Sub Done(pToken As Byte, pStatus As Integer, pComando As Integer, pQtd As Long)
        W.Write(pToken) : W.Write(CUShort(pStatus)) : W.Write(CUShort(pComando)) : W.Write(pQtd)
    End Sub
End Class
