Imports BrabeRio

Public Module mGeradorFuncoesDiversas

    ''' <summary>
    ''' Holds the reference that mRnFuncoesDiversas.gFuncoesDiversas has when this module is first
    ''' initialised.
    ''' </summary>
    Public ReadOnly gFuncoesDiversas As cFuncoesDiversas = mRnFuncoesDiversas.gFuncoesDiversas
    Public ReadOnly gConexaoAzure As New cConexaoAzure

End Module
