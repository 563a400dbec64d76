''' <summary>
''' The OK button only closes the form and sets no value.
''' </summary>
Public Class frmSenha

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
