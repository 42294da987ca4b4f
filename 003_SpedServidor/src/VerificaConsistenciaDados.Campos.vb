' Handles this form's input and action events: the date and company-code boxes, the company combo,
' the MFD download button and three menu actions. The date boxes drop their mask on entry and put
' it back on exit. Enter moves focus along the chain code, start date, end date, check button, and
' other keys go through gFuncoesDiversas.ValidaInteiro. Picking a company, by code or by combo,
' opens the shared Azure connection around DefineEmpresa and shows lEmpresa's database address.
' The actions check ValidaCampos, copy the box dates into lDataInicial and lDataFinal, and run
' their work inside an open connection. A failed Azure open ends the application.
Partial Public Class VerificaConsistenciaDados
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works against the client cloud database, not Azure. The connection opened by AbreBdSgpNuvem
    ''' is closed on both the normal and the exception path. The early Exit Sub after a failed open
    ''' skips that close, but Finally still clears the status label.
    ''' </summary>
    Private Sub btnDownloadMfd_Click(sender As System.Object, e As System.EventArgs) Handles btnDownloadMfd.Click
        If ValidaCampos() Then
            ' The dates are kept in the form-level fields shared with the other routines and
            ' passed explicitly to GravaArquivosNoHD below.
            lDataInicial = txtDataInicial.Text
            lDataFinal = txtDataFinal.Text

            Try
                lblMensagem.Text = "Aguarde... Abrindo Conexão com o BD Cliente Nuvem..."
                ' DoEvents lets the label repaint before the connection attempt blocks the UI
                ' thread.
                Application.DoEvents()
                If Not AbreBdSgpNuvem() Then
                    MessageBox.Show("Erro ao conectar com banco do cliente.", "Erro de Conexão com bd Cliente Nuvem.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    gFuncoesDiversas.CriaLog(MyClass.GetType().Name & ".btnVerificarConsistencia_KeyPress Erro ao conectar com o bd do Cliente Nuvem.")
                    Exit Sub
                End If

                'PEGA OS ARQUIVOS MFD'S NO SERVIDOR E GRAVA NO HD
                If ExisteArquivoNoPeriodo("") Then
                    lblMensagem.Text = "Aguarde... Gravando no computador local os Arquivos MFD..."
                    Application.DoEvents()
                    ' Writes the files for the company in gEmpresaBD over the stored range into
                    ' the fixed folder C:\Arquivos_SpedCerrado. The fifth argument is left at its
                    ' default.
                    If lSgpMovimentoCat52.GravaArquivosNoHD(gFuncoesDiversas.gEmpresaBD, lDataInicial, lDataFinal, "C:\Arquivos_SpedCerrado",, "MFD") Then
                        MessageBox.Show("Arquivos MFD gravados com sucesso!", "MFD Gravados!", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("Erro ao gravar os arquivos MFD.", "Erro ao Gravar MFD!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    MessageBox.Show("Arquivos MFD Inexistente!", "Inexistente MFD!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                lConexaoSgpNuvem.FechaConexao()


            Catch ex As Exception
                ' Any exception after the open is logged with Err.Description, which VB fills when
                ' the exception is caught. The connection is then closed before the user is
                ' warned.
                gFuncoesDiversas.CriaLog(Me.GetType().Name & ".btnDownloadMfd_Click Erro desconhecido.", Err.Description)
                lConexaoSgpNuvem.FechaConexao()
                MessageBox.Show("Erro ao baixar os arquivos MFD.", "Erro no Download MFD!", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Finally also runs after Exit Sub, so the label is cleared on every exit from the
                ' Try.
                lblMensagem.Text = ""
                Application.DoEvents()

            End Try



        End If
    End Sub

    Private Sub txtDataInicial_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtDataInicial.GotFocus
        ' Entering the box removes the mask so the user edits raw text. Selecting the first four
        ' characters lets typing overwrite them.
        txtDataInicial.Text = gFuncoesDiversas.DesmascaraData(txtDataInicial.Text)
        txtDataInicial.Select(0, 4)
    End Sub

    Private Sub txtDataInicial_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataInicial.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        ' Enter is turned into 0 before the digit check, so it both moves focus and is kept out of
        ' the box.
        If KeyAscii = 13 Then
            KeyAscii = 0
            txtDataFinal.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(KeyAscii)
        ' A zero after ValidaInteiro marks the key as rejected, and e.Handled stops the text box
        ' from receiving it.
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtDataInicial_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataInicial.LostFocus
        ' Putting the mask back on exit means the text copied by the action handlers, and parsed
        ' by CDate below, is in masked form.
        txtDataInicial.Text = gFuncoesDiversas.MascaraData(txtDataInicial.Text)
    End Sub


    Private Sub txtDataFinal_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtDataFinal.GotFocus

        txtDataFinal.Text = gFuncoesDiversas.DesmascaraData(txtDataFinal.Text)
        txtDataFinal.Select(0, 4)
    End Sub
    Private Sub txtDataFinal_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtDataFinal.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            KeyAscii = 0
            ' Enter in the end date ends the focus chain at the check button.
            btnVerificarConsistencia.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub
    Private Sub txtDataFinal_LostFocus(sender As Object, e As System.EventArgs) Handles txtDataFinal.LostFocus
        txtDataFinal.Text = gFuncoesDiversas.MascaraData(txtDataFinal.Text)
    End Sub

    Private Sub txtCodigo_GotFocus(sender As System.Object, e As System.EventArgs) Handles txtCodigo.GotFocus
        ' Selecting everything lets a newly typed code replace the old one.
        txtCodigo.SelectAll()
    End Sub
    Private Sub txtCodigo_KeyPress(sender As System.Object, e As System.Windows.Forms.KeyPressEventArgs) Handles txtCodigo.KeyPress
        Dim KeyAscii As Short = CShort(Asc(e.KeyChar))
        If KeyAscii = 13 Then
            KeyAscii = 0
            txtDataInicial.Focus()
        End If
        gFuncoesDiversas.ValidaInteiro(KeyAscii)
        If KeyAscii = 0 Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtCodigo_LostFocus(sender As System.Object, e As System.EventArgs) Handles txtCodigo.LostFocus
        ' Val yields 0 for blank or non-numeric text, so leaving an empty box does not trigger a
        ' lookup.
        If Val(txtCodigo.Text) > 0 Then
            ' Setting SelectedValue raises SelectedValueChanged, which writes the combo's value
            ' back into txtCodigo.
            cboEmpresa.SelectedValue = CShort(txtCodigo.Text)
            lblConexao.Text = "Conexão: "
            ' Azure stays open only for DefineEmpresa. If DefineEmpresa fails, the label is left
            ' showing just "Conexão: " with no address.
            If gConexaoAzure.AbreConexao() Then
                If DefineEmpresa(cboEmpresa.SelectedValue) Then
                    lblConexao.Text &= lEmpresa.IPBD & "," & lEmpresa.PortaBD
                End If
                gConexaoAzure.FechaConexao()
            Else
                ' End terminates the whole process right after the log entry, so nothing after
                ' this runs.
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gFuncoesDiversas.CriaLog(MyClass.GetType().Name & ".txtCodigo_LostFocus Erro ao conectar com o Azure.")
                End
            End If
        End If
    End Sub
    Private Sub cboEmpresa_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles cboEmpresa.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Marking Enter handled keeps the combo from acting on it. Focus goes to the start
            ' date, skipping txtCodigo.
            e.Handled = True
            txtDataInicial.Focus()
        End If
    End Sub

    Private Sub cboEmpresa_LostFocus(sender As Object, e As System.EventArgs) Handles cboEmpresa.LostFocus
        ' Every exit from the combo repeats the Azure lookup, even when the selection did not
        ' change.
        txtCodigo.Text = cboEmpresa.SelectedValue
        lblConexao.Text = "Conexão: "
        If gConexaoAzure.AbreConexao() Then
            If DefineEmpresa(cboEmpresa.SelectedValue) Then
                lblConexao.Text &= lEmpresa.IPBD & "," & lEmpresa.PortaBD
            End If
            gConexaoAzure.FechaConexao()
        Else
            MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
            gFuncoesDiversas.CriaLog(MyClass.GetType().Name & ".cboEmpresa_Leave Erro ao conectar com o Azure.")
            End
        End If
    End Sub

    Private Sub cboEmpresa_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles cboEmpresa.SelectedValueChanged
        ' Keeps the code box in step with each selection change, including changes made from
        ' txtCodigo_LostFocus.
        txtCodigo.Text = cboEmpresa.SelectedValue
    End Sub

    Private Sub CorrigeCupomCanceladoItemToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CorrigeCupomCanceladoItemToolStripMenuItem.Click
        If ValidaCampos() Then
            lDataInicial = txtDataInicial.Text
            lDataFinal = txtDataFinal.Text
            If gConexaoAzure.AbreConexao() Then

                If DefineEmpresa(cboEmpresa.SelectedValue) Then
                    ' Runs only when DefineEmpresa succeeded, and while the Azure connection is
                    ' still open. The connection is closed afterwards in either case.
                    LoopCorrigeCupomItemCancelado()
                End If
                gConexaoAzure.FechaConexao()
            Else
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gFuncoesDiversas.CriaLog(MyClass.GetType().Name & ".CorrigeCupomCanceladoItemToolStripMenuItem Erro ao conectar com o Azure.")
                End
            End If
        End If
    End Sub

    Private Sub Corrige3CasasDecimaisPosto55ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles Corrige3CasasDecimaisPosto55ToolStripMenuItem.Click
        If ValidaCampos() Then
            lDataInicial = txtDataInicial.Text
            lDataFinal = txtDataFinal.Text
            ' The focus leaves the code box first: its LostFocus opens and closes the shared Azure
            ' connection, which the message between the two passes would otherwise set off mid-job.
            dtgvTabela.Focus()
            If gConexaoAzure.AbreConexao() Then

                If DefineEmpresa(cboEmpresa.SelectedValue) Then
                    ' Same arrangement as the cancelled-item correction: it runs inside the open
                    ' Azure connection, only after a successful DefineEmpresa.
                    LoopCorrigeCupom4Casas_55()
                End If
                gConexaoAzure.FechaConexao()
            Else
                MessageBox.Show("Erro ao conectar com banco de dados Azure.", "Erro de Conexão com a Internet.", MessageBoxButtons.OK, MessageBoxIcon.Error)
                gFuncoesDiversas.CriaLog(MyClass.GetType().Name & ".Corrige3CasasDecimaisPosto55ToolStripMenuItem Erro ao conectar com o Azure.")
                End
            End If
        End If
    End Sub

    Private Sub ImportaCuponsPeloCat52ToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ImportaCuponsPeloCat52ToolStripMenuItem.Click
        ' No ValidaCampos here. The confirmation shows the raw box text, and
        ' lDataInicial/lDataFinal are not refreshed before GeraCupomPeloCat52, so they keep the
        ' values last stored by another action.
        If MessageBox.Show("Esta opção irá importar os Cupons Fiscais dentro do período de: " & txtDataInicial.Text & " a " & txtDataFinal.Text & "." & vbCrLf & "Deseja realmente importar esses Cupons?", "Importa Cupons do Cat52.", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
            GeraCupomPeloCat52()
            ' Button2 makes No the default, so pressing Enter leaves the dates unchanged.
            If MessageBox.Show("Deseja Adicionar 1 dia nas datas?", "Adiciona 1 Dia", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                ' CDate parses the masked text and AddDays handles month and year rollover. A
                ' range ending on the last day of a month moves to day 1 of the next month and is
                ' reformatted as dd/MM/yyyy.
                txtDataInicial.Text = Format(CDate(txtDataInicial.Text).AddDays(1), "dd/MM/yyyy")
                txtDataFinal.Text = Format(CDate(txtDataFinal.Text).AddDays(1), "dd/MM/yyyy")
                ' The shifted range is also stored in the fields, so the next import or correction
                ' uses it without retyping.
                lDataInicial = txtDataInicial.Text
                lDataFinal = txtDataFinal.Text
            End If
        End If
    End Sub

End Class
