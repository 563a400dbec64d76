Imports System.Data.SqlClient
Imports System.IO

Public Class frmexportarxml

    Private Sub btnPasta_Click(sender As Object, e As EventArgs) Handles btnPasta.Click
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            txtPasta.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Copia para a pasta escolhida o XML autorizado (PROT-, gravado por GERAXMLCOMPROTOCOLO) de
    ''' cada nota com situacao 'S' emitida no período.
    ''' </summary>
    Private Sub btnExportar_Click(sender As Object, e As EventArgs) Handles btnExportar.Click
        Dim cmd As New SqlCommand
        Dim dataInicio, dataFinal As Date
        ' IsDate is checked first so that the implicit string-to-Date conversion cannot throw.
        ' Both steps use the current culture.
        If IsDate(txtdataInicio.Text) Then
            dataInicio = txtdataInicio.Text
        Else
            MsgBox("Data início inválida.")
            Exit Sub
        End If
        If IsDate(txtDataFinal.Text) Then
            dataFinal = txtDataFinal.Text
        Else
            MsgBox("Data final inválida.")
            Exit Sub
        End If
        ' The folder must already exist, because none is created.
        If txtPasta.Text.Trim = "" OrElse Not Directory.Exists(txtPasta.Text) Then
            MsgBox("Pasta de destino inválida.")
            Exit Sub
        End If

        Try
            Dim copiados As Integer = 0
            cmd.Connection = New SqlConnection(getStrCNX())
            cmd.Connection.Open()
            ' Rows with a null or empty nomearquivo are excluded, so every name builds a real file
            ' path.
            cmd.CommandText = "select nomearquivo from notafiscal where situacao = 'S' and isnull(nomearquivo,'') <> '' and datan between @datainicio and @datafinal"
            cmd.Parameters.Add("@datainicio", SqlDbType.DateTime).Value = dataInicio
            ' The end date is moved to its last second (midnight becomes 23:59:59 of the same
            ' day), so notes issued at any time on that day are included.
            cmd.Parameters.Add("@datafinal", SqlDbType.DateTime).Value = dataFinal.AddDays(1).AddSeconds(-1)
            Dim dr As SqlDataReader = cmd.ExecuteReader
            While dr.Read
                Dim nomearquivo As String = dr("nomearquivo").ToString.Trim
                ' The source file sits under NFE\ENVIO\ASSINA in the application folder with the
                ' PROT- prefix. Missing files are skipped without a message and are not counted.
                Dim origem As String = Application.StartupPath.ToUpper & "\NFE\ENVIO\ASSINA\PROT-" & nomearquivo
                If File.Exists(origem) Then
                    ' Overwrites any existing file of the same name in the destination.
                    File.Copy(origem, Path.Combine(txtPasta.Text, "PROT-" & nomearquivo), True)
                    copiados = copiados + 1
                End If
            End While
            dr.Close()
            MsgBox("Arquivos XML exportados: " & copiados, MsgBoxStyle.Information)
        Catch ex As Exception
            MsgBox("Erro ao exportar XML. Detalhes: " & ex.Message)
        Finally
            ' Runs after errors too, so the connection is closed on every path that opened it.
            cmd.Connection.Close()
        End Try
    End Sub

End Class
