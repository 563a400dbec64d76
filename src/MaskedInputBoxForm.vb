''' <summary>
''' Modal prompt that shows a title and an info label above one text box, which can be masked with
''' the system password character. Getvalue reads the box only after the dialog has closed with OK.
''' </summary>
Public Class MaskedInputBoxForm

    Public Sub New(ByVal titulo As String, ByVal info As String, Optional ByVal passwordchar As Boolean = False)
        InitializeComponent()
        Me.Text = titulo
        lblinfo.Text = info
        txtvalor.UseSystemPasswordChar = passwordchar
    End Sub

    ''' <summary>
    ''' O texto digitado; vazio quando o usuário cancelou.
    ''' </summary>
    Public Function Getvalue() As String
        If Me.DialogResult = DialogResult.OK Then
            Return txtvalor.Text
        End If
        Return ""
    End Function

End Class
