Option Strict Off
Option Explicit On

Imports System.Data.OleDb

Public Class cSgpMovimentoCat52
    ' -----------------------------------------------------------------
    '   Classe gerada por DAO_Fixo_Cria_Classe
    ' -----------------------------------------------------------------

    Public Property Empresa() As Integer
    Public Property CodigoECF() As Integer
    Public Property Data() As Date
    Public Property NomeArquivo() As String

    ''' <summary>
    ''' This writes a single stored image to pDiretorio under its stored file name, without any
    ''' ECF subfolder.
    ''' </summary>
    Function GravaArquivoNoHD(ByVal pEmpresa As Integer, ByVal pCodigoECF As Integer, ByVal pData As Date, ByVal pNomeArquivo As String, ByVal pDiretorio As String) As Boolean
        ' ----------------------------------------------------------------------------------
        '   Descrição: Executar o comando Select passado na tabela MovimentoCat52
        '   Parametro: pEmpresa = Empresa
        '              pCodigoECF = Codigo do Criterio
        '              pData = Data
        '              pNomeArquivo = Nome do Arquivo
        '              pDiretorio = Diretorio que será gravado
        '   Retorno: Caso ok retorna true caso contrário false
        ' ----------------------------------------------------------------------------------

        ' ----------------------------
        '   Declaração de variáveis
        Dim mImagem() As Byte
        Dim mCaminho As String
        Dim mStream As System.IO.FileStream

        ' --------------------------------
        '   Valor de retorno da função
        GravaArquivoNoHD = False

        ' --------------------------------------------
        '   Prepara o comando Select a ser executado
        sbSQL.Clear()
        ' sbSQL is shared with the other methods. It is rebuilt here so that the error log
        ' below records this exact query.
        sbSQL.Append("SELECT [Nome do Arquivo], Imagem")
        sbSQL.Append(" FROM MovimentoCat52")
        sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
        sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF.ToString)
        sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))
        ' This is an exact match on the stored name, unlike the LIKE filters in the other
        ' searches.
        sbSQL.Append(" AND [Nome do Arquivo] = " & gFuncoesDiversas.PreparaTexto(pNomeArquivo, gBdFuncoesDiversas.bdEnumSgp))

        '* --------------------------------------
        '*   Tenta executar o comando de Select
        Try
            With gBdFuncoesDiversas
                If .ExecutaCmdSgpNuvem(sbSQL.ToString, Me.GetType.Name & ":GravaArquivoNoHD") Then
                    ' A False from ExecutaCmdSgpNuvem ends the call without touching the disk.
                    ' A null Imagem fails the cast and is logged like any other error.
                    mImagem = CType(gBdFuncoesDiversas.gDrTabelaSgpNuvem("Imagem"), Byte())
                Else
                    Return False
                End If
                ' An empty pDiretorio makes Mid start at 0, which throws. The exception is
                ' caught, logged, and the function returns False.
                If Mid(pDiretorio, pDiretorio.Length, 1) <> "\" Then pDiretorio = pDiretorio & "\"
                ' Only the part after the last "\" of the stored name is kept, so the file
                ' always lands directly in pDiretorio. For example, "C:\x\ABC.txt" is saved as
                ' "ABC.txt".
                mCaminho = pDiretorio & VoltaNomeArquivo(gBdFuncoesDiversas.gDrTabelaSgpNuvem("Nome do Arquivo").ToString)
                ' The old file is deleted first because FileMode.OpenOrCreate does not
                ' truncate. Writing a shorter image over a longer existing file would leave
                ' the old trailing bytes in place.
                If System.IO.File.Exists(mCaminho) Then System.IO.File.Delete(mCaminho)
                mStream = New System.IO.FileStream(mCaminho, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
                mStream.Write(mImagem, 0, mImagem.Length)
                mStream.Close()

                Return True
            End With
            '     Fim do bloco de tratamento de erro
            '***********************************************************

        Catch excecao As Exception

            ' *********************************************************
            '     Tratamento de erro não identificado, envia mensagem
            '     para o usuário
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":GravaArquivoNoHD - Erro não identificado.", Err.Description, sbSQL.ToString)
            '     Fim do bloco de tratamento de erro
            '***********************************************************

        Finally
        End Try
    End Function

    Function GravaArquivosNoHD(ByVal pEmpresa As Integer, ByVal pDataInicial As Date, ByVal pDataFinal As Date, ByVal pDiretorio As String, Optional ByVal pOperador As String = "", Optional ByVal pNomeArquivo As String = "") As Boolean
        ' ----------------------------------------------------------------------------------
        '   Descrição: Executar o comando Select passado na tabela MovimentoCat52
        '   Parametro: pEmpresa = Empresa
        '              pDataInicial = Data Inicial
        '              pDataFinal = Data Final
        '              pDiretorio = Diretorio que será gravado
        '              pOperador = Operador que será usado para buscar as imagens(NOT ou LIKE)
        '              pNomeArquivo = Nome do arquivo usado para ser comparado
        '   Retorno: Caso ok retorna true caso contrário false
        ' ----------------------------------------------------------------------------------

        ' ---------------------
        '   Declaração das variáveis
        Dim PmDSArquivo As New DataSet

        ' ----------------------------
        '   Declaração de variáveis
        Dim mImagem() As Byte
        Dim mCaminho As String
        Dim mDiretorio As String
        Dim mStream As System.IO.FileStream
        Dim PmDaAdapter As New OleDbDataAdapter

        ' --------------------------------
        '   Valor de retorno da função
        GravaArquivosNoHD = False

        ' --------------------------------------------
        '   Prepara o comando Select a ser executado
        sbSQL.Clear()
        sbSQL.Append("SELECT [Nome do Arquivo], [Codigo da ECF], Imagem")
        sbSQL.Append(" FROM MovimentoCat52")
        sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
        ' Both range bounds are inclusive.
        sbSQL.Append(" AND Data >= " & gFuncoesDiversas.PreparaData(pDataInicial, gBdFuncoesDiversas.bdEnumSgp))
        sbSQL.Append(" AND Data <= " & gFuncoesDiversas.PreparaData(pDataFinal, gBdFuncoesDiversas.bdEnumSgp))
        ' An empty pNomeArquivo applies no name filter. Only the exact, case-sensitive text
        ' "NOT" excludes matches; any other pOperador value includes them. The name is wrapped
        ' in % for a substring match, so "ABC" becomes '%ABC%'.
        If pNomeArquivo <> "" Then
            If pOperador = "NOT" Then
                sbSQL.Append(" AND [Nome do Arquivo] NOT LIKE " & gFuncoesDiversas.PreparaTexto("%" & pNomeArquivo & "%", gBdFuncoesDiversas.bdEnumSgp))
            Else
                sbSQL.Append(" AND [Nome do Arquivo] LIKE " & gFuncoesDiversas.PreparaTexto("%" & pNomeArquivo & "%", gBdFuncoesDiversas.bdEnumSgp))
            End If
        End If

        '* --------------------------------------
        '*   Tenta executar o comando de Select
        Try
            ' This adapter replaces the one created in the declaration.
            PmDaAdapter = New OleDbDataAdapter(sbSQL.ToString, gBdFuncoesDiversas.gConnSgpNuvem)
            PmDaAdapter.Fill(PmDSArquivo, "MovimentoCat52")
            '* --------------------------------
            '*    Loop de gravação dos arquivos
            For k As Integer = 0 To PmDSArquivo.Tables(0).Rows.Count - 1
                mImagem = CType(PmDSArquivo.Tables(0).Rows(k).Item("Imagem"), Byte())
                If Mid(pDiretorio, pDiretorio.Length, 1) <> "\" Then pDiretorio = pDiretorio & "\"
                ' Each register gets its own "ECF-<code>" subfolder. Two registers with the
                ' same stored file name therefore do not overwrite each other.
                mDiretorio = "ECF-" & PmDSArquivo.Tables(0).Rows(k).Item("Codigo da ECF").ToString & "\"
                ' CreateDirectory also creates pDiretorio itself if it is missing. The
                ' single-file export does not do this, and there a missing directory makes the
                ' FileStream throw, which is logged and returns False.
                If Not System.IO.Directory.Exists(pDiretorio & mDiretorio) Then System.IO.Directory.CreateDirectory(pDiretorio & mDiretorio)
                mCaminho = pDiretorio & mDiretorio & VoltaNomeArquivo(PmDSArquivo.Tables(0).Rows(k).Item("Nome do Arquivo").ToString)
                ' The old file is deleted before writing because OpenOrCreate keeps an
                ' existing file's length. Within one ECF folder, rows with the same stored
                ' name overwrite each other, and the last row read wins.
                If System.IO.File.Exists(mCaminho) Then System.IO.File.Delete(mCaminho)
                mStream = New System.IO.FileStream(mCaminho, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
                mStream.Write(mImagem, 0, mImagem.Length)
                mStream.Close()
                ' The flag is set only after a file is written, so an empty result set returns
                ' False even though the query ran.
                GravaArquivosNoHD = True
            Next

            '     Fim do bloco de tratamento de erro
            '***********************************************************

        Catch excecao As Exception

            ' *********************************************************
            '     Tratamento de erro não identificado, envia mensagem
            '     para o usuário
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":GravaArquivosNoHD - Erro não identificado.", Err.Description, sbSQL.ToString)
            '     Fim do bloco de tratamento de erro
            '***********************************************************

        Finally
        End Try
    End Function

    ''' <summary>
    ''' This loads the first matching row into the properties. The filters follow the same rules
    ''' as the export, plus an optional register code.
    ''' </summary>
    Function LocalizarCodigo(ByVal pEmpresa As Integer, ByVal pCodigoECF As Integer, ByVal pData As Date, Optional ByVal pOperador As String = "", Optional ByVal pNomeArquivo As String = "") As Boolean
        ' --------------------------------------------------------------------------
        '   Descrição: Executar o comando Select passado na tabela MovimentoCat52
        '   Parametro: pEmpresa = Empresa
        '              pCodigoECF = Codigo de ECF
        '              pData = Data
        '              pOperador = Operador que será usado no filtro de pesquisa
        '              pNomeArquivo = Nome do Arquivo que será usado na pesquisa
        '   Retorno: Caso encontre registros carrega a classe e retorna true
        '            caso contrário retorna false
        ' --------------------------------------------------------------------------

        ' --------------------------------
        '   Valor de retorno da função
        LocalizarCodigo = False

        '* ---------------------------------------
        '*  Prepara a criteria para a pesquisa
        sbSQL.Clear()
        sbSQL.Append(" WHERE Empresa = " & pEmpresa.ToString)
        sbSQL.Append(" AND Data = " & gFuncoesDiversas.PreparaData(pData, gBdFuncoesDiversas.bdEnumSgp))
        ' A register code of zero or less searches all registers on that date.
        If pCodigoECF > 0 Then sbSQL.Append(" AND [Codigo da ECF] = " & pCodigoECF.ToString)
        If pNomeArquivo <> "" Then
            ' Only the exact text "NOT" excludes names; any other operator means LIKE. The
            ' name is matched anywhere in the stored name.
            If pOperador = "NOT" Then
                sbSQL.Append(" AND [Nome do Arquivo] NOT LIKE " & gFuncoesDiversas.PreparaTexto("%" & pNomeArquivo & "%", gBdFuncoesDiversas.bdEnumSgp))
            Else
                sbSQL.Append(" AND [Nome do Arquivo] LIKE " & gFuncoesDiversas.PreparaTexto("%" & pNomeArquivo & "%", gBdFuncoesDiversas.bdEnumSgp))
            End If
        End If
        ' sbSQL.ToString is evaluated before PreparaSbSQL clears the shared builder, so the
        ' WHERE text survives and ends up after the SELECT prefix.
        PreparaSbSQL(sbSQL.ToString, "")

        '* ---------------------------
        '*   Executa a pesquisa SELECT
        LocalizarCodigo = Localizar(1, True, True, True)
    End Function

    ''' <summary>
    ''' This runs the SQL passed in against the cloud connection. On failure it returns a new
    ''' DataSet with no tables, never Nothing, so callers must check Tables.Count before reading
    ''' Tables(0).
    ''' </summary>
    Function MontaDS(ByVal pSQL As String) As DataSet
        ' ----------------------------------------------------------------------------------
        '   Descrição: Executar o comando Select passado na tabela MovimentoCat52
        '   Parametro: pSQL = Comando SQL a ser executado
        '   Retorno: Caso ok retorna o dataset caso contrário retorna o dataset vazio
        ' ----------------------------------------------------------------------------------
        '* ----------------------------------
        '*   Declaração das variáveis locais
        Dim PmDS As New DataSet
        Dim PmDaAdapter As New OleDbDataAdapter

        Try
            PmDaAdapter = New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSgpNuvem)
            PmDaAdapter.Fill(PmDS, "MovimentoCat52")
            Return PmDS
        Catch excecao As Exception
            '     Tratamento de erro não identificado, envia mensagem
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            '     Fim do bloco de tratamento de erro
            '***********************************************************
            PmDS = New DataSet
            Return PmDS
        Finally
        End Try
    End Function

    ''' <summary>
    ''' This copies the current reader row into the properties. xLocal records which field was
    ''' being read, so the log shows where a conversion failed. Fields after the failing one
    ''' keep their previous values.
    ''' </summary>
    Private Sub AtribuiValor()
        ' ----------------------------------------------------------------------------------
        '   Descrição: Atribuir os campos da tabela MovimentoCat52 do DataReader para as
        '              propriedades da classe
        '   Parametro: Não há
        '   Retorno: Não há.
        ' ----------------------------------------------------------------------------------
        '* -------------------------------
        '*   Declaração das variáveis locais
        Dim xLocal As Short

        '* -------------------------------
        '*   Tenta ler os campos da tabela MovimentoCat52
        '*    e atribuí-los as variáveis de colunas
        Try
            xLocal = 1
            Empresa = CInt(gBdFuncoesDiversas.gDrTabelaSgpNuvem("Empresa"))
            xLocal = 2
            CodigoECF = CInt(gBdFuncoesDiversas.gDrTabelaSgpNuvem("Codigo da ECF"))
            xLocal = 3
            If IsDBNull(gBdFuncoesDiversas.gDrTabelaSgpNuvem("Data")) Then
                ' A null Data loads as a time-only value, whose date part equals
                ' Date.MinValue, instead of raising an error.
                Data = CDate("00:00:00")
            Else
                Data = CDate(gBdFuncoesDiversas.gDrTabelaSgpNuvem("Data"))
            End If
            xLocal = 4
            NomeArquivo = CStr(gBdFuncoesDiversas.gDrTabelaSgpNuvem("Nome do Arquivo"))

            '*     Fim do bloco de tratamento de erro
            '***********************************************************

        Catch excecao As Exception

            '*********************************************************
            '*   Tratamento de erro não identificado
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & CInt(xLocal))
            '*     Fim do bloco de tratamento de erro
            '***********************************************************

        End Try
    End Sub

    ''' <summary>
    ''' This wraps LocalizarRegistroSgpNuvem and, on success, loads the properties from the
    ''' current row.
    ''' </summary>
    Private Function Localizar(ByVal pQtdRegistro As Short, ByVal pLeRegistro As Boolean, ByVal pAtribuiValor As Boolean, ByVal pFecha As Boolean) As Boolean
        ' ----------------------------------------------------------------------------------
        '   Descrição: Atribui um Datareader e seu respectivo DataRow
        '   Parametro: pQtdRegistro = Quantidade de registros
        '              pLeRegistro = Lê o registro
        '              pAtribuiValor = Atribui os valores às propriedades
        '              pFecha = Fecha o DataReader
        '   Retorno: Caso ok retorna true caso contrário false
        ' ----------------------------------------------------------------------------------
        '* -------------------------------
        '*   Valor de retorno da função
        Localizar = False

        If gBdFuncoesDiversas.LocalizarRegistroSgpNuvem(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            ' The reader is closed here only when values were assigned. With pAtribuiValor
            ' False, closing is left to the caller even if pFecha is True.
            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then gBdFuncoesDiversas.FechaCmdDataReaderSgpNuvem(True, True)
            End If
        End If
    End Function

    Private Sub PreparaSbSQL(ByVal pCondicao As String, ByVal pTipoOrdem As String)
        ' ----------------------------------------------------------------------------------
        '   Descrição: Monta o Select
        '   Parametro: pCondicao = Condição do Select
        '              pTipoOrdem = Ordenação do Select
        '   Retorno: Não há
        ' ----------------------------------------------------------------------------------

        'Variável publica sbSQL
        ' montada com a primeira parte do comando select
        sbSQL.Clear()
        ' Imagem is selected but AtribuiValor does not read it. Only the four key fields are
        ' loaded into the class.
        sbSQL.Append("SELECT Empresa, [Codigo da ECF], Data, [Nome do Arquivo], Imagem")
        sbSQL.Append(" FROM MovimentoCat52")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

    ''' <summary>
    ''' This returns the last segment after splitting on "\". A name without "\" is returned
    ''' unchanged.
    ''' </summary>
    Private Function VoltaNomeArquivo(ByVal pNomeArquivo As String) As String
        ' ----------------------------------------------------------------------------------
        '   Descrição: Retorna o nome do arquivo sem o caminho
        '   Parametro: pNomeArquivo = Nome do arquivo com o caminho
        '   Retorno: Nome do arquivo
        ' ----------------------------------------------------------------------------------
        Dim TmRNomeArquivo() As String
        '* Separador de nome
        TmRNomeArquivo = pNomeArquivo.Split("\"c)
        '* Retorna nome do arquivo
        VoltaNomeArquivo = TmRNomeArquivo(TmRNomeArquivo.GetUpperBound(0))

    End Function

End Class
