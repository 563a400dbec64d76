' Stand-in for the SEFAZ / Ambiente Nacional NF-e web services: status (consStatServ), authorization
' (enviNFe + consReciNFe), situation query (consSitNFe), number voiding (inutNFe), events (envEvento:
' cancellation, correction letter, recipient manifestation) and DF-e distribution (distDFeInt).
' Serves HTTP on the loopback interface only and answers SOAP 1.2 (nfeDadosMsg / nfeResultMsg and the
' wrapped nfeDistDFeInteresse form) and SOAP 1.1 (wrapped and bare SoapHttpClientProtocol clients).
' Signatures are really checked (SignedXml), access keys are checked against the note's fields and
' their check digit, and everything authorized, voided or registered is kept in memory and, when a
' records file is given, written there whenever it changes and read back at the next start.
' The suppliers' notes offered by distribution are the nfeProc files of the folder given at start.
'
' Usage: Sefaz.exe <port> <folder-of-suppliers-notes> [<records-file>]
Module Program
    Const NS As String = "http://www.portalfiscal.inf.br/nfe"
    Const SOAP12 As String = "http://www.w3.org/2003/05/soap-envelope"
    Const SOAP11 As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Const DSIG As String = "http://www.w3.org/2000/09/xmldsig#"
    Const VER_APLIC As String = "STANDIN-1.0"
    Const MAX_DOCS As Integer = 50

    ''' <summary>A note the service knows as authorized: sent here or read from the notes folder.</summary>
    Class Note
        Public Chave, NProt, DhRecbto, DigVal, TpAmb, Dest As String
        Public Cancelled As Boolean
    End Class

    ''' <summary>A processed batch, kept under its receipt number for consReciNFe.</summary>
    Class Receipt
        Public CUF, TpAmb, DhRecbto As String
        Public Prots As New List(Of String)
    End Class

    ''' <summary>A supplier's note offered by distribution; Index i gives NSUs 2i-1 (summary) and 2i (nfeProc).</summary>
    Class Received
        Public Index As Integer
        Public Chave, Dest, EmitTag, Emit, XNome, IE, DhEmi, TpNF, VNF, DigVal, DhRecbto, NProt, Xml As String
    End Class

    ''' <summary>Raised for requests that cannot be understood; answered with a Client/Sender fault.</summary>
    Class BadRequest
        Inherits Exception
        Sub New(msg As String)
            MyBase.New(msg)
        End Sub
    End Class

    ReadOnly Gate As New Object
    ReadOnly Notes As New Dictionary(Of String, Note)             ' access key -> note
    ReadOnly Numbers As New Dictionary(Of String, String)         ' cUF+CNPJ+mod+serie+nNF -> access key
    ReadOnly Receipts As New Dictionary(Of String, Receipt)       ' nRec -> batch result
    ReadOnly Events As New HashSet(Of String)                     ' tpEvento|key|nSeqEvento registered
    ReadOnly Voided As New List(Of String())                      ' {cUF, CNPJ, mod, serie, ini, fin}
    ReadOnly Inbox As New List(Of Received)
    ' Sequence for protocol and receipt numbers; starting from the clock keeps numbers unique across runs.
    Dim Seq As Long = CLng((DateTime.UtcNow - New DateTime(2020, 1, 1)).TotalSeconds)
    Dim Records As String = ""                                    ' the records file, "" when none was given

    Sub Main(args As String())
        Dim port As Integer
        If args.Length < 2 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: Sefaz.exe <port> <folder-of-suppliers-notes> [<records-file>]")
            Environment.Exit(2)
        End If
        LoadInbox(args(1))
        If args.Length > 2 Then
            Records = args(2)
            LoadRecords()
        End If
        Dim listener As New HttpListener()
        ' Unlike the SEFAZ web services, which are reached over HTTPS and require a client
        ' certificate (mutual TLS), this stub listens on plain HTTP on the loopback addresses. It
        ' asks for no certificate at all.
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Sefaz listening on " & port)
        Console.Out.Flush()
        Do
            Dim ctx = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Serve, ctx)
        Loop
    End Sub

    ' ---------------------------------------------------------------- HTTP and SOAP

    Sub Serve(state As Object)
        Dim ctx = CType(state, HttpListenerContext)
        Dim req = ctx.Request
        Dim v12 = If(req.ContentType, "").ToLowerInvariant().Contains("soap+xml")
        Dim status = 200
        Dim reply As String
        Try
            If req.HttpMethod <> "POST" Then
                Send(ctx, 200, "text/plain; charset=utf-8", "SEFAZ stand-in " & VER_APLIC & ": POST SOAP requests here.")
                Return
            End If
            Dim text As String
            Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                text = r.ReadToEnd()
            End Using
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            Try
                doc.LoadXml(text)
            Catch ex As XmlException
                Throw New BadRequest("XML mal formado: " & ex.Message)
            End Try
            Dim env = doc.DocumentElement
            If env.LocalName <> "Envelope" OrElse (env.NamespaceURI <> SOAP12 AndAlso env.NamespaceURI <> SOAP11) Then
                Throw New BadRequest("Requisição não é um envelope SOAP")
            End If
            v12 = env.NamespaceURI = SOAP12
            Dim body = Kid(env, "Body")
            Dim first = If(body Is Nothing, Nothing, FirstElement(body))
            If first Is Nothing Then Throw New BadRequest("Body SOAP vazio")
            Dim msg = FindMessage(body)
            If msg Is Nothing Then Throw New BadRequest("Nenhuma mensagem NF-e reconhecida no Body SOAP")
            Dim answer = Handle(msg, req.Url.AbsolutePath)
            Dim op = If(req.Headers("SOAPAction"), "").Trim().Trim(""""c)
            op = op.Substring(op.LastIndexOf("/"c) + 1)
            Dim wrapped As String
            If first.LocalName = "nfeDadosMsg" Then
                ' SOAP 1.2 state services use nfeResultMsg; a bare SOAP 1.1 client wants <operation>Result.
                Dim name = If(v12 OrElse op = "", "nfeResultMsg", op & "Result")
                wrapped = "<" & name & " xmlns=""" & first.NamespaceURI & """>" & answer & "</" & name & ">"
            Else
                op = first.LocalName
                wrapped = "<" & op & "Response xmlns=""" & first.NamespaceURI & """><" & op & "Result>" &
                          answer & "</" & op & "Result></" & op & "Response>"
            End If
            reply = Envelope(v12, wrapped)
        Catch ex As BadRequest
            status = 500 : reply = Fault(v12, True, ex.Message)
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            status = 500 : reply = Fault(v12, False, ex.Message)
        End Try
        Try
            Send(ctx, status, If(v12, "application/soap+xml; charset=utf-8", "text/xml; charset=utf-8"), reply)
        Catch ex As Exception
            Console.Error.WriteLine("send failed: " & ex.Message)
        End Try
    End Sub

    Sub Send(ctx As HttpListenerContext, status As Integer, contentType As String, text As String)
        Dim bytes = New UTF8Encoding(False).GetBytes(text)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.OutputStream.Close()
    End Sub

    Function Envelope(v12 As Boolean, content As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""" & If(v12, SOAP12, SOAP11) &
               """ xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">" &
               "<soap:Body>" & content & "</soap:Body></soap:Envelope>"
    End Function

    Function Fault(v12 As Boolean, client As Boolean, message As String) As String
        If v12 Then
            Return Envelope(True, "<soap:Fault><soap:Code><soap:Value>soap:" & If(client, "Sender", "Receiver") &
                "</soap:Value></soap:Code><soap:Reason><soap:Text xml:lang=""pt-BR"">" & X(message) &
                "</soap:Text></soap:Reason></soap:Fault>")
        End If
        Return Envelope(False, "<soap:Fault><faultcode>soap:" & If(client, "Client", "Server") & "</faultcode><faultstring>" &
            X(message) & "</faultstring></soap:Fault>")
    End Function

    ''' <summary>The first NF-e message element anywhere under the SOAP body, in document order.</summary>
    Function FindMessage(body As XmlElement) As XmlElement
        Dim known = {"consStatServ", "enviNFe", "consReciNFe", "consSitNFe", "inutNFe", "envEvento", "distDFeInt"}
        For Each n As XmlNode In body.GetElementsByTagName("*")
            If known.Contains(n.LocalName) Then Return CType(n, XmlElement)
        Next
        Return Nothing
    End Function

    Function Handle(msg As XmlElement, path As String) As String
        ' Signatures are checked on a copy of the message as its own document, so the SOAP envelope's
        ' namespace declarations do not take part in canonicalization.
        Dim own As New XmlDocument With {.PreserveWhitespace = True}
        own.LoadXml(msg.OuterXml)
        Dim m = own.DocumentElement
        ' Each environment answers only its own tpAmb: an address of the homologation environment
        ' (its host or setting name holds "hom") takes 2, any other address 1.
        Dim received = If(path.IndexOf("hom", StringComparison.OrdinalIgnoreCase) >= 0, "2", "1")
        If T(m, "tpAmb") <> "" AndAlso T(m, "tpAmb") <> received Then
            Dim ret = "ret" & Char.ToUpper(m.LocalName(0)) & m.LocalName.Substring(1)
            Return "<" & ret & " versao=""" & Ver(m, "4.00") & """ xmlns=""" & NS & """>" & E("tpAmb", received) & E("verAplic", VER_APLIC) &
                   E("cStat", "252") & E("xMotivo", "Rejeição: Ambiente informado diverge do Ambiente de recebimento") & E("dhRecbto", NowStamp()) & "</" & ret & ">"
        End If
        SyncLock Gate
            Select Case m.LocalName
                Case "consStatServ" : Return StatusServico(m)
                Case "enviNFe" : Return Saved(Autorizacao(m))
                Case "consReciNFe" : Return RetAutorizacao(m)
                Case "consSitNFe" : Return Consulta(m)
                Case "inutNFe" : Return Saved(Inutilizacao(m))
                Case "envEvento" : Return Saved(RecepcaoEvento(m))
                Case Else : Return Distribuicao(m)
            End Select
        End SyncLock
    End Function

    ' ---------------------------------------------------------------- services

    Function StatusServico(m As XmlElement) As String
        ' The status reply is fixed at cStat 107, with tMed always 1. SEFAZ answers other status
        ' codes when the service is stopped or under maintenance; this stub never does.
        Return "<retConsStatServ versao=""" & Ver(m, "4.00") & """ xmlns=""" & NS & """>" & E("tpAmb", Amb(m)) &
               E("verAplic", VER_APLIC) & E("cStat", "107") & E("xMotivo", "Serviço em Operação") & E("cUF", T(m, "cUF")) &
               E("dhRecbto", NowStamp()) & E("tMed", "1") & "</retConsStatServ>"
    End Function

    Function Autorizacao(m As XmlElement) As String
        Dim nfes = Kids(m, "NFe")
        Dim tpAmb = If(nfes.Count > 0, T(nfes(0), "tpAmb"), "2")
        Dim cUF = If(nfes.Count > 0, T(nfes(0), "cUF"), "")
        If tpAmb = "" Then tpAmb = "2"
        Dim head = "<retEnviNFe versao=""" & Ver(m, "4.00") & """ xmlns=""" & NS & """>" & E("tpAmb", tpAmb) & E("verAplic", VER_APLIC)
        ' Only the number of NFe elements is checked here. SEFAZ also validates the whole batch
        ' against its published XML schemas, which this stub never does, so a malformed note is
        ' only caught by the signature and access-key checks below.
        If nfes.Count = 0 OrElse nfes.Count > 50 Then
            Return head & E("cStat", "225") & E("xMotivo", "Rejeição: Falha no Schema XML do lote de NFe") &
                   E("cUF", cUF) & E("dhRecbto", NowStamp()) & "</retEnviNFe>"
        End If
        Dim rec As New Receipt With {.CUF = cUF, .TpAmb = tpAmb, .DhRecbto = NowStamp()}
        For Each nfe In nfes
            rec.Prots.Add(Authorize(nfe, rec.DhRecbto))
        Next
        If T(m, "indSinc") = "1" Then
            Return head & E("cStat", "104") & E("xMotivo", "Lote processado") & E("cUF", cUF) & E("dhRecbto", rec.DhRecbto) &
                   String.Concat(rec.Prots) & "</retEnviNFe>"
        End If
        ' Every note in the batch has already been judged above, so a later consReciNFe for this
        ' receipt always finds the batch processed (cStat 104). SEFAZ's asynchronous service can
        ' instead answer that the batch is still being processed.
        Dim nRec = cUF.PadLeft(2, "0"c) & NextSeq().ToString("D13")
        Receipts(nRec) = rec
        Return head & E("cStat", "103") & E("xMotivo", "Lote recebido com sucesso") & E("cUF", cUF) &
               E("dhRecbto", rec.DhRecbto) & "<infRec>" & E("nRec", nRec) & E("tMed", "1") & "</infRec></retEnviNFe>"
    End Function

    ''' <summary>Checks one NFe of a batch and answers its protNFe; an accepted note is kept as authorized.</summary>
    Function Authorize(nfe As XmlElement, dh As String) As String
        Dim inf = Kid(nfe, "infNFe")
        Dim tpAmb = If(T(nfe, "tpAmb") = "", "2", T(nfe, "tpAmb"))
        Dim ch = If(inf Is Nothing, "", Mid(inf.GetAttribute("Id"), 4))
        Dim dig = CheckSigned(nfe, inf)
        Dim problem As String() = Nothing
        If dig Is Nothing Then
            problem = {"297", "Rejeição: Assinatura difere do calculado"}
        Else
            problem = KeyProblem(inf)
        End If
        If problem Is Nothing Then
            Dim number = NumberOf(ch)
            If Notes.ContainsKey(ch) Then
                problem = {"204", "Rejeição: Duplicidade de NF-e [nProt:" & Notes(ch).NProt & "]"}
            ElseIf Numbers.ContainsKey(number) Then
                problem = {"539", "Rejeição: Duplicidade de NF-e, com diferença na Chave de Acesso [chNFe: " & Numbers(number) & "]"}
            ElseIf VoidedOverlap(ch.Substring(0, 2), ch.Substring(6, 14), ch.Substring(20, 2), ch.Substring(22, 3), CLng(ch.Substring(25, 9)), CLng(ch.Substring(25, 9))) Then
                problem = {"206", "Rejeição: NF-e já está inutilizada na Base de dados da SEFAZ"}
            End If
        End If
        If problem IsNot Nothing Then Return Prot(tpAmb, ch, dh, "", "", problem(0), problem(1))
        Dim destEl = Find(nfe, "dest")
        Dim n As New Note With {.Chave = ch, .NProt = NewProt(tpAmb, ch.Substring(0, 2)), .DhRecbto = dh, .DigVal = dig,
                                .TpAmb = tpAmb, .Dest = If(destEl Is Nothing, "", T(destEl, "CNPJ") & T(destEl, "CPF"))}
        Notes(ch) = n
        Numbers(NumberOf(ch)) = ch
        Return NoteProt(n)
    End Function

    Function RetAutorizacao(m As XmlElement) As String
        Dim nRec = T(m, "nRec")
        Dim head = "<retConsReciNFe versao=""" & Ver(m, "4.00") & """ xmlns=""" & NS & """>" & E("tpAmb", Amb(m)) &
                   E("verAplic", VER_APLIC) & E("nRec", nRec)
        If Not Receipts.ContainsKey(nRec) Then
            Return head & E("cStat", "106") & E("xMotivo", "Rejeição: Lote não localizado") &
                   E("cUF", Left(nRec, 2)) & E("dhRecbto", NowStamp()) & "</retConsReciNFe>"
        End If
        Dim rec = Receipts(nRec)
        Return head & E("cStat", "104") & E("xMotivo", "Lote processado") & E("cUF", rec.CUF) &
               E("dhRecbto", rec.DhRecbto) & String.Concat(rec.Prots) & "</retConsReciNFe>"
    End Function

    Function Consulta(m As XmlElement) As String
        Dim ch = T(m, "chNFe")
        Dim body As String
        If Notes.ContainsKey(ch) Then
            Dim n = Notes(ch)
            body = If(n.Cancelled, E("cStat", "101") & E("xMotivo", "Cancelamento de NF-e homologado"),
                                   E("cStat", "100") & E("xMotivo", "Autorizado o uso da NF-e")) &
                   E("cUF", Left(ch, 2)) & E("dhRecbto", NowStamp()) & E("chNFe", ch) & NoteProt(n)
        ElseIf Not Regex.IsMatch(ch, "^\d{44}$") OrElse DV(Left(ch, 43)) <> AscW(ch(43)) - 48 Then
            body = E("cStat", "236") & E("xMotivo", "Rejeição: Chave de Acesso com dígito verificador inválido") &
                   E("cUF", Left(ch, 2)) & E("dhRecbto", NowStamp()) & E("chNFe", ch)
        Else
            body = E("cStat", "217") & E("xMotivo", "Rejeição: NF-e não consta na base de dados da SEFAZ") &
                   E("cUF", Left(ch, 2)) & E("dhRecbto", NowStamp()) & E("chNFe", ch)
        End If
        Return "<retConsSitNFe versao=""" & Ver(m, "4.00") & """ xmlns=""" & NS & """>" & E("tpAmb", Amb(m)) &
               E("verAplic", VER_APLIC) & body & "</retConsSitNFe>"
    End Function

    Function Inutilizacao(m As XmlElement) As String
        Dim inf = Kid(m, "infInut")
        If inf Is Nothing Then Throw New BadRequest("inutNFe sem infInut")
        Dim cUF = T(inf, "cUF"), cnpj = T(inf, "CNPJ"), modelo = T(inf, "mod"), serie = T(inf, "serie")
        Dim ini, fin As Long
        Long.TryParse(T(inf, "nNFIni"), ini)
        Long.TryParse(T(inf, "nNFFin"), fin)
        Dim tpAmb = T(inf, "tpAmb"), dh = NowStamp()
        Dim cStat = "102", xMotivo = "Inutilização de número homologado"
        If CheckSigned(m, inf) Is Nothing Then
            cStat = "297" : xMotivo = "Rejeição: Assinatura difere do calculado"
        ElseIf ini < 1 OrElse fin < ini Then
            cStat = "254" : xMotivo = "Rejeição: Faixa de numeração inválida: número inicial maior que o final"
        ElseIf VoidedOverlap(cUF, cnpj, modelo, serie, ini, fin) Then
            cStat = "256" : xMotivo = "Rejeição: Uma NF-e da faixa já está inutilizada na Base de dados da SEFAZ"
        ElseIf Notes.Keys.Any(Function(ch) Left(ch, 2) = cUF AndAlso ch.Substring(6, 14) = cnpj.PadLeft(14, "0"c) AndAlso
                    ch.Substring(20, 2) = modelo AndAlso CInt(ch.Substring(22, 3)) = Val(serie) AndAlso
                    CLng(ch.Substring(25, 9)) >= ini AndAlso CLng(ch.Substring(25, 9)) <= fin) Then
            cStat = "241" : xMotivo = "Rejeição: Um número da faixa já foi utilizado"
        End If
        Dim nProt = ""
        If cStat = "102" Then
            nProt = NewProt(tpAmb, cUF)
            Voided.Add({cUF, cnpj.PadLeft(14, "0"c), modelo, CStr(Val(serie)), CStr(ini), CStr(fin)})
        End If
        Return "<retInutNFe versao=""" & Ver(m, "4.00") & """ xmlns=""" & NS & """><infInut" &
               If(nProt <> "", " Id=""ID" & nProt & """", "") & ">" & E("tpAmb", tpAmb) & E("verAplic", VER_APLIC) &
               E("cStat", cStat) & E("xMotivo", xMotivo) & E("cUF", cUF) & E("ano", T(inf, "ano")) & E("CNPJ", cnpj) &
               E("mod", modelo) & E("serie", serie) & E("nNFIni", T(inf, "nNFIni")) & E("nNFFin", T(inf, "nNFFin")) &
               E("dhRecbto", dh) & If(nProt <> "", E("nProt", nProt), "") & "</infInut></retInutNFe>"
    End Function

    Function RecepcaoEvento(m As XmlElement) As String
        Dim eventos = Kids(m, "evento")
        Dim tpAmb = If(eventos.Count > 0, T(eventos(0), "tpAmb"), Amb(m))
        Dim cOrgao = If(eventos.Count > 0, T(eventos(0), "cOrgao"), "")
        Dim head = "<retEnvEvento versao=""" & Ver(m, "1.00") & """ xmlns=""" & NS & """>" & E("idLote", T(m, "idLote")) &
                   E("tpAmb", tpAmb) & E("verAplic", VER_APLIC) & E("cOrgao", cOrgao)
        If eventos.Count = 0 OrElse eventos.Count > 20 Then
            Return head & E("cStat", "491") & E("xMotivo", "Rejeição: Lote de evento sem eventos ou com mais de 20 eventos") & "</retEnvEvento>"
        End If
        Dim sb As New StringBuilder(head & E("cStat", "128") & E("xMotivo", "Lote de Evento Processado"))
        For Each ev In eventos
            sb.Append(OneEvent(ev))
        Next
        Return sb.Append("</retEnvEvento>").ToString()
    End Function

    Function OneEvent(ev As XmlElement) As String
        Dim inf = Kid(ev, "infEvento")
        If inf Is Nothing Then Throw New BadRequest("evento sem infEvento")
        Dim tp = T(inf, "tpEvento"), ch = T(inf, "chNFe"), seq = T(inf, "nSeqEvento"), tpAmb = T(inf, "tpAmb")
        Dim author = If(Kid(inf, "CNPJ"), Kid(inf, "CPF"))
        Dim authorId = If(author Is Nothing, "", author.InnerText.Trim())
        Dim names As New Dictionary(Of String, String) From {
            {"110110", "Carta de Correção"}, {"110111", "Cancelamento"}, {"210200", "Confirmação da Operação"},
            {"210210", "Ciência da Operação"}, {"210220", "Desconhecimento da Operação"}, {"210240", "Operação não Realizada"}}
        Dim xEvento = If(names.ContainsKey(tp), names(tp), "")
        Dim n As Note = If(Notes.ContainsKey(ch), Notes(ch), Nothing)
        Dim seqN As Integer
        Integer.TryParse(seq, seqN)
        Dim cStat = "135", xMotivo = "Evento registrado e vinculado a NF-e"
        If CheckSigned(ev, inf) Is Nothing Then
            cStat = "297" : xMotivo = "Rejeição: Assinatura difere do calculado"
        ElseIf inf.GetAttribute("Id") <> "ID" & tp & ch & seqN.ToString("D2") Then
            cStat = "572" : xMotivo = "Rejeição: Erro Atributo ID do evento não corresponde a concatenação dos campos (""ID"" + tpEvento + chNFe + nSeqEvento)"
        ElseIf xEvento = "" Then
            cStat = "490" : xMotivo = "Rejeição: Tipo de evento não suportado"
        ElseIf tp.StartsWith("1") AndAlso n Is Nothing Then
            cStat = "217" : xMotivo = "Rejeição: NF-e não consta na base de dados da SEFAZ"
        ElseIf tp.StartsWith("1") AndAlso authorId.PadLeft(14, "0"c) <> ch.Substring(6, 14) Then
            ' Emitter's events: the author must be the note's emitter.
            cStat = "574" : xMotivo = "Rejeição: O autor do evento diverge do emissor da NF-e"
        ElseIf tp.StartsWith("2") AndAlso (n Is Nothing OrElse n.Dest = "" OrElse n.Dest <> authorId) Then
            ' Recipient's manifestation: only on a note addressed to the event's author.
            cStat = "494" : xMotivo = "Rejeição: Chave de Acesso inexistente"
        ElseIf Events.Contains(tp & "|" & ch & "|" & seqN) Then
            cStat = "573" : xMotivo = "Rejeição: Duplicidade de evento"
        ElseIf tp.StartsWith("1") AndAlso n.Cancelled Then
            cStat = "218" : xMotivo = "Rejeição: NF-e já está cancelada na base de dados da SEFAZ"
        ElseIf tp = "110111" AndAlso T(inf, "nProt") <> n.NProt Then
            cStat = "222" : xMotivo = "Rejeição: Protocolo de Autorização de Uso difere do cadastrado"
        ElseIf tp = "110110" AndAlso T(inf, "xCorrecao").Length < 15 Then
            cStat = "225" : xMotivo = "Rejeição: Falha no Schema XML do evento (xCorrecao com menos de 15 caracteres)"
        ElseIf {"210200", "210220", "210240"}.Contains(tp) AndAlso
               {"210200", "210220", "210240"}.Any(Function(o) o <> tp AndAlso Events.Contains(o & "|" & ch & "|1")) Then
            cStat = "596" : xMotivo = "Rejeição: Evento conflitante: já existe outra manifestação conclusiva do destinatário para esta NF-e"
        End If
        Dim nProt = ""
        If cStat = "135" Then
            nProt = NewProt(tpAmb, If(T(inf, "cOrgao") = "", Left(ch, 2), T(inf, "cOrgao")))
            Events.Add(tp & "|" & ch & "|" & seqN)
            If tp = "110111" Then n.Cancelled = True
        End If
        Return "<retEvento versao=""1.00""><infEvento" & If(nProt <> "", " Id=""ID" & nProt & """", "") & ">" &
               E("tpAmb", tpAmb) & E("verAplic", VER_APLIC) & E("cOrgao", T(inf, "cOrgao")) & E("cStat", cStat) &
               E("xMotivo", xMotivo) & E("chNFe", ch) & E("tpEvento", tp) & E("xEvento", xEvento) & E("nSeqEvento", seq) &
               E("dhRegEvento", NowStamp()) & If(nProt <> "", E("nProt", nProt), "") & "</infEvento></retEvento>"
    End Function

    Function Distribuicao(m As XmlElement) As String
        Dim who = T(m, "CNPJ") & T(m, "CPF")
        ' Every document the interested party may receive, in NSU order.
        Dim docs As New List(Of Tuple(Of Long, String, String, String))   ' NSU, schema, key, xml
        For Each r In Inbox.Where(Function(x) x.Dest = who)
            docs.Add(Tuple.Create(2L * r.Index - 1, "resNFe_v1.01.xsd", r.Chave, Summary(r)))
            docs.Add(Tuple.Create(2L * r.Index, "procNFe_v4.00.xsd", r.Chave, r.Xml))
        Next
        Dim maxNSU = If(docs.Count = 0, 0L, docs.Max(Function(d) d.Item1))
        Dim picked As List(Of Tuple(Of Long, String, String, String))
        Dim ult As Long = 0
        If Find(m, "distNSU") IsNot Nothing Then
            Long.TryParse(T(m, "ultNSU"), ult)
            Dim after = ult
            picked = docs.Where(Function(d) d.Item1 > after).Take(MAX_DOCS).ToList()
        ElseIf Find(m, "consNSU") IsNot Nothing Then
            Dim nsu As Long
            Long.TryParse(T(m, "NSU"), nsu)
            picked = docs.Where(Function(d) d.Item1 = nsu).ToList()
            ult = maxNSU
        ElseIf Find(m, "consChNFe") IsNot Nothing Then
            Dim ch = T(m, "chNFe")
            picked = docs.Where(Function(d) d.Item3 = ch AndAlso d.Item2.StartsWith("procNFe")).ToList()
            ult = maxNSU
        Else
            Throw New BadRequest("distDFeInt sem distNSU, consNSU ou consChNFe")
        End If
        Dim sb As New StringBuilder("<retDistDFeInt versao=""1.01"" xmlns=""" & NS & """>" & E("tpAmb", Amb(m)) & E("verAplic", VER_APLIC))
        If picked.Count = 0 Then
            sb.Append(E("cStat", "137") & E("xMotivo", "Nenhum documento localizado") & E("dhResp", NowStamp()) &
                      E("ultNSU", ult.ToString("D15")) & E("maxNSU", maxNSU.ToString("D15")))
        Else
            If Find(m, "distNSU") IsNot Nothing Then ult = picked.Last().Item1
            sb.Append(E("cStat", "138") & E("xMotivo", "Documento(s) localizado(s)") & E("dhResp", NowStamp()) &
                      E("ultNSU", ult.ToString("D15")) & E("maxNSU", maxNSU.ToString("D15")) & "<loteDistDFeInt>")
            For Each d In picked
                ' NSU must stay the first attribute: the program reads it by position in the markup.
                sb.Append("<docZip NSU=""" & d.Item1.ToString("D15") & """ schema=""" & d.Item2 & """>" & Zip(d.Item4) & "</docZip>")
            Next
            sb.Append("</loteDistDFeInt>")
        End If
        Return sb.Append("</retDistDFeInt>").ToString()
    End Function

    Function Summary(r As Received) As String
        Dim cancelled = Notes.ContainsKey(r.Chave) AndAlso Notes(r.Chave).Cancelled
        Return "<resNFe versao=""1.01"" xmlns=""" & NS & """>" & E("chNFe", r.Chave) & E(r.EmitTag, r.Emit) & E("xNome", r.XNome) &
               E("IE", r.IE) & E("dhEmi", r.DhEmi) & E("tpNF", r.TpNF) & E("vNF", r.VNF) & E("digVal", r.DigVal) &
               E("dhRecbto", r.DhRecbto) & E("nProt", r.NProt) & E("cSitNFe", If(cancelled, "3", "1")) & "</resNFe>"
    End Function

    ' ---------------------------------------------------------------- suppliers' notes

    Sub LoadInbox(folder As String)
        If Not Directory.Exists(folder) Then
            Console.Error.WriteLine("notes folder not found: " & folder)
            Return
        End If
        Dim files = Directory.GetFiles(folder, "*.xml").OrderBy(Function(f) Path.GetFileName(f), StringComparer.Ordinal)
        For Each f In files
            Try
                Dim doc As New XmlDocument With {.PreserveWhitespace = True}
                doc.Load(f)
                Dim root = doc.DocumentElement
                Dim inf = Find(root, "infNFe"), emit = Find(root, "emit"), dest = Find(root, "dest"), prot = Find(root, "infProt")
                If inf Is Nothing OrElse emit Is Nothing OrElse dest Is Nothing OrElse prot Is Nothing Then
                    Throw New ApplicationException("not an nfeProc (NFe + protNFe)")
                End If
                Dim r As New Received With {
                    .Index = Inbox.Count + 1, .Chave = Mid(inf.GetAttribute("Id"), 4), .Dest = T(dest, "CNPJ") & T(dest, "CPF"),
                    .EmitTag = If(Kid(emit, "CNPJ") Is Nothing, "CPF", "CNPJ"), .Emit = T(emit, "CNPJ") & T(emit, "CPF"),
                    .XNome = T(emit, "xNome"), .IE = T(emit, "IE"), .DhEmi = T(inf, "dhEmi"), .TpNF = T(inf, "tpNF"),
                    .VNF = T(Find(inf, "ICMSTot"), "vNF"), .DigVal = T(prot, "digVal"), .DhRecbto = T(prot, "dhRecbto"),
                    .NProt = T(prot, "nProt"), .Xml = root.OuterXml}
                If r.Chave.Length <> 44 Then r.Chave = T(prot, "chNFe")
                If Not Regex.IsMatch(r.Chave, "^\d{44}$") Then Throw New ApplicationException("no 44-digit access key")
                Inbox.Add(r)
                Notes(r.Chave) = New Note With {.Chave = r.Chave, .NProt = r.NProt, .DhRecbto = r.DhRecbto, .DigVal = r.DigVal,
                                                .TpAmb = T(inf, "tpAmb"), .Dest = r.Dest}
                Numbers(NumberOf(r.Chave)) = r.Chave
            Catch ex As Exception
                Console.Error.WriteLine("skipping " & f & ": " & ex.Message)
            End Try
        Next
    End Sub

    ' ---------------------------------------------------------------- records kept across starts

    ''' <summary>Writes the notes, receipts, events and voided ranges to the records file; returns reply.</summary>
    Function Saved(reply As String) As String
        If Records = "" Then Return reply
        Dim sb As New StringBuilder("<sefaz>")
        For Each n In Notes.Values
            sb.Append("<nota>" & E("chave", n.Chave) & E("nProt", n.NProt) & E("dhRecbto", n.DhRecbto) & E("digVal", n.DigVal) &
                      E("tpAmb", n.TpAmb) & E("dest", n.Dest) & E("cancelada", If(n.Cancelled, "1", "0")) & "</nota>")
        Next
        For Each r In Receipts
            sb.Append("<recibo>" & E("nRec", r.Key) & E("cUF", r.Value.CUF) & E("tpAmb", r.Value.TpAmb) &
                      E("dhRecbto", r.Value.DhRecbto) & String.Concat(r.Value.Prots.Select(Function(p) E("prot", p))) & "</recibo>")
        Next
        For Each ev In Events
            sb.Append(E("evento", ev))
        Next
        For Each v In Voided
            sb.Append(E("inutilizada", String.Join("|", v)))
        Next
        File.WriteAllText(Records, sb.Append("</sefaz>").ToString(), New UTF8Encoding(False))
        Return reply
    End Function

    Sub LoadRecords()
        If Not File.Exists(Records) Then Return
        Dim doc As New XmlDocument
        doc.Load(Records)
        For Each el In Kids(doc.DocumentElement, "nota")
            Dim n As New Note With {.Chave = T(el, "chave"), .NProt = T(el, "nProt"), .DhRecbto = T(el, "dhRecbto"),
                                    .DigVal = T(el, "digVal"), .TpAmb = T(el, "tpAmb"), .Dest = T(el, "dest"),
                                    .Cancelled = T(el, "cancelada") = "1"}
            Notes(n.Chave) = n
            Numbers(NumberOf(n.Chave)) = n.Chave
        Next
        For Each el In Kids(doc.DocumentElement, "recibo")
            Dim r As New Receipt With {.CUF = T(el, "cUF"), .TpAmb = T(el, "tpAmb"), .DhRecbto = T(el, "dhRecbto")}
            r.Prots.AddRange(Kids(el, "prot").Select(Function(p) p.InnerText))
            Receipts(T(el, "nRec")) = r
        Next
        For Each el In Kids(doc.DocumentElement, "evento")
            Events.Add(el.InnerText)
        Next
        For Each el In Kids(doc.DocumentElement, "inutilizada")
            Voided.Add(el.InnerText.Split("|"c))
        Next
    End Sub

    ' ---------------------------------------------------------------- checks

    ''' <summary>
    ''' Verifies the enveloped signature that is a child of container and signs element signed (its
    ''' Reference must be "#" + signed's Id). Returns the reference's DigestValue, or Nothing when invalid.
    ''' </summary>
    Function CheckSigned(container As XmlElement, signed As XmlElement) As String
        If signed Is Nothing OrElse signed.GetAttribute("Id") = "" Then Return Nothing
        Dim sigEl = container.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.LocalName = "Signature" AndAlso e.NamespaceURI = DSIG)
        If sigEl Is Nothing Then Return Nothing
        Try
            Dim sx As New SignedXml(container)
            sx.LoadXml(sigEl)
            If sx.SignedInfo.References.Count <> 1 Then Return Nothing
            Dim ref = CType(sx.SignedInfo.References(0), Reference)
            If ref.Uri <> "#" & signed.GetAttribute("Id") Then Return Nothing
            Dim certs = sigEl.GetElementsByTagName("X509Certificate", DSIG)
            If certs.Count = 0 Then Return Nothing
            Dim cert As New X509Certificate2(Convert.FromBase64String(certs(0).InnerText.Trim()))
            ' Passing True as the second argument verifies only the signature against the
            ' certificate embedded in the message. The certificate's validity period, chain and
            ' revocation are not checked, whereas SEFAZ rejects a certificate that is expired,
            ' revoked or not issued under ICP-Brasil.
            If Not sx.CheckSignature(cert, True) Then Return Nothing
            Return Convert.ToBase64String(ref.DigestValue)
        Catch ex As Exception
            Console.Error.WriteLine("signature check failed: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>Nothing when infNFe's Id is "NFe" + the key built from its fields with a right check digit.</summary>
    Function KeyProblem(inf As XmlElement) As String()
        Dim id = inf.GetAttribute("Id")
        If Not Regex.IsMatch(id, "^NFe\d{44}$") Then
            Return {"502", "Rejeição: Erro na Chave de Acesso - Campo Id não corresponde à concatenação dos campos correspondentes"}
        End If
        Dim ch = id.Substring(3)
        If DV(Left(ch, 43)) <> AscW(ch(43)) - 48 Then
            Return {"253", "Rejeição: Digito Verificador da chave de acesso composta inválida"}
        End If
        Dim built = ""
        Try
            Dim ide = Kid(inf, "ide"), emit = Kid(inf, "emit")
            Dim dh = T(ide, "dhEmi")
            built = T(ide, "cUF") & dh.Substring(2, 2) & dh.Substring(5, 2) & (T(emit, "CNPJ") & T(emit, "CPF")).PadLeft(14, "0"c) &
                    T(ide, "mod") & T(ide, "serie").PadLeft(3, "0"c) & T(ide, "nNF").PadLeft(9, "0"c) & T(ide, "tpEmis") &
                    T(ide, "cNF").PadLeft(8, "0"c) & T(ide, "cDV")
        Catch
        End Try
        If built <> ch Then
            Return {"502", "Rejeição: Erro na Chave de Acesso - Campo Id não corresponde à concatenação dos campos correspondentes"}
        End If
        Return Nothing
    End Function

    ''' <summary>The key of Numbers for an access key: cUF, CNPJ, model, series and number.</summary>
    Function NumberOf(ch As String) As String
        Return ch.Substring(0, 2) & ch.Substring(6, 28)
    End Function

    ''' <summary>Modulus 11 check digit, weights 2..9 from the right; remainders 0 and 1 give 0.</summary>
    Function DV(digits As String) As Integer
        Dim sum = 0, w = 2
        For i = digits.Length - 1 To 0 Step -1
            sum += (AscW(digits(i)) - 48) * w
            w = If(w = 9, 2, w + 1)
        Next
        Dim r = sum Mod 11
        Return If(r < 2, 0, 11 - r)
    End Function

    ''' <summary>True when a voided range of this issuer/model/series shares a number with ini..fin.</summary>
    Function VoidedOverlap(cUF As String, cnpj As String, modelo As String, serie As String, ini As Long, fin As Long) As Boolean
        Return Voided.Any(Function(v) v(0) = cUF AndAlso v(1) = cnpj.PadLeft(14, "0"c) AndAlso v(2) = modelo AndAlso
                              v(3) = CStr(Val(serie)) AndAlso ini <= CLng(v(5)) AndAlso fin >= CLng(v(4)))
    End Function

    ' ---------------------------------------------------------------- replies

    Function NoteProt(n As Note) As String
        Return Prot(n.TpAmb, n.Chave, n.DhRecbto, n.NProt, n.DigVal, "100", "Autorizado o uso da NF-e")
    End Function

    Function Prot(tpAmb As String, ch As String, dh As String, nProt As String, digVal As String, cStat As String, xMotivo As String) As String
        Return "<protNFe versao=""4.00""><infProt" & If(nProt <> "", " Id=""ID" & nProt & """", "") & ">" & E("tpAmb", tpAmb) &
               E("verAplic", VER_APLIC) & E("chNFe", ch) & E("dhRecbto", dh) & If(nProt <> "", E("nProt", nProt), "") &
               If(digVal <> "", E("digVal", digVal), "") & E("cStat", cStat) & E("xMotivo", xMotivo) & "</infProt></protNFe>"
    End Function

    ''' <summary>15-digit protocol: tpAmb, cUF, two-digit year, 10-digit sequence.</summary>
    Function NewProt(tpAmb As String, cUF As String) As String
        Return Right("1" & tpAmb, 1) & Right("00" & cUF, 2) & DateTime.Now.ToString("yy") & NextSeq().ToString("D10")
    End Function

    Function NextSeq() As Long
        Seq += 1
        Return Seq
    End Function

    Function Zip(xml As String) As String
        Using ms As New MemoryStream()
            Using gz As New GZipStream(ms, CompressionMode.Compress, True)
                Dim bytes = New UTF8Encoding(False).GetBytes(xml)
                gz.Write(bytes, 0, bytes.Length)
            End Using
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    ' ---------------------------------------------------------------- XML helpers

    Function NowStamp() As String
        Return DateTime.Now.ToString("yyyy-MM-dd'T'HH:mm:sszzz", CultureInfo.InvariantCulture)
    End Function

    Function Ver(m As XmlElement, fallback As String) As String
        Dim v = m.GetAttribute("versao")
        Return If(v = "", fallback, v)
    End Function

    Function Amb(m As XmlElement) As String
        Dim v = T(m, "tpAmb")
        Return If(v = "", "2", v)
    End Function

    Function X(s As String) As String
        Return System.Security.SecurityElement.Escape(If(s, ""))
    End Function

    Function E(name As String, value As String) As String
        Return "<" & name & ">" & X(value) & "</" & name & ">"
    End Function

    Function FirstElement(parent As XmlNode) As XmlElement
        Return parent.ChildNodes.OfType(Of XmlElement)().FirstOrDefault()
    End Function

    Function Kid(parent As XmlNode, name As String) As XmlElement
        If parent Is Nothing Then Return Nothing
        Return parent.ChildNodes.OfType(Of XmlElement)().FirstOrDefault(Function(e) e.LocalName = name)
    End Function

    Function Kids(parent As XmlNode, name As String) As List(Of XmlElement)
        Return parent.ChildNodes.OfType(Of XmlElement)().Where(Function(e) e.LocalName = name).ToList()
    End Function

    ''' <summary>First descendant element with this local name, any namespace.</summary>
    Function Find(node As XmlNode, name As String) As XmlElement
        Dim el = TryCast(node, XmlElement)
        If el Is Nothing Then Return Nothing
        For Each n As XmlNode In el.GetElementsByTagName("*")
            If n.LocalName = name Then Return CType(n, XmlElement)
        Next
        Return Nothing
    End Function

    Function T(node As XmlNode, name As String) As String
        Dim el = Find(node, name)
        Return If(el Is Nothing, "", el.InnerText.Trim())
    End Function
End Module
