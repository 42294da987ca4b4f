' Holds one shared instance each of cFuncoesDiversas and cBdFuncoesDiversas, which cUsuarioWeb
' uses for logging and for its connection, plus a shared StringBuilder and an e-mail check.
Imports System.Text

Public Module mRnFuncoesDiversas

    Public ReadOnly gFuncoesDiversas As New cFuncoesDiversas
    Public ReadOnly gBdFuncoesDiversas As New cBdFuncoesDiversas
    Public ReadOnly sbSQL As New StringBuilder

    Public Const vbKeyBack As Short = 8

    Public Function ValidaEmail(pEmail As String) As Boolean
        If String.IsNullOrWhiteSpace(pEmail) Then Return False
        Try
            Return New System.Net.Mail.MailAddress(pEmail).Address = pEmail.Trim
        Catch
            Return False
        End Try
    End Function

End Module

Public Enum TIPO_CAMPO As Short
    _1_CAMPO = 1
    _2_CAMPOS = 2
End Enum

Namespace Global.BANCO
    Public Enum BancoDados As Short
        sqlInsert = 1
        sqlUpdate = 2
    End Enum
End Namespace
