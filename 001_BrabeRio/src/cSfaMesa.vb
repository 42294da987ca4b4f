' Maps one row of the Mesa table onto this object's properties and writes it back through SQL text
' built in the shared sbSQL builder. Incluir, Alterar, Excluir and ExcluirTodos each clear sbSQL,
' append a statement through the gBdFuncoesDiversas helpers and hand it to ExecutaCmdSfa,
' returning that result or False after logging an exception. Reading runs PreparaSbSQL, then
' Localizar, which has LocalizarRegistroSfa run the query held in sbSQL, then AtribuiValor, which
' copies the shared reader gDrTabelaSfa into the properties and reports failure through
' mErroAtribuiValor. MontaDS instead fills a DataSet from caller-supplied SQL over gConnSfa.
Imports System.Data.OleDb

Public Class cSfaMesa
#Region "Atributos da Classe"
    '------------------ ATRIBUTOS DA ESTRUTURA DE AUTOCODE -----------------------
    Public Property id As Int32
    ''' <summary>
    ''' Each property mirrors one Mesa column, but several names differ from their columns: id is
    ''' Codigo, uf is Estado, percentual_recebimento is Percentual, identidade is [Identidade do
    ''' Cliente]; keep Incluir, Alterar, AtribuiValor and PreparaSbSQL in step when adding or
    ''' renaming one.
    ''' </summary>
    Public Property nome As String
    Public Property endereco As String
    Public Property bairro As String
    Public Property cidade As String
    Public Property uf As String
    Public Property cep As String
    Public Property cnpj As String
    Public Property inscricao_estadual As String
    Public Property telefone As String
    Public Property id_regiao As Int32
    Public Property id_tipo_mesa As Int32
    ''' <summary>
    ''' The four Date properties receive the default Date value (Date.MinValue) when their column is
    ''' DBNull, because AtribuiValor assigns Nothing in that case.
    ''' </summary>
    Public Property data_ultima_locacao As Date
    Public Property data_ultimo_acerto As Date
    Public Property desconto As Decimal
    Public Property percentual_recebimento As Decimal
    Public Property observacao As String
    Public Property numero_relogio As Int32
    Public Property identidade As String
    Public Property celular As String
    Public Property cpf As String
    Public Property data_nascimento As Date
    Public Property valor_partida As Decimal
    Public Property data_alteracao As Date
    Public Property id_sincronismo As Int32
    ''' <summary>
    ''' Set by AtribuiValor and read by Localizar right after it, so it only reflects the most
    ''' recent copy attempt.
    ''' </summary>
    Private mErroAtribuiValor As Boolean
#End Region

