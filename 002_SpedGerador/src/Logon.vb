' Shows a modal logon dialog. The user combo is bound to the user list, and the password is
' checked through the shared cUsuarioWeb instance. On success, the chosen code goes into
' gFuncoesDiversas.gCodigoUsuarioWeb and the form closes. Callers read AcessoPermitido after
' ShowDialog returns, and the Enter key moves from the combo to the password box and then to
' login.
Imports BrabeRio

Public Class Logon

    Dim Usuario As New cUsuarioWeb


    ''' <summary>
    ''' Read by the caller once the dialog closes; it is True only after ValidarAcessoUsuario
    ''' accepts the selection, and False after cancel or a failed attempt.
    ''' </summary>
    Public Property AcessoPermitido As Boolean

    Private Sub Logon_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' Preenche cbo de Usuário
        PreencherCboUsuario()

        ' Foco no combo
        Me.ActiveControl = cboUsuario
    End Sub

    Private Sub btnLogin_Click(sender As System.Object, e As System.EventArgs) Handles btnLogin.Click

        AcessoPermitido = False


        'Valida se o login e senha digitados são válidos
        If Me.ValidarCampos Then

            If Not Usuario.ValidarAcessoUsuario(cboUsuario.SelectedValue, txtSenha.Text) Then

                MessageBox.Show("Acesso negado.", "Logon do Sistema", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Me.txtSenha.Focus()

            Else

                ' Stores the selected Codigo globally; the menu form closes itself on Load while
                ' this value is zero.
                gFuncoesDiversas.gCodigoUsuarioWeb = cboUsuario.SelectedValue
                AcessoPermitido = True

                Me.Close()

            End If
        End If

    End Sub

    Private Sub btnCancelar_Click(sender As System.Object, e As System.EventArgs) Handles btnCancelar.Click

        AcessoPermitido = False

        Me.Close()

    End Sub

    Private Sub cboUsuario_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles cboUsuario.KeyPress

        Dim KeyAscii As Short = CType(Microsoft.VisualBasic.Asc(e.KeyChar), Short)

        ' Enter (13) moves focus to the password box; zeroing KeyAscii then marks the key as
        ' handled so the combo ignores it.
        If KeyAscii = 13 Then
            KeyAscii = 0
            txtSenha.Focus()
        End If

        If KeyAscii = 0 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Returns False after showing a message and focusing the offending control; a password made
    ''' only of spaces counts as empty.
    ''' </summary>
    Private Function ValidarCampos() As Boolean

        Dim Resp As Boolean = False

        ' Verifica se um item foi selecionado
        If cboUsuario.SelectedIndex < 0 Then
            MessageBox.Show("Selecione um usuário", "Logon do Sistema", MessageBoxButtons.OK, MessageBoxIcon.Information)
            cboUsuario.Focus()
            Exit Function
        End If

        If String.IsNullOrEmpty(txtSenha.Text.Trim) Then
            MessageBox.Show("Informe a senha do usuário", "Logon do Sistema", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtSenha.Focus()
            Exit Function
        End If

        Resp = True

        Return Resp

    End Function

    Private Sub PreencherCboUsuario()

        cboUsuario.DisplayMember = "Nome para Login"
        cboUsuario.ValueMember = "Codigo"
        ' Binding the DefaultView of the first table makes SelectedValue return the row's Codigo
        ' column, which is what login and the access-level lookup receive.
        cboUsuario.DataSource = Usuario.ObtenhaTodosUsuarios(1).Tables(0).DefaultView

    End Sub

    Private Sub txtSenha_GotFocus(sender As Object, e As System.EventArgs) Handles txtSenha.GotFocus
        txtSenha.SelectAll()
    End Sub

    Private Sub txtSenha_KeyPress(sender As Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtSenha.KeyPress

        Dim KeyAscii As Short = CType(Microsoft.VisualBasic.Asc(e.KeyChar), Short)

        If KeyAscii = 13 Then
            KeyAscii = 0
            ' Enter in the password box runs the same path as clicking Login; that handler does
            ' not use the null sender and args.
            btnLogin_Click(Nothing, Nothing)
        End If

    End Sub

    Private Sub cboUsuario_Leave(sender As Object, e As System.EventArgs) Handles cboUsuario.Leave

        If cboUsuario.SelectedIndex >= 0 Then

            ' Refreshes the access-level text only when the selection differs from the Codigo held
            ' by the shared cUsuarioWeb; CShort needs the value to fit in a Short.
            If Not Usuario.Codigo = CShort(cboUsuario.SelectedValue) Then

                txtNivelAcesso.Text = Usuario.ObtenhaNomeNivelAcesso(cboUsuario.SelectedValue)

            End If

        End If

    End Sub

End Class
