Imports BarcodeLib
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Text
Imports System.Security.Cryptography
Partial Public Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer

#Region "Event"
    ''' <summary>
    ''' Works through every note that has a receipt and a file name but no protocol, or protocol
    ''' 'X'. For each one it asks the authority for the receipt's result, then records either the
    ''' authorization or the rejection. TimerEnvio stays off for the whole run, and Finally turns it
    ''' back on even after an error or an Exit For.
    ''' </summary>
    Private Sub btnCorrigirNotas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCorrigirNotas.Click
        Dim ds2, ds1 As New DataSet
        Try
            TimerEnvio.Enabled = False
            Dim NumNfe, iTens, idnota As Integer
            Dim xmlStr, serie, nomearquivo, recnfe, nProt, chnfe As String
            ' The query already excludes empty recibo and nomearquivo, so the check inside the
            ' loop mainly guards idnota.
            Banco("select idnota, nomearquivo, recibo, serie from notafiscal where isnull(recibo,'') <> ''  and isnull(nomearquivo,'') <> '' and (isnull(protocolo,'') = '' or protocolo='X')", ds1)
            If ds1.Tables(0).Rows.Count > 0 Then
                For iTens = 0 To ds1.Tables(0).Rows.Count - 1
                    idnota = ds1.Tables(0).Rows(iTens)("idnota")
                    recnfe = ds1.Tables(0).Rows(iTens)("recibo")
                    serie = ds1.Tables(0).Rows(iTens)("serie")
                    nomearquivo = ds1.Tables(0).Rows(iTens)("nomearquivo")
                    Try
                        If idnota > 0 And recnfe.Trim.Length > 0 Then
                            ' The request carries only the environment and the receipt. The
                            ' receipt is inserted as text, so it must already be plain digits for
                            ' LoadXml to accept it.
                            xmlStr = "<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">"
                            xmlStr = xmlStr & "<tpAmb>" & TipoDoAmbiente & "</tpAmb>"
                            xmlStr = xmlStr & "<nRec>" & recnfe & "</nRec>"
                            xmlStr = xmlStr & "</consReciNFe>"

                            Dim consrec As XmlDocument = New XmlDocument
                            consrec.LoadXml(xmlStr)

                            ws.ambiente = TipoDoAmbiente
                            consrec = ws.RetAutorizacao(consrec)
                            ' The reply is saved before its status is read, so the file is written
                            ' for rejections and pending batches as well.
                            consrec.Save(Application.StartupPath.ToUpper & "\NFE\envio\protocolo\Protocolo-" & nomearquivo)
                            ' 104 is the only batch status handled as processed. Inside it,
                            ' infProt cStat 100 is the only status handled as authorized, and any
                            ' other protocol status counts as a rejection.
                            If consrec.GetElementsByTagName("cStat").Item(0).InnerText = "104" Then
                                If consrec.GetElementsByTagName("infProt").Item(0)("cStat").InnerText = "100" Then
                                    nProt = consrec.GetElementsByTagName("infProt").Item(0)("nProt").InnerText
                                    chnfe = consrec.GetElementsByTagName("chNFe").Item(0).InnerText
                                    ' Characters 26 to 34 of the 44-digit access key are the
                                    ' nine-digit note number, for example "000001234", which
                                    ' becomes 1234.
                                    NumNfe = CType(Mid(chnfe, 26, 9), Integer)
                                    ' Both files are written before the database update, so they
                                    ' exist even when that update fails.
                                    GERACODIGODEBARRAS(chnfe, nomearquivo)
                                    GERAXMLCOMPROTOCOLO(nomearquivo, consrec.OuterXml)

                                    If abreConexao_executa("update notafiscal set situacao='S', numnfe=" & NumNfe & ", chave ='" & Replace(chnfe, "'", "''") & "', protocolo='" & Replace(nProt, "'", "''") & "', informacoes='', datan = getdate()  where idnota= " & idnota) Then
                                        NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio", "Nota enviada com sucesso. Protocolo número:" & nProt, ToolTipIcon.Info)
                                        ' The series counter moves on only when it equals the
                                        ' authorized number. For example, a counter of 1234 and
                                        ' note 1234 give 1235. A mismatch, or a failed update,
                                        ' stops the whole loop, so later rows wait for the next
                                        ' run. With no counter row for the series, nothing
                                        ' happens.
                                        Banco("select numnfe from numnfe where serie = " & serie, ds2)
                                        If ds2.Tables(0).Rows.Count > 0 Then
                                            ' aqui vai fazer a alteração da tabela numnfe
                                            If ds2.Tables(0).Rows(0).Item(0) = NumNfe Then
                                                If abreConexao_executa("update numnfe set numnfe = " & NumNfe + 1 & " where serie= " & serie) Then
                                                Else
                                                    MsgBox("Será necessário corrigir manualmente o Numero Nfe." & vbCrLf & "Correção interrompida.")
                                                    Exit For
                                                End If
                                            Else
                                                MsgBox("Será necessário corrigir manualmente o Numero Nfe.", MsgBoxStyle.Exclamation)
                                                Exit For
                                            End If
                                        End If
                                    Else
                                        MsgBox("Erro ao atualizar registro de confirmação Nfe. Execute a função corigir")
                                    End If
                                Else
                                    ' A rejected protocol clears recibo, so this note is no longer
                                    ' picked up here. Mid keeps at most 200 characters of the
                                    ' reason before the quotes are doubled.
                                    If abreConexao_executa("update notafiscal set situacao='N', recibo='', informacoes='" & Replace(Mid(consrec.GetElementsByTagName("infProt").Item(0)("xMotivo").InnerText, 1, 200), "'", "''") & "' where idnota=" & idnota) Then
                                        NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio: Erro", Mid(consrec.GetElementsByTagName("infProt").Item(0)("xMotivo").InnerText, 1, 200), ToolTipIcon.Error)
                                    Else
                                        MsgBox("Erro ao atualizar registro Nfe de nota não enviada")
                                    End If
                                End If
                            ElseIf consrec.GetElementsByTagName("cStat").Item(0).InnerText = "105" Then
                                ' The batch is still being processed: the note keeps its receipt for a later correction.
                                NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio", Mid(consrec.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200), ToolTipIcon.Info)
                            Else
                                ' Any batch status other than 104 or 105 also clears the receipt
                                ' and stores the first xMotivo of the reply.
                                If abreConexao_executa("update notafiscal set situacao='N', recibo='', informacoes='" & Replace(Mid(consrec.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200), "'", "''") & "' where idnota=" & idnota) Then
                                    NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio: Erro", Mid(consrec.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200), ToolTipIcon.Error)
                                Else
                                    MsgBox("Erro ao atualizar registro quando status <> 104 ")
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        MsgBox("Erro ao consultar Nfe. Detalhes " & ex.Message)
                        ' The note may already be authorized: it keeps its receipt, and with a protocol it is not reset.
                        If String.IsNullOrEmpty(nProt) AndAlso Not abreConexao_executa("update notafiscal set situacao='N' where idnota=" & idnota) Then
                            MsgBox("Erro ao atualizar registro Nfe.")
                        End If
                    End Try
                    ' The values are reset for every row, so a protocol read for one note cannot
                    ' keep the error handler from resetting situacao for a later note.
                    idnota = 0
                    NumNfe = 0
                    recnfe = ""
                    serie = ""
                    nomearquivo = ""
                    chnfe = ""
                    nProt = ""
                Next
            End If
        Catch ex As Exception
            ' This catches failures outside the per-row handler, such as the initial query.
            MsgBox(ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub
    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        GroupResultado.Visible = True
    End Sub
    ''' <summary>
    ''' End stops the process at once, so form closing events are not raised.
    ''' </summary>
    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        End
    End Sub
    ''' <summary>
    ''' Draws the text of txtChaveNFE as a Code 128 B barcode. The image is named after the matching
    ''' note's file, or NOVAIMAGEM.JPG when no note has that key. TimerEnvio is paused while this
    ''' runs.
    ''' </summary>
    Private Sub btnGerarCodBarras_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGerarCodBarras.Click
        Dim b As Barcode = New Barcode(txtChaveNFE.Text, TYPE.CODE128B)
        Try
            TimerEnvio.Enabled = False
            ' The image is 280 by 40 pixels.
            b.Encode(TYPE.CODE128B, txtChaveNFE.Text, 280, 40)
            Dim dschave As New DataSet
            Banco("select nomearquivo, recibo,chave from notafiscal where chave='" & Replace(txtChaveNFE.Text, "'", "''") & "'", dschave)
            If dschave.Tables(0).Rows.Count > 0 Then
                ' UCase runs before Replace, so a name such as "nfe123.xml" becomes "NFE123" and
                ' the image is saved as "NFE123.JPG".
                b.SaveImage(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\" + Replace(UCase(dschave.Tables(0).Rows(0).Item(0).ToString), ".XML", "") + ".JPG", SaveTypes.JPG)
                MsgBox("Imagem gerada em c:\TALTATIX\NFE\DANF\CODIGOBARRA\" + Replace(UCase(dschave.Tables(0).Rows(0).Item(0).ToString), ".XML", "") + ".JPG" & ".  Atenção: SEGUIR O MESMO PADRAO DE NOMES. VERIFICAR A SEQUÊNCIA DA PASTA DANF/CODIGOBARRA.", , "Concluído")
            Else
                b.SaveImage(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\NOVAIMAGEM.JPG", SaveTypes.JPG)
                MsgBox("Imagem gerada em c:\TALTATIX\NFE\DANF\CODIGOBARRA\NOVAIMAGEM.JPG" & ".  Atenção: SEGUIR O MESMO PADRAO DE NOMES. VERIFICAR A SEQUÊNCIA DA PASTA DANF/CODIGOBARRA.", , "Concluído")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' Changes the next note number. It needs the daily restricted code for CGC, a numeric number
    ''' and an operator password found in vendas. With exactly one numnfe row, that row is updated.
    ''' With several rows, a series is asked for. With none, a row is inserted for series 0. An Exit
    ''' Sub inside the Try still runs Finally, so the timer is turned back on.
    ''' </summary>
    Private Sub btnAlterarnroNfe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAlterarnroNfe.Click
        Try
            TimerEnvio.Enabled = False
            Dim ds As New DataSet
            Dim senha As String = ""
            ' The unqualified InputBox call resolves to this form's own function, which returns
            ' the closed dialog. The value is read through Getvalue.
            Dim senha_superrestrita As String = InputBox("NFE Restrita", "Digite a senha super restrita", True).Getvalue
            Dim senhasuperrestritacalculada As String = CalculaSenhaSuperRestrita(CGC)
            Dim usuario_codigo As String = ""
            Dim numnfe_atual As String = ""
            If senha_superrestrita = senhasuperrestritacalculada Then

                Dim numnfe As String = ""

                numnfe = InputBox("NFE Numero", "Informa o Numero Nfe", False).Getvalue

                If IsNumeric(numnfe) Then
                    Banco("Select * from numnfe", ds)
                    If ds.Tables(0).Rows.Count > 0 Then
                        If ds.Tables(0).Rows.Count = 1 Then
                            ' ds is refilled here. The current number comes from the first column
                            ' of the first row, and it is used only in the log text.
                            Banco("select top 1 numnfe from numnfe ", ds)
                            numnfe_atual = ds.Tables(0).Rows(0)(0)
                            senha = InputBox("Operador", "Digite a senha do operador", True).Getvalue
                            ' The operator is the codigo of the first vendas row whose password
                            ' matches. Quotes are doubled before the text goes into the SQL.
                            Banco(String.Format("Select codigo from vendas where senha = '{0}'", Replace(senha, "'", "''")), ds)
                            If ds.Tables(0).Rows.Count > 0 Then
                                usuario_codigo = ds.Tables(0).Rows(0)(0)
                            Else
                                MsgBox("Senha do operador incorreta!")
                                Me.Close()
                                Exit Sub
                            End If
                            ' The update has no where clause. This is correct here only because
                            ' this branch runs when the table has exactly one row. The result of
                            ' the log insert is ignored.
                            If abreConexao_executa("update numnfe set numnfe = " & numnfe) Then
                                abreConexao_executa(String.Format("insert into logoperacional (data,operador,form,entidade,descricao) values ('{0}',{1},'NFE','Alteração Numero Nfe','Numero alterado de {2} para {3}')", Format(Now, "yyyy-MM-dd HH:mm"), usuario_codigo, numnfe_atual, numnfe))
                                Me.Close()
                            Else
                                MsgBox("Erro ao atualizar resgistro em NUmnfe")
                                Me.Close()
                            End If
                        Else
                            Dim serie As String = ""
                            serie = InputBox("NFE Numero", "Informe a serie que deseja alterar o Numero Nfe", False).Getvalue
                            If IsNumeric(serie) Then
                                senha = InputBox("Operador", "Digite a senha do operador", True).Getvalue
                                Banco(String.Format("Select codigo from vendas where senha = '{0}'", Replace(senha, "'", "''")), ds)
                                If ds.Tables(0).Rows.Count > 0 Then
                                    usuario_codigo = ds.Tables(0).Rows(0)(0)
                                Else
                                    MsgBox("Senha do operador incorreta!")
                                    Me.Close()
                                    Exit Sub
                                End If
                                ' Only the chosen series is updated. A failure still closes the
                                ' form, as a success does.
                                If abreConexao_executa("update numnfe set numnfe = " & numnfe & " where serie = " & serie) Then
                                    abreConexao_executa(String.Format("insert into logoperacional (data,operador,form,entidade,descricao) values ('{0}',{1},'NFE','Alteração Numero Nfe','Numero alterado de {2} para {3} da serie {4}')", Format(Now, "yyyy-MM-dd HH:mm"), usuario_codigo, numnfe_atual, numnfe, serie))
                                    Me.Close()
                                Else
                                    MsgBox("Numero nfe NÃO FOI ALTERADO, verifique se existe o registro para a serie informada")
                                    Me.Close()
                                End If
                            Else
                                MsgBox("serie invalida")
                            End If
                        End If
                    Else
                        ' An empty table gets its first row for series 0, using the number already
                        ' checked with IsNumeric.
                        If abreConexao_executa("insert into numnfe (numnfe, serie) values (" & numnfe & ", 0) ") Then
                            Me.Close()
                        Else
                            MsgBox("Erro ao inserir registro em NUmNfe")
                            Me.Close()
                        End If
                    End If
                Else
                    MsgBox("valor inválido")
                End If
            Else
                MsgBox("Senha invalida")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try

    End Sub
    ''' <summary>
    ''' Opens the manual correction form after a password that is derived from today's date. The
    ''' password is 35 plus the day, followed by 17 plus the month. For 5 March that gives "40"
    ''' followed by "20", which is "4020". For 31 December it gives "6629".
    ''' </summary>
    Private Sub btnCManual_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCManual.Click
        Try
            TimerEnvio.Enabled = False
            Dim senha As String = ""
            Dim ddia = Now.Day
            Dim mmes = Now.Month
            senha = 35 + ddia
            senha = senha & (17 + mmes)
            Dim f As New frmSenha
            f.ShowDialog()
            ' The typed text is trimmed before it is compared. It is read after frmSenha closes,
            ' however the dialog was dismissed.
            If f.txtsenha.Text.Trim = senha Then
                Dim fcorrecao As New frmCorrecaoNotas
                fcorrecao.ShowDialog()
            Else
                MsgBox("Senha invalida")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub
    ''' <summary>
    ''' Only the first character of the selected text matters. "1" selects environment 1, and any
    ''' other text, empty included, selects 2. The receipt query here and the download routine both
    ''' read TipoDoAmbiente.
    ''' </summary>
    Private Sub TAmbiente_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TAmbiente.SelectedValueChanged
        If Mid(TAmbiente.Text, 1, 1) = "1" Then
            TipoDoAmbiente = 1
        Else
            TipoDoAmbiente = 2
        End If
    End Sub
    Private Sub btnPesquisa_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPesquisa.Click
        Dim f As New frmpoesquisa
        f.ShowDialog()
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim frmconsulta As New frmConsultar(CGC)
        frmconsulta.ShowDialog()

    End Sub
    ''' <summary>
    ''' Every tick starts a new download lookup. Errors are only shown, not rethrown, so the timer
    ''' keeps running.
    ''' </summary>
    Private Sub TimeDownload_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimeDownload.Tick
        Try
            Dim download As New DownloadNFE
            download.consultarDownload(CodigoDoEstado, CGC)
        Catch ex As Exception
            MsgBox("Erro ao baixar xml automático. Detalhes: " & ex.Message)
        End Try
    End Sub
    Private Sub exportarxml_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles exportarxml.Click
        Dim fexportar As New frmexportarxml
        fexportar.ShowDialog()
    End Sub
#End Region

#Region "Functions"
    ''' <summary>
    ''' Builds a four-character code. Each character comes from four of the first eight CNPJ
    ''' characters, plus today's day or month and the weekday, folded into ASCII 48 to 53, which are
    ''' the characters "0" to "5". The code changes from day to day and is checked against typed
    ''' text.
    ''' </summary>
    Public Function CalculaSenhaSuperRestrita(ByVal CNPJ As String) As String

        Dim X, Y, W, Z As String
        Dim ASCII As Integer
        Dim S As String
        Dim CNPJ_Extraido As String
        ' Val returns 0 for a non-digit, so punctuation among the first eight characters adds
        ' nothing.
        CNPJ_Extraido = Mid(CNPJ, 1, 8)
        ' caracter 1
        ASCII = Val(Mid$(CNPJ_Extraido, 1, 1)) + _
                Val(Mid$(CNPJ_Extraido, 3, 1)) + _
                Val(Mid$(CNPJ_Extraido, 5, 1)) + _
                Val(Mid$(CNPJ_Extraido, 7, 1)) + _
                Val(Mid$(Format(Now.Date, "dd/MM/yyyy"), 1, 2)) + _
                Weekday(Now.Date)
        ' Sums below 48 rise by 5 and sums above 53 fall by 3 until they land in range. For
        ' example, CNPJ "12345678" on day 5, a Sunday (weekday 1), gives 1+3+5+7+5+1 = 22. That
        ' steps 27, 32, 37, 42, 47, 52 and stops, so the character is "4".
        Do While True
            If ASCII >= 48 And ASCII <= 53 Then Exit Do
            If ASCII < 48 Then ASCII = ASCII + 5 Else _
            If ASCII > 53 Then ASCII = ASCII - 3
        Loop
        X = Chr(ASCII)

        ' caracter 2
        ASCII = Val(Mid$(CNPJ_Extraido, 2, 1)) + _
                Val(Mid$(CNPJ_Extraido, 4, 1)) + _
                Val(Mid$(CNPJ_Extraido, 6, 1)) + _
                Val(Mid$(CNPJ_Extraido, 8, 1)) + _
                Val(Mid$(Format(Now.Date, "dd/MM/yyyy"), 4, 2)) + _
                Weekday(Now.Date)
        ' This loop uses steps of +4 and -2. Low sums settle in 48 to 51 and high sums in 52 to
        ' 53.
        Do While True
            If ASCII >= 48 And ASCII <= 53 Then Exit Do
            If ASCII < 48 Then ASCII = ASCII + 4 Else _
            If ASCII > 53 Then ASCII = ASCII - 2
        Loop
        Y = Chr(ASCII)

        ' caracter 3
        ASCII = Val(Mid$(CNPJ_Extraido, 3, 1)) + _
                 Val(Mid$(CNPJ_Extraido, 4, 1)) + _
                 Val(Mid$(CNPJ_Extraido, 5, 1)) + _
                 Val(Mid$(CNPJ_Extraido, 6, 1)) + _
                 Val(Mid$(Format(Now.Date, "dd/MM/yyyy"), 1, 2)) + _
                 Weekday(Now.Date)
        ' Rising by 7 can reach 54. One step of -5 then brings it to 49, so the loop still ends in
        ' range.
        Do While True
            If ASCII >= 48 And ASCII <= 53 Then Exit Do
            If ASCII < 48 Then ASCII = ASCII + 7 Else _
            If ASCII > 53 Then ASCII = ASCII - 5
        Loop
        W = Chr(ASCII)


        ' caracter 4
        ASCII = Val(Mid$(CNPJ_Extraido, 1, 1)) + _
                Val(Mid$(CNPJ_Extraido, 2, 1)) + _
                Val(Mid$(CNPJ_Extraido, 7, 1)) + _
                Val(Mid$(CNPJ_Extraido, 8, 1)) + _
                Val(Mid$(Format(Now.Date, "dd/MM/yyyy"), 4, 2)) + _
                Weekday(Now.Date)

        ' This loop uses steps of +6 and -4. Low sums end in 48 to 53 and high sums in 50 to 53.
        Do While True
            If ASCII >= 48 And ASCII <= 53 Then Exit Do
            If ASCII < 48 Then ASCII = ASCII + 6 Else _
            If ASCII > 53 Then ASCII = ASCII - 4
        Loop
        Z = Chr(ASCII)

        ' The result always has four characters, each from "0" to "5".
        S = X & Y & W & Z

        Return S

    End Function
    ''' <summary>
    ''' Shows a modal masked input dialog, owned by this form's Owner when there is one, and returns
    ''' the dialog itself after it closes. passwordchar is passed to its constructor.
    ''' </summary>
    Public Function InputBox(ByVal titulo As String, ByVal info As String, Optional ByVal passwordchar As Boolean = False) As MaskedInputBoxForm
        Dim mask As New MaskedInputBoxForm(titulo, info, passwordchar)
        If Not IsNothing(Me.Owner) Then
            mask.ShowDialog(Me.Owner)
        Else
            mask.ShowDialog()
        End If

        Return mask
    End Function
#End Region


End Class
