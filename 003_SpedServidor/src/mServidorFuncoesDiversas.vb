Imports System.Text
Imports BrabeRio

Public Module mServidorFuncoesDiversas

    Public ReadOnly gFuncoesDiversas As cFuncoesDiversas = mRnFuncoesDiversas.gFuncoesDiversas
    Public ReadOnly gBdFuncoesDiversas As cBdFuncoesDiversas = mRnFuncoesDiversas.gBdFuncoesDiversas
    Public ReadOnly sbSQL As StringBuilder = mRnFuncoesDiversas.sbSQL
    Public ReadOnly gConexaoAzure As New cConexaoAzure
    Public gString As String = ""

End Module
