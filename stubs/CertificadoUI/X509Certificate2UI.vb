' Stand-in for Windows' certificate picker (System.Security's X509Certificate2UI.SelectFromCollection
' throws NotImplementedException under Mono). Built only when not on Windows; as NFETaltatix's own
' X509Certificate2UI it is found before the imported one. A modal list of the certificates'
' subjects with OK and Cancel.

Public Class X509Certificate2UI

    ''' <summary>
    ''' Returns the chosen certificate, or an empty collection on Cancel.
    ''' </summary>
    Public Shared Function SelectFromCollection(ByVal certificados As X509Certificate2Collection, ByVal titulo As String, ByVal mensagem As String, ByVal selecao As X509SelectionFlag) As X509Certificate2Collection
        Dim escolhidos As New X509Certificate2Collection
        Using f As New Form, lista As New ListBox, rotulo As New Label, ok As New Button, cancelar As New Button
            f.Text = titulo
            f.Size = New Size(520, 320)
            f.StartPosition = FormStartPosition.CenterScreen
            rotulo.Text = mensagem
            rotulo.SetBounds(10, 10, 480, 20)
            lista.SetBounds(10, 35, 480, 200)
            For Each c As X509Certificate2 In certificados
                lista.Items.Add(c.SubjectName.Name)
            Next
            If lista.Items.Count > 0 Then lista.SelectedIndex = 0
            ok.Text = "OK"
            ok.DialogResult = DialogResult.OK
            ok.SetBounds(320, 245, 80, 28)
            cancelar.Text = "Cancelar"
            cancelar.DialogResult = DialogResult.Cancel
            cancelar.SetBounds(410, 245, 80, 28)
            f.Controls.AddRange(New Control() {rotulo, lista, ok, cancelar})
            f.AcceptButton = ok
            f.CancelButton = cancelar
            If f.ShowDialog() = DialogResult.OK AndAlso lista.SelectedIndex >= 0 Then
                escolhidos.Add(certificados(lista.SelectedIndex))
            End If
        End Using
        Return escolhidos
    End Function
End Class
