' Lists NFe download records from the downloadnfe table for a date range and lets the user mark
' one record with an operation code. The Consultar button checks both dates. It calls
' consultarDownload on the shared DownloadNFE instance only when HoraConsulta is unset or at least
' an hour old. It then has carregarDownloadNFe read the matching rows into lstDownload and copy
' them into the grid. Each operation button sets situacao to X and its own operacao code on the
' row whose id is in the first cell of the first selected grid row.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class frmConsultar

    ''' <summary>
    ''' CNPJ received by the constructor and passed to every consultarDownload call made here.
    ''' </summary>
    Dim cnpj As String = ""
    Dim nsu As Integer = 0
    ''' <summary>
    ''' Replaced on each load and holds the grid's rows in the same order.
    ''' </summary>
    Dim lstDownload As New List(Of DownloadNFE)

    ''' <summary>
    ''' One instance reused for each remote consultation this form starts.
    ''' </summary>
    Dim downloadNfe As New DownloadNFE
    Public Sub New(ByVal cnpj As String)
        InitializeComponent()
        Me.cnpj = cnpj
    End Sub

    Private Sub btnConsultar_Click(sender As Object, e As EventArgs) Handles btnConsultar.Click
        Try

            Dim txtData1 As Date
            ' Either invalid date ends the handler before any consultation or query runs.
            If (IsDate(txtdataInicio.Text)) Then
                txtData1 = txtdataInicio.Text
            Else
                MsgBox("Data início inválida.")
                Exit Sub
            End If
            Dim txtData2 As Date
            If (IsDate(txtDataFinal.Text)) Then
                txtData2 = txtDataFinal.Text
            Else
                MsgBox("Data final inválida.")
                Exit Sub
            End If


            ' A HoraConsulta earlier than this literal still holds the default Date, so no
            ' consultation has been recorded yet and one runs now.
            If (HoraConsulta < "02/01/0001") Then
                'realizar consulta
                downloadNfe.consultarDownload(CodigoDoEstado, cnpj)
                'salvar hora consulta
                HoraConsulta = Now
            Else
                ' Otherwise the consultation repeats only once an hour has passed. For example, if
                ' the last one ran at 14:10, a click at 14:50 goes straight to reloading the grid,
                ' while a click at 15:10 consults again.
                If Now >= HoraConsulta.AddHours(1) Then
                    'realizar consulta
                    downloadNfe.consultarDownload(CodigoDoEstado, cnpj)
                    'salvar hora consulta
                    HoraConsulta = Now
                End If
            End If

            ' Appending 23:59 to the final date moves the upper bound to the end of that day, so
            ' notes emitted during the final day still fall inside the BETWEEN range.
            carregarDownloadNFe(txtData1, CStr(txtData2 + " 23:59"))
        Catch ex As Exception
            MsgBox("Erro ao realizar consulta." & ex.Message)
        End Try

    End Sub

    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click

        Dim cmdUPDATE As New SqlCommand

        ' More than one selected row is refused because the update below uses only the first
        ' selected row's id.
        If (dgvConsulta.Rows.GetRowCount(DataGridViewElementStates.Selected) > 1) Then
            MsgBox("Favor selecionar apenas uma NFe por vez para Download.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        Try

            cmdUPDATE.Connection = New SqlConnection(getStrCNX())
            cmdUPDATE.Connection.Open()
            ' Marks the chosen record with situacao X and operacao 1. The grid is not reloaded, so
            ' the row keeps its old values on screen until the next consultation.
            cmdUPDATE.CommandText = "update downloadnfe set situacao='X', operacao='1' where iddownloadnfe=@iddownloadnfe"
            cmdUPDATE.Parameters.AddWithValue("@iddownloadnfe", dgvConsulta.SelectedRows(0).Cells(0).Value)
            cmdUPDATE.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox("Erro ao realizar download. Detalhes: " & ex.Message)
        Finally
            cmdUPDATE.Connection.Close()
        End Try

    End Sub

    Private Sub carregarDownloadNFe(ByVal datainicio As Date, ByVal datafinal As Date)

        Dim cmd As New SqlCommand
        Dim dr As SqlDataReader

        ' Matches any character that is not a word character, whitespace, dot, at sign or hyphen;
        ' such characters are stripped from supplier names.
        Dim rgx As New Regex("[^\w\s\.@-]")
        lstDownload = New List(Of DownloadNFE)
        Try
            cmd.Connection = New SqlConnection(getStrCNX())
            cmd.Connection.Open()

            ' Returns only rows with a positive nsu (null counts as zero), oldest emission first.
            ' A null numeroCompra or operacao comes back as 0.
            cmd.CommandText = "set dateformat dmy select iddownloadnfe,chave,situacao,nomefornecedor,nsu,dataemissao,valornfe,isnull(numeroCompra,0)as numeroCompra,cnpj, isnull(operacao,0) as operacao  from downloadnfe where isnull(nsu,0)>0 and dataemissao between @datainicio and @datafinal order by dataemissao asc"
            cmd.Parameters.Add("@datainicio", SqlDbType.DateTime).Value = datainicio
            cmd.Parameters.Add("@datafinal", SqlDbType.DateTime).Value = datafinal

            dr = cmd.ExecuteReader
            If (dr.HasRows) Then
                While dr.Read
                    Dim download As New DownloadNFE

                    download.idDownload = dr("iddownloadnfe")
                    download.chave = dr("chave")
                    download.situacao = dr("situacao")
                    download.nomeFornecedor = rgx.Replace(dr("nomeFornecedor").trim, "")
                    download.nsu = dr("nsu")
                    download.dataEmissao = dr("dataemissao")
                    download.valorNFE = dr("valorNfe")
                    download.numeroCompra = dr("numeroCompra")
                    download.cnpj = dr("cnpj").trim
                    download.operacao = dr("operacao")

                    lstDownload.Add(download)
                End While
            End If

            dr.Close()

            ' Cleared first so repeated consultations do not stack rows.
            dgvConsulta.Rows.Clear()
            'realizando dataBinder
            For Each download As DownloadNFE In lstDownload
                ' Column order matters because the first cell holds the id the operation buttons
                ' read. Situacao S shows as Sim, and any numeroCompra above zero shows as Sim;
                ' everything else shows as Não.
                dgvConsulta.Rows.Add(download.idDownload, 0, IIf(download.situacao = "S", "Sim", "Não"), download.nomeFornecedor, FormatNumber(download.valorNFE, 2), IIf(download.numeroCompra > 0, "Sim", "Não"), download.operacao, download.dataEmissao, download.cnpj, download.chave, download.nsu)
            Next

        Catch ex As Exception
            ' On failure the grid is emptied so a partly filled result does not stay on screen.
            dgvConsulta.Rows.Clear()
            MsgBox("Não foi possivel carregar DownloadNFE. Detalhes: " & ex.Message)
        Finally
            cmd.Connection.Close()
        End Try

    End Sub

    Private Sub btnOpDesconhecimento_Click(sender As Object, e As EventArgs) Handles btnOpDesconhecimento.Click

        Dim cmdUPDATE As New SqlCommand

        Try

            cmdUPDATE.Connection = New SqlConnection(getStrCNX())
            cmdUPDATE.Connection.Open()
            ' Same update as the download button but with operacao 2, and without the
            ' single-selection check.
            cmdUPDATE.CommandText = "update downloadnfe set situacao='X', operacao='2' where iddownloadnfe=@iddownloadnfe"
            cmdUPDATE.Parameters.AddWithValue("@iddownloadnfe", dgvConsulta.SelectedRows(0).Cells(0).Value)
            cmdUPDATE.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox("Erro ao realizar download. Detalhes: " & ex.Message)
        Finally
            cmdUPDATE.Connection.Close()
        End Try
    End Sub

    Private Sub btnOpNãoRealizada_Click(sender As Object, e As EventArgs) Handles btnOpNãoRealizada.Click
        Dim cmdUPDATE As New SqlCommand

        Try

            cmdUPDATE.Connection = New SqlConnection(getStrCNX())
            cmdUPDATE.Connection.Open()
            ' Same update with operacao 3, also without the single-selection check.
            cmdUPDATE.CommandText = "update downloadnfe set situacao='X', operacao='3' where iddownloadnfe=@iddownloadnfe"
            cmdUPDATE.Parameters.AddWithValue("@iddownloadnfe", dgvConsulta.SelectedRows(0).Cells(0).Value)
            cmdUPDATE.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox("Erro ao realizar download. Detalhes: " & ex.Message)
        Finally
            cmdUPDATE.Connection.Close()
        End Try
    End Sub
End Class
