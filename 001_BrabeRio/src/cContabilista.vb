Option Strict Off
Option Explicit On


Public Class cContabilista

#Region "Propriedades da Tabela"
    ''' <summary>
    ''' Campo Codigo - Numeric
    ''' </summary>
    ''' <value> Codigo </value>
    ''' <returns> Codigo </returns>
    Public Property Codigo As Short

    ''' <summary>
    ''' Campo Nome - Alfa
    ''' </summary>
    ''' <value> Nome </value>
    ''' <returns> Nome </returns>
    Public Property Nome As String

    ''' <summary>
    ''' Campo CPF - Alfa
    ''' </summary>
    ''' <value> CPF </value>
    ''' <returns> CPF </returns>
    Public Property CPF As String

    ''' <summary>
    ''' Campo CRC - Alfa
    ''' </summary>
    ''' <value> CRC </value>
    ''' <returns> CRC </returns>
    Public Property CRC As String

    ''' <summary>
    ''' Campo CNPJ - Alfa
    ''' </summary>
    ''' <value> CNPJ </value>
    ''' <returns> CNPJ </returns>
    Public Property CNPJ As String

    ''' <summary>
    ''' Campo Endereco - Alfa
    ''' </summary>
    ''' <value> Endereco </value>
    ''' <returns> Endereco </returns>
    Public Property Endereco As String

    ''' <summary>
    ''' Campo Numero - Alfa
    ''' </summary>
    ''' <value> Numero </value>
    ''' <returns> Numero </returns>
    Public Property Numero As String

    ''' <summary>
    ''' Campo Complemento - Alfa
    ''' </summary>
    ''' <value> Complemento </value>
    ''' <returns> Complemento </returns>
    Public Property Complemento As String

    ''' <summary>
    ''' Campo Bairro - Alfa
    ''' </summary>
    ''' <value> Bairro </value>
    ''' <returns> Bairro </returns>
    Public Property Bairro As String

    ''' <summary>
    ''' Campo Cidade - Alfa
    ''' </summary>
    ''' <value> Cidade </value>
    ''' <returns> Cidade </returns>
    Public Property Cidade As String

    ''' <summary>
    ''' Campo Estado - Alfa
    ''' </summary>
    ''' <value> Estado </value>
    ''' <returns> Estado </returns>
    Public Property Estado As String

    ''' <summary>
    ''' Campo CEP - Alfa
    ''' </summary>
    ''' <value> CEP </value>
    ''' <returns> CEP </returns>
    Public Property CEP As String

    ''' <summary>
    ''' Campo Telefone - Alfa
    ''' </summary>
    ''' <value> Telefone </value>
    ''' <returns> Telefone </returns>
    Public Property Telefone As String

    ''' <summary>
    ''' Campo Fax - Alfa
    ''' </summary>
    ''' <value> Fax </value>
    ''' <returns> Fax </returns>
    Public Property Fax As String

    ''' <summary>
    ''' Campo Email - Alfa
    ''' </summary>
    ''' <value> Email </value>
    ''' <returns> Email </returns>
    Public Property Email As String
#End Region

#Region "Alterar"
    ''' <summary>
    ''' Alterar registro da tabela Contabilista
    ''' </summary>
    ''' <returns>True ou False</returns>
    Public Function Alterar(ByVal pCodigo As Short) As Boolean
        Alterar = False

        Try
            sbSQL.Clear()
            sbSQL.Append("UPDATE Contabilista SET ")
            gBdFuncoesDiversas.sqlNumeroSB(2, "Codigo = ", Codigo.ToString, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Nome = ", Nome, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CPF = ", CPF, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CRC = ", CRC, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CNPJ = ", CNPJ, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Endereco = ", Endereco, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Numero = ", Numero, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Complemento = ", Complemento, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Bairro = ", Bairro, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Cidade = ", Cidade, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Estado = ", Estado, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", CEP = ", CEP, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Telefone = ", Telefone, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Fax = ", Fax, gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(2, ", Email = ", Email, gBdFuncoesDiversas.bdEnumAzure)
            sbSQL.Append(" WHERE Codigo = " & pCodigo)

            Alterar = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Alterar")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Alterar - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
#End Region

#Region "Excluir"
    ''' <summary>
    ''' Excluir registro da tabela Contabilista
    ''' </summary>
    ''' <returns>True ou False</returns>
    Public Function Excluir(ByVal pCodigo As Short) As Boolean
        Excluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("DELETE FROM Contabilista")
            sbSQL.Append(" WHERE Codigo = " & pCodigo)

            Excluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Excluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Excluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
#End Region

#Region "Incluir"
    ''' <summary>
    ''' Adiciona registro na tabela Contabilista
    ''' </summary>
    ''' <returns>True ou False</returns>
    Public Function Incluir() As Boolean
        Incluir = False

        Try
            sbSQL.Clear()
            sbSQL.Append("INSERT INTO Contabilista ( Codigo, Nome, CPF, CRC, CNPJ, Endereco, Numero, ")
            sbSQL.Append("Complemento, Bairro, Cidade, Estado, CEP, ")
            sbSQL.Append("Telefone, Fax, Email ) VALUES ( ")
            gBdFuncoesDiversas.sqlNumeroSB(1, Codigo.ToString, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Nome, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CPF, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CRC, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CNPJ, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Endereco, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Numero, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Complemento, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Bairro, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Cidade, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Estado, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, CEP, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Telefone, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Fax, ", ", gBdFuncoesDiversas.bdEnumAzure)
            gBdFuncoesDiversas.sqlTextoSB(1, Email, " )", gBdFuncoesDiversas.bdEnumAzure)

            Incluir = gBdFuncoesDiversas.ExecutaCmdAzure(sbSQL.ToString, Me.GetType.Name & ":Incluir")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":Incluir - Erro", Err.Description, sbSQL.ToString)
        End Try
    End Function
#End Region

#Region "Localizar"
    ''' <summary>
    ''' Localizar registro na tabela Contabilista pelo Codigo
    ''' </summary>
    ''' <returns>True ou False</returns>
    Public Function LocalizarCodigo(ByVal pCodigo As Short) As Boolean
        Dim vCondicao As String
        LocalizarCodigo = False

        vCondicao = " WHERE Codigo = " & pCodigo
        PreparaSbSQL(vCondicao)
        LocalizarCodigo = Localizar(1)
    End Function

    ''' <summary>
    ''' Localizar registro na tabela Contabilista pelo Nome
    ''' </summary>
    ''' <returns>True ou False</returns>
    Public Function LocalizarNome(ByVal pNome As String) As Boolean
        LocalizarNome = False

        PreparaSbSQL(" WHERE Nome = " & gFuncoesDiversas.PreparaTexto(pNome, gBdFuncoesDiversas.bdEnumAzure))
        LocalizarNome = Localizar(1)
    End Function

    ''' <summary>
    ''' Localizar registro na tabela Contabilista pelo último Código
    ''' </summary>
    ''' <returns>True ou False</returns>
    Public Function LocalizarUltimo() As Boolean
        LocalizarUltimo = False

        PreparaSbSQL("", "ORDER BY Codigo DESC")
        LocalizarUltimo = Localizar(1)
    End Function
#End Region

#Region "Outros"
    ''' <summary>
    ''' Monta um DataSet para a tabela Contabilista
    ''' </summary>
    ''' <returns>DataSet</returns>
    Public Function MontaDS(ByVal pSQL As String) As DataSet
        Dim daTabela As System.Data.SqlClient.SqlDataAdapter
        Dim dsTabela As New Data.DataSet

        Try
            daTabela = New System.Data.SqlClient.SqlDataAdapter(pSQL, gBdFuncoesDiversas.gConnAzure)
            daTabela.Fill(dsTabela, "Contabilista")
            MontaDS = dsTabela
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":MontaDS - Erro", Err.Description, pSQL)
            MontaDS = dsTabela
        End Try
    End Function

    ''' <summary>
    ''' Próximo código disponível para a tabela Contabilista
    ''' </summary>
    ''' <returns>Short</returns>
    Public Function ProximoCodigo() As Short
        ProximoCodigo = 1

        sbSQL.Clear()
        sbSQL.Append("SELECT Codigo")
        sbSQL.Append(" FROM Contabilista")
        sbSQL.Append(" ORDER BY Codigo DESC")

        If Localizar(1, False, False, False) Then
            If gBdFuncoesDiversas.gDrTabelaAzure.Read Then
                ProximoCodigo = gBdFuncoesDiversas.gDrTabelaAzure("Codigo") + 1
            End If
        End If

        gBdFuncoesDiversas.gDrTabelaAzure.Close()
    End Function
#End Region

#Region "Funções Internas da Classe"
    ''' <summary>
    ''' Ler dados da tabela Contabilista
    ''' </summary>
    Private Sub AtribuiValor()
        Dim vLocal As Short
        Try
            vLocal = 1
            Codigo = gBdFuncoesDiversas.gDrTabelaAzure.Item("Codigo")
            vLocal = 2
            Nome = gBdFuncoesDiversas.gDrTabelaAzure.Item("Nome")
            vLocal = 3
            CPF = gBdFuncoesDiversas.gDrTabelaAzure.Item("CPF")
            vLocal = 4
            CRC = gBdFuncoesDiversas.gDrTabelaAzure.Item("CRC")
            vLocal = 5
            CNPJ = gBdFuncoesDiversas.gDrTabelaAzure.Item("CNPJ")
            vLocal = 6
            Endereco = gBdFuncoesDiversas.gDrTabelaAzure.Item("Endereco")
            vLocal = 7
            Numero = gBdFuncoesDiversas.gDrTabelaAzure.Item("Numero")
            vLocal = 8
            Complemento = gBdFuncoesDiversas.gDrTabelaAzure.Item("Complemento")
            vLocal = 9
            Bairro = gBdFuncoesDiversas.gDrTabelaAzure.Item("Bairro")
            vLocal = 10
            Cidade = gBdFuncoesDiversas.gDrTabelaAzure.Item("Cidade")
            vLocal = 11
            Estado = gBdFuncoesDiversas.gDrTabelaAzure.Item("Estado")
            vLocal = 12
            CEP = gBdFuncoesDiversas.gDrTabelaAzure.Item("CEP")
            vLocal = 13
            Telefone = gBdFuncoesDiversas.gDrTabelaAzure.Item("Telefone")
            vLocal = 14
            Fax = gBdFuncoesDiversas.gDrTabelaAzure.Item("Fax")
            vLocal = 15
            Email = gBdFuncoesDiversas.gDrTabelaAzure.Item("Email")
        Catch ex As Exception
            gFuncoesDiversas.CriaLog(Me.GetType.Name & ":AtribuiValor - Erro não identificado.", Err.Description, "xLocal=" & vLocal)
        End Try
    End Sub

    ''' <summary>
    ''' Localizar conforme a util.sbSQL e retorna os valores da tabela Contabilista
    ''' </summary>
    ''' <param name="pQtdRegistro">Quantidade de registro a ser lido</param>
    ''' <param name="pLeRegistro">Se TRUE, executa o ReadAzure</param>
    ''' <param name="pAtribuiValor">Se TRUE, executa o AtribuiValor</param>
    Private Function Localizar(ByVal pQtdRegistro As Short, Optional ByVal pLeRegistro As Boolean = True, Optional ByVal pAtribuiValor As Boolean = True, Optional ByVal pFecha As Boolean = True) As Boolean
        Localizar = False

        If gBdFuncoesDiversas.LocalizarRegistroAzure(pQtdRegistro, pLeRegistro, pAtribuiValor, pFecha, Me.GetType.Name & ":Localizar:") Then
            Localizar = True

            If pAtribuiValor Then
                AtribuiValor()
                If pFecha Then
                    gBdFuncoesDiversas.FechaCmdDataReaderAzure(True, True)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Preparar sentença SQL para leitura de dados
    ''' </summary>
    ''' <param name="pCondicao">Adiciona condição de leitura</param>
    ''' <param name="pTipoOrdem">Adiciona a ordenação da consulta</param>
    Private Sub PreparaSbSQL(ByVal pCondicao As String, Optional ByVal pTipoOrdem As String = "")
        sbSQL.Clear()

        sbSQL.Append("SELECT Codigo, Nome, CPF, CRC, CNPJ, Endereco, Numero, Complemento, Bairro, Cidade, Estado, CEP, Telefone, Fax, Email FROM Contabilista")
        sbSQL.Append(" ")
        sbSQL.Append(pCondicao)
        sbSQL.Append(" ")
        sbSQL.Append(pTipoOrdem)
    End Sub
#End Region

End Class
