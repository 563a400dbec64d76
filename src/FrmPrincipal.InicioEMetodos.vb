' Runs an NF-e sending form that lives mostly in the system tray. At load it reads database
' connection data from a UDL file and loads the company's state, tax id and certificate name from
' the database. It then picks a signing certificate, builds the web service client `ws`, and
' starts the timers that call the batch routines. Operators can use buttons to query service
' status, look up a note by its 44-character key, validate an XML file against the 4.00 schemas,
' or switch certificates. Each button handler that calls the services, validates a file or opens a
' file or certificate dialog turns TimerEnvio off first and back on in Finally, so a tick cannot
' run in the middle of it.
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.Schema

Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

Partial Public Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Combines the signed note with the authorization returned by the service into a PROT- file
    ''' beside it. It returns True only after that file is written; every failure shows a message
    ''' box and returns False instead of throwing. For example, with NomedoArquivoxml = "123.xml" it
    ''' reads ...\NFE\ENVIO\ASSINA\123.xml and writes ...\NFE\ENVIO\ASSINA\PROT-123.xml.
    ''' </summary>
    Public Function GERAXMLCOMPROTOCOLO(ByVal NomedoArquivoxml As String, ByVal XmlRetorno As String) As Boolean
        Try

            Dim XmlDoc As New XmlDocument()
            ' A reply that is not well-formed XML throws here and ends up in the Catch, which
            ' reports it and returns False.
            XmlDoc.LoadXml(XmlRetorno)

            If XmlDoc.GetElementsByTagName("infProt").Count > 0 Then
                ' Only the first infProt element is kept, including its own tag and attributes,
                ' because it becomes the body of the protNFe element written below.
                XmlRetorno = XmlDoc.GetElementsByTagName("infProt").Item(0).OuterXml

                If File.Exists(Application.StartupPath.ToUpper() & "\NFE\ENVIO\ASSINA\" & NomedoArquivoxml) Then

                    Dim sr As StreamReader = File.OpenText(Application.StartupPath.ToUpper() & "\NFE\ENVIO\ASSINA\" & NomedoArquivoxml)
                    Dim mXMLAssinado As String = sr.ReadToEnd
                    ' The signed file is closed before the output is created, and its text is
                    ' inserted verbatim between the nfeProc opening tag and the protNFe element.
                    sr.Close()
                    'GERAR PROTOCOLO
                    Dim fileXMLcomprotocolo As New FileStream(Application.StartupPath.ToUpper() + "\NFE\ENVIO\ASSINA\" & "PROT-" + NomedoArquivoxml, FileMode.Create, FileAccess.Write)
                    Dim t As New StreamWriter(fileXMLcomprotocolo)
                    t.Write("<nfeProc versao=" & Chr(34) & "4.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & mXMLAssinado & "<protNFe versao=" & Chr(34) & "4.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & XmlRetorno & "</protNFe></nfeProc>")

                    ' Closing the writer flushes the text and releases the file; only after that
                    ' is True returned.
                    t.Close()
                    Return True
                Else
                    MsgBox("Arquivo: " & Application.StartupPath.ToUpper() & "\NFE\ENVIO\ASSINA\" & NomedoArquivoxml & " não encontrado")
                    Return False
                End If
            Else
                MsgBox("xml Inconsistente. Detalhes: TAG infProt não encontrada")
                Return False
            End If

        Catch ex As Exception
            MsgBox("Erro na função GeraXmlComProtocolo. Detalhes: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The close is cancelled up front, so only an explicit Yes ends the process. Any other answer
    ''' keeps the program running, because the batch timers must stay alive to transmit notes.
    ''' </summary>
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = True
        If MsgBox("Deseja encerrar o Programa de Envio da NFE? O fechamento do programa impedirá que as notas geradas sejam transmitidas para o site da NFE.", MsgBoxStyle.YesNo, "Atenção") = MsgBoxResult.Yes Then
            e.Cancel = False
            End
        Else

            ' On No, a normal-sized window is hidden to the tray; a maximized or minimized window
            ' is left as it is, and the close is still cancelled.
            If Me.WindowState = FormWindowState.Normal Then
                Me.Hide()
            End If
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Existe As Boolean

        ' End skips disposing the form: the tray icon is taken down here, on this thread, or it stays
        ' in the tray (and under Mono its finalizer blocks the exit).
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() NotifyIcon1.Dispose()

        ' More than one process with this executable's name means another instance is already
        ' running.
        Existe = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1

        ' Sets the protocol used by ServicePointManager for later HTTPS calls from this process,
        ' including the web service requests made through ws.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12

        ' Comparing a Boolean with Nothing tests for False, so the setup below runs only when no
        ' other instance was found.
        If Existe = Nothing Then
            CriarPastas()
            Try
                ' The UDL file is looked for next to the executing assembly, not under
                ' Application.StartupPath, which the NFE folder paths use.
                If File.Exists(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\TALTATIX.UDL") = True Then
                    'Carrega Arquivo
                    Dim udlFile As New StreamReader(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) & "\TALTATIX.UDL")
                    Dim conteudo As String
                    conteudo = udlFile.ReadToEnd
                    udlFile.Close()
                    'Nome do banco e Servidor
                    NOMEBANCO = Mid(conteudo, InStr(conteudo, "Initial Catalog=") + 16, InStr(InStr(conteudo, "Initial Catalog=") + 16, conteudo, ";") - (InStr(conteudo, "Initial Catalog=") + 16))
                    ' Takes everything after "Data Source=" up to, but not including, the last
                    ' character of the file. With Len = 40 and the key found at position 20, Mid
                    ' starts at 32 and returns 8 characters, covering positions 32 to 39.
                    NOMEIP = Mid(conteudo, InStr(conteudo, "Data Source=") + 12, Len(conteudo) - (InStr(conteudo, "Data Source=") + 12))

                    If NOMEBANCO.Trim.Length > 0 And NOMEIP.Trim.Length > 0 Then
                        Dim DsDados As New DataSet

                        ' Certificado
                        'Carrega o estado e o nome do certificado
                        Call Banco("select estado, nomecertificado, cgc from empresa where nromaquina = 1", DsDados)
                        If DsDados.Tables(0).Rows.Count > 0 Then
                            TUF.Text = DsDados.Tables(0).Rows(0).Item(0).ToString.Trim
                            ' The CNPJ is stored without punctuation; for example,
                            ' "11.222.333/0001-44" becomes "11222333000144".
                            CGC = DsDados.Tables(0).Rows(0).Item(2).ToString.Replace(".", "").Replace("/", "").Replace("-", "")

                            ' CodigoDoEstado comes from CODUF applied to the state text. It is
                            ' later written into cUF of status requests and passed to the
                            ' WebServicesNFe constructor; btnVerificar_click refuses to send a
                            ' request when it is 0.
                            CodigoDoEstado = CODUF(TUF.Text)
                            ' The environment is set to 1 here. The same value goes into tpAmb of
                            ' every request built in this file and is copied into ws.ambiente
                            ' before each call.
                            TipoDoAmbiente = 1
                            GroupResultado.Location = New Point(1, 10)

                            Dim certificadonome As String
                            certificadonome = DsDados.Tables(0).Rows(0).Item(1).ToString
                            ' An empty name stored in the table makes SelecionarCertificado open
                            ' the picker, and the chosen subject is written back to the table. If
                            ' no certificate results, the program ends.
                            If SelecionarCertificado(certificadonome) = True Then
                                txtcertificado.Text = DsDados.Tables(0).Rows(0).Item(1).ToString

                                ' The client is created only after ocertificadoGlobal has been
                                ' set. The send and download timers are enabled only on this path,
                                ' so the batch never starts when setup fails earlier.
                                ws = New WebServicesNFe(CodigoDoEstado, TipoDoAmbiente, ocertificadoGlobal)
                                TimerEnvio.Enabled = True
                                TimeDownload.Enabled = True
                            Else
                                MsgBox("Nenhum Cetificado foi Selecionado, a aplicação será encerrada")
                                End
                            End If
                        Else
                            MsgBox("Nenhum registro encontrado para Maquina NRO: 1 na tabela empresa")
                        End If
                    Else
                        MsgBox("Taltatix.udl incompleto. A aplicação será encerrada")
                    End If
                Else
                    MsgBox("Arquivo taltatix.udl não encontrado.")
                End If
            Catch ex As Exception
                MsgBox("Erro: " & ex.Message)
            End Try
        Else
            MsgBox("Já existe uma instância desta aplicação em execução. Esta instância será encerrada")
            End

        End If


    End Sub

    ''' <summary>
    ''' Sets ocertificadoGlobal and returns True when a certificate can be used. Candidates are
    ''' restricted to CurrentUser\MY certificates that are valid at this moment and allow digital
    ''' signatures. A known name is looked up silently. An empty or unknown name opens a
    ''' single-selection picker, and the chosen subject is saved to the empresa table. Any exception
    ''' shows a message and returns False.
    ''' </summary>
    Public Function SelecionarCertificado(ByVal nomedocertificado As String) As Boolean
        Dim ocertificadostore As New X509Store

        Dim lOcertificadoSelecionadoCollection As X509Certificate2Collection
        Dim lCertificadosFiltradosCollection As X509Certificate2Collection
        lOcertificadoSelecionadoCollection = New X509Certificate2Collection
        lCertificadosFiltradosCollection = New X509Certificate2Collection

        Try

            ocertificadostore = New X509Store("MY", StoreLocation.CurrentUser)
            ocertificadostore.Open(OpenFlags.OpenExistingOnly)

            ' The two Find calls chain, so the validity filter runs first and the key-usage filter
            ' then runs on its result.
            lOcertificadoSelecionadoCollection = ocertificadostore.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, True).Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, True)
            Dim osubject As String

            If nomedocertificado.Trim = "" Then
                lCertificadosFiltradosCollection =
                    X509Certificate2UI.SelectFromCollection(
                        lOcertificadoSelecionadoCollection,
                        "Certificados Digitais disponíveis",
                        "Selecione o certificado digital para uso no aplicativo",
                        X509SelectionFlag.SingleSelection)
                Try
                    If lCertificadosFiltradosCollection.Count > 0 Then
                        osubject = lCertificadosFiltradosCollection(0).SubjectName.Name
                        If osubject.Trim.Length > 0 Then
                            txtcertificado.Text = osubject
                            nomedocertificado = osubject
                            lCertificadosFiltradosCollection = _
                             lOcertificadoSelecionadoCollection.Find(X509FindType.FindBySubjectDistinguishedName, nomedocertificado, True)

                            If lCertificadosFiltradosCollection.Count > 0 Then

                                ocertificadoGlobal = lCertificadosFiltradosCollection(0)

                                ' Quotes are doubled so that a subject such as "A'B" becomes the
                                ' SQL literal 'A''B'. The statement has no WHERE clause, so it
                                ' updates every row of empresa. A failed write is only reported;
                                ' the certificate is still used.
                                If abreConexao_executa("Update empresa set nomecertificado='" + osubject.Replace("'", "''") + "'") = False Then
                                    MsgBox("Não foi  possivel gravar no banco de dados o certificado selecionado")
                                End If
                                Return True
                            Else
                                MsgBox("Problemas ao selecionar Certificado")
                                Return False
                            End If

                        Else
                            MsgBox("Nenhum certificado selecionado")
                            Return False
                        End If
                    Else
                        MsgBox("Nenhum certificado selecionado/encontrado.")
                        Return False
                    End If

                Catch ex As Exception
                    MsgBox("Erro ao Selecionar Certificado")
                    Return False
                End Try
            Else
                ' A stored name is matched exactly against the subject distinguished name of the
                ' filtered certificates. An expired certificate is therefore treated as not found,
                ' and the picker is offered instead.
                lCertificadosFiltradosCollection = lOcertificadoSelecionadoCollection.Find(X509FindType.FindBySubjectDistinguishedName, nomedocertificado, True)
                If lCertificadosFiltradosCollection.Count = 0 Then

                    MsgBox("Certificado não encontrado")
                    lCertificadosFiltradosCollection =
                            X509Certificate2UI.SelectFromCollection(
                                                                        lOcertificadoSelecionadoCollection,
                                                                                "Certificados Digitais disponíveis",
                                                                                "Selecione o certificado digital para uso no aplicativo",
                                                                                X509SelectionFlag.SingleSelection)
                    If lCertificadosFiltradosCollection.Count > 0 Then
                        osubject = lCertificadosFiltradosCollection(0).SubjectName.Name
                        If osubject.Trim.Length > 0 Then
                            txtcertificado.Text = osubject
                            nomedocertificado = osubject
                            lCertificadosFiltradosCollection = _
                             lOcertificadoSelecionadoCollection.Find(X509FindType.FindBySubjectDistinguishedName, nomedocertificado, True)

                            If lCertificadosFiltradosCollection.Count > 0 Then

                                ocertificadoGlobal = lCertificadosFiltradosCollection(0)

                                If abreConexao_executa("Update empresa set nomecertificado='" + osubject.Replace("'", "''") + "'") = False Then
                                    MsgBox("Não foi possivel gravar no banco de dados o certificado selecionado")
                                End If
                                Return True
                            Else
                                MsgBox("Problemas ao selecionar Certificado")
                                Return False
                            End If

                        Else
                            MsgBox("Nenhum certificado selecionado")
                            Return False
                        End If
                    Else
                        MsgBox("Nenhum certificado selecionado/encontrado.")
                        Return False
                    End If
                Else

                    ' When the stored name matches, the first match is used without any dialog and
                    ' without writing to the database.
                    ocertificadoGlobal = lCertificadosFiltradosCollection(0)
                    Return True
                End If
            End If

        Catch ex As Exception
            MsgBox("Erro ao selecionar certificado. Detalhes: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Handles events raised while validarXML reads a file. A warning only shows a message box.
    ''' Each error message is appended to lstValida, and the form is shown with the result panel
    ''' moved into view, so several errors from one file appear together.
    ''' </summary>
    Public Sub ValidationEventHandler(ByVal sender As Object, ByVal args As System.Xml.Schema.ValidationEventArgs)
        If args.Severity = XmlSeverityType.Warning Then
            MsgBox("Nenhum arquivo de Schema foi encontrado para efetuar a validação...")

        ElseIf args.Severity = XmlSeverityType.[Error] Then

            lstValida.Text = lstValida.Text + vbCrLf + args.Message
            GroupResultado.Visible = True
            GroupResultado.Location = New Point(1, 17)
            Me.Show()
        End If
    End Sub

#Region "Metodos"
    Private Sub btnVerificar_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVerificar.Click

#Disable Warning BC42016 ' Conversão implícita de "System.Xml.XmlNode" para "System.Xml.XmlDocument".
        Try

            ' The tick is paused because DoEvents below processes pending messages, which would
            ' otherwise let a batch tick run in the middle of this request.
            TimerEnvio.Enabled = False
            NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica", "Verificando status do servidor.", ToolTipIcon.Info)
            TextBox1.Text = "Verificando, aguarde."
            Application.DoEvents()
            Dim xmlStr As String = ""
            ' The request follows the 4.00 status-query layout. The state and environment checks
            ' below run only after the string is built, but before anything is sent.
            xmlStr &= "<consStatServ xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "4.00" & Chr(34) & ">"
            xmlStr &= "<tpAmb>" & TipoDoAmbiente & "</tpAmb>"
            xmlStr &= "<cUF>" & CodigoDoEstado & "</cUF>"
            xmlStr &= "<xServ>STATUS</xServ>"
            xmlStr &= "</consStatServ>"

            If CodigoDoEstado = 0 Then
                Throw New Exception("Codigo do estado não definido")
            End If

            If TipoDoAmbiente <> 1 AndAlso TipoDoAmbiente <> 2 Then
                Throw New Exception("Tipo do Ambiente inválido")
            End If

            Dim xmlDoc As New XmlDocument()
            xmlDoc.LoadXml(xmlStr)

            Dim retorno As XmlDocument
            ws.ambiente = TipoDoAmbiente
            retorno = ws.StatusServico(xmlDoc)
            ' The reply is saved before it is read. If c:\taltatix does not exist, Save throws and
            ' the status is reported as an error.
            retorno.Save("c:\taltatix\ultimoStatusServico.xml")
            Dim xMotivo As String
            ' Only the first xMotivo element in the reply is shown; a reply without one is
            ' reported as an unknown status.
            If retorno.GetElementsByTagName("xMotivo").Count > 0 Then
                xMotivo = retorno.GetElementsByTagName("xMotivo").Item(0).InnerText
                TextBox1.Text = xMotivo
                NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica", xMotivo, ToolTipIcon.Info)
            Else
                NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica", "Status desconhecido", ToolTipIcon.Warning)
            End If
        Catch ex As Exception
            MsgBox("Erro ao consultar Status Serviço. Detalhes: " & ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Reads the whole file through a schema-validating reader built from the four 4.00 schemas in
    ''' NFE\Schemas. Schema errors do not throw here; they reach ValidationEventHandler, so True
    ''' only means the file was read to the end. A missing file, a bad schema or malformed XML goes
    ''' to the Catch, which returns False.
    ''' </summary>
    Private Function validarXML(ByVal xmlFile As String) As Boolean
        Try
            ' Clears the previous file's messages, since ValidationEventHandler only appends to
            ' lstValida.
            lstValida.Text = ""

            Dim settings As New XmlReaderSettings()
            settings.Schemas.Add(Nothing, Application.StartupPath.ToUpper() + "\NFE\Schemas\nfe_v4.00.xsd")
            settings.Schemas.Add(Nothing, Application.StartupPath.ToUpper() + "\NFE\Schemas\leiauteNFe_v4.00.xsd")
            settings.Schemas.Add(Nothing, Application.StartupPath.ToUpper() + "\NFE\Schemas\tiposBasico_v4.00.xsd")
            settings.Schemas.Add(Nothing, Application.StartupPath.ToUpper() + "\NFE\Schemas\xmldsig-core-schema_v1.01.xsd")
            AddHandler settings.ValidationEventHandler, AddressOf ValidationEventHandler
            ' Adding ReportValidationWarnings makes the reader also raise warnings, for example
            ' for elements it finds no schema for. These reach the Warning branch of the handler.
            settings.ValidationFlags = settings.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings
            settings.ValidationType = ValidationType.Schema
            Using vr As XmlReader = XmlReader.Create(xmlFile, settings)
                Dim document As New XmlDocument()
                document.Load(vr)
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            validarXML = False
        End Try
    End Function

    Private Sub btnconsulta_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnconsulta.Click
        Try
            TimerEnvio.Enabled = False
            Application.DoEvents()
            txtCstatus.Text = ""
            txtprotocolo.Text = ""
            txtData.Text = ""
            ' An access key must be exactly 44 characters after trimming. The untrimmed text is
            ' what gets sent, and any other length is rejected before a request is made.
            If txtChaveNFE.Text.Trim.Length = 44 Then
                Dim oRetorno As XmlDocument
                oRetorno = consultarNota(txtChaveNFE.Text)
                ' Each field is filled only if the reply contains that element, so a rejected
                ' query may show only xMotivo and leave the protocol and date empty.
                If oRetorno.GetElementsByTagName("xMotivo").Count > 0 Then
                    txtCstatus.Text = oRetorno.GetElementsByTagName("xMotivo").Item(0).InnerText
                End If
                If oRetorno.GetElementsByTagName("nProt").Count > 0 Then
                    txtprotocolo.Text = oRetorno.GetElementsByTagName("nProt").Item(0).InnerText
                End If
                If oRetorno.GetElementsByTagName("dhRecbto").Count > 0 Then
                    txtData.Text = oRetorno.GetElementsByTagName("dhRecbto").Item(0).InnerText
                End If
            Else
                MsgBox("Chave inválida", MsgBoxStyle.Exclamation)
            End If

        Catch ex As Exception
            MsgBox("Erro ao realizar consulta da nota. Detalhes: " & ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Builds a consSitNFe request with version "2.01", the current environment and the key, and
    ''' returns the service's reply document. Any failure, from the XML load or from the service, is
    ''' rethrown with this function's prefix added, so btnconsulta_Click shows a single combined
    ''' message.
    ''' </summary>
    Private Function consultarNota(ByVal chave As String) As XmlDocument
        Dim oRetorno As New XmlDocument
        Try

            Dim xmlStr As String
            xmlStr = "<consSitNFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & " versao=" & Chr(34) & "2.01" & Chr(34) & ">"
            xmlStr &= "<tpAmb>" & TipoDoAmbiente & "</tpAmb>"
            xmlStr &= "<xServ>CONSULTAR</xServ>"
            xmlStr &= "<chNFe>" & chave & "</chNFe>"
            xmlStr &= "</consSitNFe>"
            oRetorno.LoadXml(xmlStr)
            ws.ambiente = TipoDoAmbiente
            oRetorno = ws.ConsultaProtocolo(oRetorno)

            Return oRetorno

        Catch ex As Exception
            Throw New Exception("Erro ao consultar nota. Detalhes: " & ex.Message)
        End Try
    End Function

    Private Sub btnValidar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnValidar.Click
        Try
            TimerEnvio.Enabled = False
            If TextBox2.Text.Trim <> "" Then
                ' The Boolean result is ignored; what the user sees comes from the message boxes
                ' and from the result panel filled by ValidationEventHandler.
                validarXML(TextBox2.Text)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub

    Private Sub NotifyIcon1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NotifyIcon1.Click
        Me.Show()

        Me.WindowState = FormWindowState.Normal
    End Sub

    ''' <summary>
    ''' Minimizing hides the window so the program stays only in the tray; NotifyIcon1_Click brings
    ''' it back in normal state.
    ''' </summary>
    Private Sub Form1_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Me.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
            Me.Hide()
        End If
    End Sub

    Private Sub btnprocurarxml_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnprocurarxml.Click
        Try
            TimerEnvio.Enabled = False
            ' The file name is cleared before the dialog opens, so a cancelled dialog leaves it
            ' empty and TextBox2 ends up blank.
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter = "XML|*.xml"
            OpenFileDialog1.ShowDialog()
            TextBox2.Text = ""
            If OpenFileDialog1.FileName <> "" Then
                TextBox2.Text = OpenFileDialog1.FileName
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub

    Private Sub FechaResultado_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FechaResultado.Click
        GroupResultado.Visible = False
    End Sub

    ''' <summary>
    ''' Lets the operator replace the signing certificate at any time, using the same validity and
    ''' digital-signature filters as SelecionarCertificado. The subject is saved with the same quote
    ''' doubling and then set as ocertificadoGlobal. The ws object is not rebuilt here.
    ''' </summary>
    Private Sub btnAdicionarCertificado_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdicionarCertificado.Click
        Try
            Dim ocertificadostore As New X509Store

            Dim lOcertificadoSelecionadoCollection As X509Certificate2Collection
            Dim lCertificadosFiltradosCollection As X509Certificate2Collection
            lOcertificadoSelecionadoCollection = New X509Certificate2Collection
            lCertificadosFiltradosCollection = New X509Certificate2Collection
            TimerEnvio.Enabled = False
            ocertificadostore = New X509Store("MY", StoreLocation.CurrentUser)
            ocertificadostore.Open(OpenFlags.OpenExistingOnly)

            lCertificadosFiltradosCollection = _
                        X509Certificate2UI.SelectFromCollection(ocertificadostore.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, True).Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, True), _
                                                                    "Certificados Digitais disponíveis", _
                                                                    "Selecione o certificado digital para uso no aplicativo", _
                                                                    X509SelectionFlag.SingleSelection)

            ' An empty collection means the picker was cancelled or nothing matched the filters.
            ' The Exit Sub still runs the Finally, so the timer restarts.
            If lCertificadosFiltradosCollection.Count = 0 Then

                MessageBox.Show("Nenhum certificado digital foi selecionado ou o certificado selecionado está com problemas.", "Advertência", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim osubject As String
            osubject = lCertificadosFiltradosCollection(0).SubjectName.Name
            txtcertificado.Text = osubject

            'Grava Certificado na tabela e em memoria
            Dim ds As New DataSet
            Call Banco("Update empresa set nomecertificado='" + osubject.Replace("'", "''") + "'", ds)
            ocertificadoGlobal = lCertificadosFiltradosCollection(0)


        Catch ex As Exception
            MsgBox("Erro: " & ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        GroupResultado.Visible = True
    End Sub

    ''' <summary>
    ''' One batch pass: six routines are called in this fixed order, with the timer off for the
    ''' whole pass so ticks never overlap. An exception in any routine skips the ones after it until
    ''' the next tick, and the timer is always re-enabled in Finally.
    ''' </summary>
    Private Sub TimerEnvio_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerEnvio.Tick

        Try
            TimerEnvio.Enabled = False
            transmitirNfe()
            cancelarNFE()
            TransmitirCartaEnvio()
            transmitirInutilizacao()
            gerarChaveAuxiliar()
            downloadNfe()

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            TimerEnvio.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Scans the running processes for one named exactly DANFTaltatix and warns when none is found;
    ''' it only checks and never starts that process.
    ''' </summary>
    Private Sub VerificaSistemaDanf()

        Try

            Dim danfAberto As Boolean = False

            Dim processlist() As Process = Diagnostics.Process.GetProcesses
            For Each theprocess As Process In processlist
                If theprocess.ProcessName = "DANFTaltatix" Then
                    danfAberto = True
                    Exit For
                End If
            Next

            If danfAberto = False Then
                MsgBox("Sistema DANFTaltatix está fechado!!!" & vbCrLf & "É necessário abrir o DANFTaltatix para que o DANF seja impresso.")
            End If


        Catch ex As Exception
            MsgBox("Erro ao verificar sistema Danf")
        End Try

    End Sub

#End Region

End Class