#Region "Métodos e Funções da Classe"


    ''' <summary>
    ''' pId picks the row in the WHERE clause while Me.id is written into Codigo, so the key can
    ''' change: Alterar(5) with id = 9 turns row 5 into row 9.
    ''' </summary>
    Public Function Alterar(ByVal pId As Int32) As Boolean
        ' FINALIDADE: Alterar um registro no banco de dados
        ' PARAMETROS: pId = Codigo do registro a ser alterado
        ' RETORNO   : Boolean

        Dim OK As Boolean = False

        ' Any exception leaves OK False and is logged with whatever part of the statement was
        ' already in sbSQL.
        Try
            ' Preenchendo o comando UPDATE
            sbSQL.Clear()
            sbSQL.Append("UPDATE Mesa SET ")

            ' Here the column text is the second argument and the value the third; every later
            ' call carries its own leading comma, so only this first one lacks it.
            gBdFuncoesDiversas.sqlNumeroSB(2, "Codigo = ", Me.id.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Me.nome, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Endereco = ", Me.endereco, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Bairro = ", Me.bairro, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Cidade = ", Me.cidade, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Estado = ", Me.uf, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CEP = ", Me.cep, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CNPJ = ", Me.cnpj, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Inscricao Estadual] = ", Me.inscricao_estadual, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Telefone = ", Me.telefone, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Regiao = ", Me.id_regiao.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Tipo de Mesa] = ", Me.id_tipo_mesa.ToString, gBdFuncoesDiversas.bdEnumSgp)
            ' Dates and decimals reach the helpers as strings from ToString, which formats them
            ' with the current culture.
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data Ultima Locacao] = ", Me.data_ultima_locacao.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data Ultimo Acerto] = ", Me.data_ultimo_acerto.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Desconto = ", Me.desconto.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", Percentual = ", Me.percentual_recebimento.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Observacao = ", Me.observacao, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Numero do Relogio] = ", Me.numero_relogio.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", [Identidade do Cliente] = ", Me.identidade, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Celular = ", Me.celular, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CPF = ", Me.cpf, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data de Nascimento] = ", Me.data_nascimento.ToString, gBdFuncoesDiversas.bdEnumSgp)
            ' valor_partida goes through sqlValorSB, while desconto and percentual_recebimento use
            ' sqlNumeroSB.
            gBdFuncoesDiversas.sqlValorSB(2, ", [Valor da Partida] = ", Me.valor_partida.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(2, ", [Data da Alteracao] = ", Me.data_alteracao.ToString, gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(2, ", [Id Sincronismo] = ", Me.id_sincronismo.ToString, gBdFuncoesDiversas.bdEnumSgp)

            ' Appended after all SET pairs; the statement ends here, and its text then goes to
            ' ExecutaCmdSfa.
            sbSQL.Append(" WHERE Codigo = " & pId.ToString)

            OK = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return OK
    End Function


    ''' <summary>
    ''' Removes the row whose Codigo equals pId; the result is whatever ExecutaCmdSfa reports, or
    ''' False if building or running the command throws.
    ''' </summary>
    Public Function Excluir(ByVal pId As Int32) As Boolean
        ' FINALIDADE: Excluir um registro do Banco de Dados
        ' PARAMETROS: pId = Codigo do registro a ser excluido
        ' RETORNO   : Boolean

        Dim OK As Boolean = False

        Try
            ' sbSQL is shared, so it must be cleared or the DELETE would be appended to the text
            ' left by the previous method.
            sbSQL.Clear()

            ' Preenchendo o comando DELETE
            sbSQL.Append("DELETE FROM Mesa")
            sbSQL.Append(" WHERE Codigo = " & pId.ToString)

            OK = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return OK
    End Function


    ''' <summary>
    ''' With no WHERE clause, the statement removes every row of Mesa.
    ''' </summary>
    Public Function ExcluirTodos() As Boolean
        ' FINALIDADE: Excluir todos os registros do Banco de Dados
        ' PARAMETROS: Nenhum
        ' RETORNO   : Boolean

        Dim OK As Boolean = False

        Try
            sbSQL.Clear()

            ' Preenchendo o comando DELETE
            sbSQL.Append("DELETE FROM Mesa")

            OK = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":ExcluirTodos")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":ExcluirTodos - Erro", Err.Description, sbSQL.ToString)
        End Try

        Return OK
    End Function


    ''' <summary>
    ''' Writes every property, including id as Codigo, so the key must be set by the caller before
    ''' calling.
    ''' </summary>
    Public Function Incluir() As Boolean
        ' FINALIDADE: Incluir um novo registro nas tabelas
        ' RETORNO   : False ou True

        Dim OK As Boolean = False

        Try
            sbSQL.Clear()

            ' Preenchendo o Insert
            sbSQL.Append("INSERT INTO Mesa ( Codigo, Nome, Endereco, Bairro, Cidade, Estado, CEP, CNPJ, ")
            ' The column list order here must match the order of the value calls below, one value
            ' per column, 25 in all.
            sbSQL.Append("[Inscricao Estadual], Telefone, Regiao, [Tipo de Mesa], [Data Ultima Locacao], ")
            sbSQL.Append("[Data Ultimo Acerto], Desconto, Percentual, Observacao, [Numero do Relogio], ")
            sbSQL.Append("[Identidade do Cliente], Celular, CPF, [Data de Nascimento], [Valor da Partida], ")
            sbSQL.Append("[Data da Alteracao], [Id Sincronismo] ) VALUES ( ")

            ' In insert mode the value is the second argument and the separator the third, the
            ' reverse of Alterar.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.id.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.nome, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.endereco, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.bairro, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.cidade, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.uf, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.cep, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.cnpj, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.inscricao_estadual, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.telefone, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.id_regiao.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.id_tipo_mesa.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, Me.data_ultima_locacao.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, Me.data_ultimo_acerto.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.desconto.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.percentual_recebimento.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.observacao, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.numero_relogio.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.identidade, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.celular, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlTextoSB(1, Me.cpf, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, Me.data_nascimento.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlValorSB(1, Me.valor_partida.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            gBdFuncoesDiversas.sqlDataSB(1, Me.data_alteracao.ToString, ", ", gBdFuncoesDiversas.bdEnumSgp)
            ' The last value carries " )" instead of ", " to close the VALUES list.
            gBdFuncoesDiversas.sqlNumeroSB(1, Me.id_sincronismo.ToString, " )", gBdFuncoesDiversas.bdEnumSgp)

            OK = gBdFuncoesDiversas.ExecutaCmdSfa(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro não identificado.", Err.Description, sbSQL.ToString)
        End Try

        Return OK
    End Function


    ''' <summary>
    ''' Reads one row by key into the properties; False means no row was found or a column failed to
    ''' copy.
    ''' </summary>
    Public Function LocalizarCodigo(ByVal pId As Int32) As Boolean
        ' FINALIDADE: Localizar um registro com base na chave primária
        ' PARAMETROS: pId = Valor do Código
        ' RETORNO   : Boolean

        Dim OK As Boolean = False

        '-- Prepara a string do Select
        Dim vWhere As String = " WHERE Codigo = " & pId.ToString
        ' Localizar takes no SQL argument and runs the text PreparaSbSQL leaves in sbSQL, so these
        ' two steps must stay in this order with nothing clearing sbSQL between them.
        PreparaSbSQL(vWhere)

        ' Executando o Select
        OK = Localizar()

        Return OK
    End Function


    ''' <summary>
    ''' The caller supplies the whole SELECT; the rows land in a DataTable named Mesa inside the
    ''' returned DataSet.
    ''' </summary>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        ' FINALIDADE: Montar um DataSet com os registros da tabela
        ' PARAMETROS: Select SQL a ser utilizado 
        ' RETORNO   : Objeto DataSet

        Dim xDs As New DataSet
        Dim xDa As New OleDbDataAdapter

        Try

            ' OleDbDataAdapter.Fill opens gConnSfa if it is closed and closes it again afterwards,
            ' so the connection need not be open beforehand.
            xDa = New OleDbDataAdapter(pSQL, gBdFuncoesDiversas.gConnSfa)
            xDa.Fill(xDs, "Mesa")

            Return xDs
        Catch
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro não identificado.", Err.Description, pSQL)
            ' On failure an empty DataSet is returned, not Nothing, so callers see no rows and the
            ' error appears only in the log.
            Return xDs
        End Try
    End Function


    ''' <summary>
    ''' Requires gDrTabelaSfa to be positioned on a row, which Localizar ensures by calling this
    ''' only after LocalizarRegistroSfa succeeds.
    ''' </summary>
    Private Sub AtribuiValor()
        ' FINALIDADE: Atribuir os valores do BD aos atributos do objeto
        ' RETORNO   : Nenhum

        Dim xLocal As Int16
        ' Reset first so a failure from an earlier read does not leak into this one.
        mErroAtribuiValor = False

        Try
            ' xLocal marks the column being copied so the log can name it; a failure on Regiao
            ' logs xLocal=11.
            xLocal = 1
            ' Values come from the reader as Object and are converted on assignment; a value that
            ' cannot convert, such as DBNull in a column with no IsDBNull check, throws and lands
            ' in the Catch.
            id = gBdFuncoesDiversas.gDrTabelaSfa("Codigo")

            xLocal = 2
            nome = gBdFuncoesDiversas.gDrTabelaSfa("Nome")

            xLocal = 3
            endereco = gBdFuncoesDiversas.gDrTabelaSfa("Endereco")

            xLocal = 4
            bairro = gBdFuncoesDiversas.gDrTabelaSfa("Bairro")

            xLocal = 5
            cidade = gBdFuncoesDiversas.gDrTabelaSfa("Cidade")

            xLocal = 6
            uf = gBdFuncoesDiversas.gDrTabelaSfa("Estado")

            xLocal = 7
            cep = gBdFuncoesDiversas.gDrTabelaSfa("CEP")

            xLocal = 8
            cnpj = gBdFuncoesDiversas.gDrTabelaSfa("CNPJ")

            xLocal = 9
            inscricao_estadual = gBdFuncoesDiversas.gDrTabelaSfa("Inscricao Estadual")

            xLocal = 10
            telefone = gBdFuncoesDiversas.gDrTabelaSfa("Telefone")

            xLocal = 11
            id_regiao = gBdFuncoesDiversas.gDrTabelaSfa("Regiao")

            xLocal = 12
            id_tipo_mesa = gBdFuncoesDiversas.gDrTabelaSfa("Tipo de Mesa")

            xLocal = 13
            ' Only the four date columns are tested for DBNull before assignment.
            data_ultima_locacao = If(IsDBNull(gBdFuncoesDiversas.gDrTabelaSfa("Data Ultima Locacao")), Nothing, gBdFuncoesDiversas.gDrTabelaSfa("Data Ultima Locacao"))

            xLocal = 14
            data_ultimo_acerto = If(IsDBNull(gBdFuncoesDiversas.gDrTabelaSfa("Data Ultimo Acerto")), Nothing, gBdFuncoesDiversas.gDrTabelaSfa("Data Ultimo Acerto"))

            xLocal = 15
            desconto = gBdFuncoesDiversas.gDrTabelaSfa("Desconto")

            xLocal = 16
            percentual_recebimento = gBdFuncoesDiversas.gDrTabelaSfa("Percentual")

            xLocal = 17
            observacao = gBdFuncoesDiversas.gDrTabelaSfa("Observacao")

            xLocal = 18
            numero_relogio = gBdFuncoesDiversas.gDrTabelaSfa("Numero do Relogio")

            xLocal = 19
            identidade = gBdFuncoesDiversas.gDrTabelaSfa("Identidade do Cliente")

            xLocal = 20
            celular = gBdFuncoesDiversas.gDrTabelaSfa("Celular")

            xLocal = 21
            cpf = gBdFuncoesDiversas.gDrTabelaSfa("CPF")

            xLocal = 22
            data_nascimento = If(IsDBNull(gBdFuncoesDiversas.gDrTabelaSfa("Data de Nascimento")), Nothing, gBdFuncoesDiversas.gDrTabelaSfa("Data de Nascimento"))

            xLocal = 23
            valor_partida = gBdFuncoesDiversas.gDrTabelaSfa("Valor da Partida")

            xLocal = 24
            data_alteracao = If(IsDBNull(gBdFuncoesDiversas.gDrTabelaSfa("Data da Alteracao")), Nothing, gBdFuncoesDiversas.gDrTabelaSfa("Data da Alteracao"))

            xLocal = 25
            id_sincronismo = gBdFuncoesDiversas.gDrTabelaSfa("Id Sincronismo")

        Catch ex As Exception
            ' After an error the properties already copied hold the new row's values and the rest
            ' keep their previous ones; Localizar turns this flag into a False result.
            mErroAtribuiValor = True
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & CStr(xLocal))
        End Try
    End Sub


    ''' <summary>
    ''' The result is True when a row is found and, if pAtribuiValor is True, AtribuiValor copied
    ''' it without error; AtribuiValor logs its own errors. The reader is closed here only
    ''' when pAtribuiValor and pFecha are both True. With pAtribuiValor False, the reader stays open
    ''' whatever pFecha says.
    ''' </summary>
    Private Function Localizar(Optional ByVal pQtdRegistro As Int16 = 1,
                              Optional ByVal pLeRegistro As Boolean = True,
                              Optional ByVal pAtribuiValor As Boolean = True,
                              Optional ByVal pFecha As Boolean = True) As Boolean
        ' FINALIDADE: Ler um ou mais registros da tabela
        ' PARAMETROS: QtdRegistro    = Quantidade de registros a serem retornados
        '             LeRegistro     = Indica se deve ser executado o Read() no DR
        '             AtribuiValor   = Indica se deve chamar a funcao para atribuir valores aos atributos da classe
        '             Fecha          = Indica se deve chamar a funcao para fechar o DR
        ' RETORNO   : Boolean

        Localizar = False

        ' The four options are passed straight to LocalizarRegistroSfa, which receives no SQL and
        ' works on what is in sbSQL.
        If gBdFuncoesDiversas.LocalizarRegistroSfa(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True
            If pAtribuiValor Then
                ' AtribuiValor must run before the reader is closed, since it reads gDrTabelaSfa.
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderSfa(True, True)
                End If
                ' The flag is checked after closing, so a failed copy still closes the reader when
                ' pFecha is True.
                If mErroAtribuiValor Then Localizar = False
            End If
        End If
    End Function


    ''' <summary>
    ''' Builds the full SELECT of all 25 Mesa columns followed by pCondicao and pTipoOrdem, each
    ''' after a space: LocalizarCodigo(7) gives "... FROM Mesa  WHERE Codigo = 7 " with an empty
    ''' order part.
    ''' </summary>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, Optional ByVal pTipoOrdem As String = "")
        '--------------------------------------------------------------------
        ' Prepara o sbSql com o comando SELECT básico da tabela
        ' PCondicao = Condicao da pesquisa / Ordem
        '--------------------------------------------------------------------

        sbSQL.Clear()
        ' The column order here does not matter to AtribuiValor, which reads each field by name.
        sbSQL.Append("SELECT Codigo, Nome, Endereco, Bairro, Cidade, Estado, CEP, CNPJ, [Inscricao Estadual], Telefone, Regiao, [Tipo de Mesa], [Data Ultima Locacao], [Data Ultimo Acerto], Desconto, Percentual, Observacao, [Numero do Relogio], [Identidade do Cliente], Celular, CPF, [Data de Nascimento], [Valor da Partida], [Data da Alteracao], [Id Sincronismo]")
        sbSQL.Append(" FROM Mesa")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub

#End Region

End Class
