''' <summary>
''' Hosts the main SPED menu behind a logon gate: the constructor shows the Logon dialog modally
''' right after InitializeComponent, so logon finishes before the menu loads. On Load, the title
''' gets gFuncoesDiversas.gVersaoSped, and the form closes itself when gCodigoUsuarioWeb is zero,
''' since Logon sets it only on a successful login. Menu items and buttons open the same two
''' generator forms modally inside Using blocks, so each is disposed when closed. Closing the menu
''' writes a log entry through gFuncoesDiversas.CriaLog.
''' </summary>
Public Class MenuGerador

    Private TelaLogon As Logon

    Private Sub MenuGerador_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        gFuncoesDiversas.CriaLog(Me.GetType.Name & ".MenuGerador_FormClosed Fechando aplicativo.", "", "")
    End Sub

    Private Sub MenuGerador_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Me.Text = "Menu Sped Fiscal (Gerador) " & gFuncoesDiversas.gVersaoSped

        If gFuncoesDiversas.gCodigoUsuarioWeb = 0 Then
            Me.Close()
            Exit Sub
        End If

    End Sub

    Private Sub GeraArquivoEfdIcmsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles GeraArquivoEfdIcmsToolStripMenuItem.Click

        Using gera As New GeraArquivoSpedFiscal
            gera.ShowDialog()
        End Using


    End Sub

    Private Sub GeraArquivoEfdPisCofinsToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles GeraArquivoEfdPisCofinsToolStripMenuItem.Click

        Using geraContrib As New GeraArquivoEfdPisCofins
            geraContrib.ShowDialog()
        End Using

    End Sub

    Public Sub New()

        ' No método InitializeComponent, chame toda a inicialização do Designer
        InitializeComponent()


        ' Adicione qualquer inicialização após a chamada InitializeComponent().
        ValidaAcessoSistema()


    End Sub

    Private Function ValidaAcessoSistema() As Boolean

        TelaLogon = New Logon()
        TelaLogon.ShowDialog()

        Return TelaLogon.AcessoPermitido

    End Function

    Private Sub btnSpedFiscal_Click(sender As System.Object, e As System.EventArgs) Handles btnSpedFiscal.Click

        Using gera As New GeraArquivoSpedFiscal
            gera.ShowDialog()
        End Using

    End Sub

    Private Sub btnSpedContribuicoes_Click(sender As System.Object, e As System.EventArgs) Handles btnSpedContribuicoes.Click

        Using geraContrib As New GeraArquivoEfdPisCofins
            geraContrib.ShowDialog()
        End Using

    End Sub


End Class
