' The SQL literals that every data class builds for the central database, and the date masks of the forms.
Public Class FuncoesDiversasTests

    ''' <summary>
    ''' sbSQL is one shared builder. It is cleared first so the result holds only what pAcao
    ''' appended, then read right after the call.
    ''' </summary>
    Private Function Monta(pAcao As Action) As String
        sbSQL.Clear()
        pAcao()
        Return sbSQL.ToString
    End Function

    <Fact>
    Public Sub ValoresDoInsertEDoUpdateNoFormatoDoAzure()
        Dim lAzure = gBdFuncoesDiversas.bdEnumAzure
        ' The apostrophe is doubled inside the quoted literal, and the separator is appended after
        ' the value.
        Assert.Equal("'O''Brien', ", Monta(Sub() gBdFuncoesDiversas.sqlTextoSB(Global.BANCO.BancoDados.sqlInsert, "O'Brien", ", ", lAzure)))
        ' For the Azure database the date becomes a quoted year/month/day literal. Date.MinValue
        ' on the next line becomes Null instead.
        Assert.Equal("'2024/03/25' )", Monta(Sub() gBdFuncoesDiversas.sqlDataSB(TIPO_CAMPO._1_CAMPO, CStr(#3/25/2024#), " )", lAzure)))
        Assert.Equal("Null, ", Monta(Sub() gBdFuncoesDiversas.sqlDataSB(TIPO_CAMPO._1_CAMPO, CStr(Date.MinValue), ", ", lAzure)))
        ' Values are padded to ten integer digits with four decimals, the sign first: −7,125 gives
        ' -000000007.1250.
        Assert.Equal("-000000007.1250, ", Monta(Sub() gBdFuncoesDiversas.sqlValorSB(TIPO_CAMPO._1_CAMPO, (-7.125D).ToString, ", ", lAzure)))
        Assert.Equal(", Valor = 0000001234.5000", Monta(Sub() gBdFuncoesDiversas.sqlValorSB(Global.BANCO.BancoDados.sqlUpdate, ", Valor = ", (1234.5D).ToString, lAzure)))
        Assert.Equal(", Ativo = 1", Monta(Sub() gBdFuncoesDiversas.sqlBoleanoSB(TIPO_CAMPO._2_CAMPOS, ", Ativo = ", True.ToString, lAzure)))
        ' The text 13,5 is rounded to the whole number 14 before it is written.
        Assert.Equal(", Codigo = 14", Monta(Sub() gBdFuncoesDiversas.sqlNumeroSB(TIPO_CAMPO._2_CAMPOS, ", Codigo = ", "13,5", lAzure)))
    End Sub

    <Fact>
    Public Sub CondicoesDoWhereSegundoOBanco()
        ' The same date is year/month/day for Azure and day/month/year for the other database.
        Assert.Equal("'2024/03/25'", gFuncoesDiversas.PreparaData(#3/25/2024#, gFuncoesDiversas.bdEnumAzure))
        Assert.Equal("'25/03/2024'", gFuncoesDiversas.PreparaData(#3/25/2024#, gFuncoesDiversas.bdEnumSgp))
        Assert.Equal("1", gFuncoesDiversas.PreparaBooleano(True, gFuncoesDiversas.bdEnumAzure))
        Assert.Equal("0", gFuncoesDiversas.PreparaBooleano(False, gFuncoesDiversas.bdEnumAzure))
    End Sub

    <Fact>
    Public Sub MascaraEDesmascaraData()
        Assert.Equal("25032024", gFuncoesDiversas.DesmascaraData("25/03/2024"))
        Assert.Equal("25/03/2024", gFuncoesDiversas.MascaraData("25032024"))
        ' Single-digit days are padded with a zero, a two-digit year comes back with four digits,
        ' and slashes in the input are accepted.
        Assert.Equal("05/03/2024", gFuncoesDiversas.MascaraData("5032024"))
        Assert.Equal("25/03/2024", gFuncoesDiversas.MascaraData("250324"))
        Assert.Equal("05/03/2024", gFuncoesDiversas.MascaraData("5/3/2024"))
    End Sub

End Class
