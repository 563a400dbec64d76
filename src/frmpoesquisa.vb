' Scans a range of NF-e numbers for one series, month and year, and lists those the fiscal web
' service knows about. For each number, the click handler builds an access key with
' FrmPrincipal.geraChaveDV and sends a consSitNFe status query through ws.ConsultaProtocolo. It
' adds a grid row when the reply holds a protocol number. FrmPrincipal.TimerEnvio is paused for
' the whole scan. The LostFocus handlers reset bad entries to defaults, and the Load handler sets
' defaults that pass the scan's own checks.
Imports System.Net.Mail
Imports System.Xml
Imports BarcodeLib

Public Class frmpoesquisa

    Private Sub btnpesquisa_Click(sender As Object, e As EventArgs) Handles btnpesquisa.Click
        ' The timer is off during the scan and is switched back on in Finally, so an exception or
        ' an early exit still restores it.
        FrmPrincipal.TimerEnvio.Enabled = False
        Dim final As Integer
        Dim encontradas As Integer
        Try

            ' The end number must be strictly greater than the start, so a range of a single
            ' number (start 5, end 5) is rejected and goes to the Else messages.
            If IsNumeric(txtano.Text) And IsNumeric(txtmes.Text) And (CInt(txtmes.Text) <= 12 And CInt(txtmes.Text) > 0) And IsNumeric(txtnroinicial.Text) And CInt(txtnroinicial.Text) > 0 And IsNumeric(txtnrofinal.Text) And CInt(txtnrofinal.Text) > CInt(txtnroinicial.Text) Then
                Dim _inicial As Integer = CInt(txtnroinicial.Text)
                final = CInt(txtnrofinal.Text)
                ' Both ends are inclusive, and each number makes one web service call, so 1 to 100
                ' means 100 sequential requests on the UI thread.
                For i = _inicial To final
                    Dim xmlretorno As New XmlDocument
                    Dim chave As String = ""
                    Dim xmlb As String
                    Dim prot As String = 0
                    ' The date passed is always the first day of the chosen month. The first
                    ' argument is Now.Year times the loop number, padded or cut to 8 digits by
                    ' COLOCAZERO.
                    Dim chaveperdv As String(,) = FrmPrincipal.geraChaveDV(COLOCAZERO((Now.Year * i), 8), i, txtserie.Text, "01/" + txtmes.Text.Trim + "/" + txtano.Text.Trim)
                    chave = chaveperdv(0, 0)
                    xmlb = "<consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">"
                    xmlb = xmlb & "<tpAmb>" & TipoDoAmbiente & "</tpAmb>"
                    xmlb = xmlb & "<xServ>CONSULTAR</xServ>"
                    xmlb = xmlb & "<chNFe>" + chave + "</chNFe>"
                    xmlb = xmlb & "</consSitNFe>"
                    xmlretorno.LoadXml(xmlb)
                    ws.ambiente = TipoDoAmbiente
                    Dim xmlRet As XmlDocument = ws.ConsultaProtocolo(xmlretorno)
                    ' Only replies that contain an nProt element count as found. A grid row holds
                    ' the number, the generated key and the first protocol value.
                    If xmlRet.GetElementsByTagName("nProt").Count > 0 Then
                        prot = xmlRet.GetElementsByTagName("nProt").Item(0).InnerText
                        dgvNfe.Rows.Add(i, chave, prot)
                        encontradas = encontradas + 1
                    End If


                Next
                If encontradas > 0 Then
                    MsgBox("Operação concluida com sucesso. Nfe encontradas: " + encontradas.ToString, vbInformation)
                Else
                    MsgBox("Nenhuma Nfe encontrada", vbInformation)
                End If
            Else
                If Not IsNumeric(txtano.Text) Then
                    MsgBox("Ano inválido")
                    txtano.Text = Now.Year
                End If
                If Not (IsNumeric(txtmes.Text) And (CInt(txtmes.Text) <= 12 And CInt(txtmes.Text) > 0)) Then
                    MsgBox("Mês inválido")
                    txtmes.Text = Now.Month
                End If
                If Not (IsNumeric(txtnroinicial.Text) And CInt(txtnroinicial.Text) > 0) Then
                    MsgBox("Nro inicio INválido")
                    txtnroinicial.Text = 1
                End If
                If Not (IsNumeric(txtnrofinal.Text) And CInt(txtnrofinal.Text) > CInt(txtnroinicial.Text)) Then
                    MsgBox("Nro final inválido")

                End If


            End If
        Catch ex As Exception
            MsgBox("Erro " + ex.Message, MsgBoxStyle.Critical)
        Finally
            FrmPrincipal.TimerEnvio.Enabled = True
        End Try

    End Sub
    ''' <summary>
    ''' The value is trimmed, left-padded with zeros, and then only the rightmost qtdZeros
    ''' characters are kept. With 8, "12345" becomes "00012345", and "123456789" becomes "23456789".
    ''' </summary>
    Public Function COLOCAZERO(ByVal value As String, ByVal qtdZeros As Integer) As String
        'Retira os espações em branco
        value = value.Trim

        'Acrescenta os zeros à esqueda
        value = Strings.Right(New String("0", qtdZeros) & value, qtdZeros)
        Return value
    End Function

    Private Sub txtano_LostFocus(sender As Object, e As EventArgs) Handles txtano.LostFocus

        If Not IsNumeric(txtano.Text) Then
            MsgBox("Ano inválido")
            txtano.Text = Now.Year
        End If
    End Sub

    Private Sub txtmes_LostFocus(sender As Object, e As EventArgs) Handles txtmes.LostFocus
        If Not IsNumeric(txtmes.Text) OrElse (CInt(txtmes.Text) > 12 Or CInt(txtmes.Text) = 0) Then
            MsgBox("Mês inválido")
            txtmes.Text = Now.Month
        End If
    End Sub

    Private Sub txtnroinicial_LostFocus(sender As Object, e As EventArgs) Handles txtnroinicial.LostFocus
        If Not IsNumeric(txtnroinicial.Text) OrElse CInt(txtnroinicial.Text) <= 0 Then
            MsgBox("Numero NFe Inicial inválido")
            txtnroinicial.Text = "1"
        End If
    End Sub

    Private Sub txtnrofinal_LostFocus(sender As Object, e As EventArgs) Handles txtnrofinal.LostFocus
        ' The end number must stay above the start, so it is reset to the start plus 1 (2 with the
        ' load default).
        If Not IsNumeric(txtnrofinal.Text) OrElse CInt(txtnrofinal.Text) <= CInt(txtnroinicial.Text) Then
            MsgBox("Numero NFe final inválido")
            ' Val reads the start box without throwing, so a non-numeric start gives an end of 1.
            txtnrofinal.Text = CStr(Val(txtnroinicial.Text) + 1)

        End If
    End Sub


    Private Sub txtserie_LostFocus(sender As Object, e As EventArgs) Handles txtserie.LostFocus
        If Not IsNumeric(txtserie.Text) Then
            MsgBox("Serie inválida")
            txtserie.Text = "0"

        End If
    End Sub

    ''' <summary>
    ''' These defaults (start 1, end 2, series 0, current month and year) satisfy every check in the
    ''' click handler.
    ''' </summary>
    Private Sub frmpoesquisa_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtano.Text = Now.Year
        txtmes.Text = Now.Month
        txtnroinicial.Text = "1"
        txtnrofinal.Text = "2"
        txtserie.Text = "0"
    End Sub

End Class
