''' <summary>
''' Answers the modal dialogs (MessageBox, InputBox, forms shown with ShowDialog) that the code under
''' test opens, as a user would: a timer on the UI thread clicks the button whose text is the answer
''' and keeps the texts of the dialogs it saw.
''' </summary>
Public Class Dialogos
    Implements IDisposable

    Private ReadOnly lTimer As New Timer With {.Interval = 150}
    Private ReadOnly lRespostas As New Queue(Of String)
    Private ReadOnly lRespostaPadrao As String
    Public ReadOnly Mensagens As New List(Of String)

    ''' <summary>pRespostas: the button texts to click, in order; after them, pRespostaPadrao.</summary>
    Public Sub New(Optional pRespostaPadrao As String = "OK", Optional pRespostas As String() = Nothing)
        lRespostaPadrao = pRespostaPadrao
        If pRespostas IsNot Nothing Then Array.ForEach(pRespostas, Sub(r) lRespostas.Enqueue(r))
        AddHandler lTimer.Tick, AddressOf Responde
        lTimer.Start()
    End Sub

    Private Sub Responde(sender As Object, e As EventArgs)
        For Each lForm As Form In Application.OpenForms.Cast(Of Form).Reverse.ToList ' the newest dialog is the one on top
            If Not lForm.Modal OrElse Not lForm.Visible Then Continue For
            Dim lResposta As String = If(lRespostas.Count > 0, lRespostas.Peek, lRespostaPadrao)
            Dim lBotao As Button = Botoes(lForm).FirstOrDefault(Function(b) Mesmo(b.Text, lResposta))
            If lBotao Is Nothing Then Continue For
            If lRespostas.Count > 0 Then lRespostas.Dequeue()
            Mensagens.Add(String.Join(" ", Textos(lForm)))
            lBotao.PerformClick()
            Exit For
        Next
    End Sub

    ' Mono's MessageBox labels its buttons in English: "Sim" also answers "Yes", and so on.
    Private Shared ReadOnly lSinonimos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"Sim", "Yes"}, {"Não", "No"}, {"Cancelar", "Cancel"}}

    Private Shared Function Mesmo(pTexto As String, pResposta As String) As Boolean
        pTexto = pTexto.Replace("&", "")
        Return pTexto.Equals(pResposta, StringComparison.OrdinalIgnoreCase) OrElse (lSinonimos.ContainsKey(pResposta) AndAlso pTexto.Equals(lSinonimos(pResposta), StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function Botoes(pControle As Control) As IEnumerable(Of Button)
        Return pControle.Controls.Cast(Of Control).SelectMany(Function(c) If(TypeOf c Is Button, {DirectCast(c, Button)}, Botoes(c)))
    End Function

    Private Shared Function Textos(pControle As Control) As IEnumerable(Of String)
        ' A MessageBox draws its text itself and keeps it in a private field.
        Dim lCampo = pControle.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return {pControle.Text, If(lCampo Is Nothing, "", CStr(lCampo.GetValue(pControle)))}.Concat(pControle.Controls.Cast(Of Control).SelectMany(Function(c) Textos(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        lTimer.Stop()
        lTimer.Dispose()
    End Sub
End Class
