' Builds, signs and transmits NF-e events (the recipient's confirmation, unawareness or
' non-execution of an operation, and correction letters), computes the check digit of an access
' key, and writes files that pair a sent document with its authority reply. Each sender composes
' or reads the event XML, has it signed on disk, reloads the signed file and sends it through the
' form's web-service objects. It then reads the first cStat, the cStat inside infEvento and
' xMotivo from the reply to decide what to record in the database. The senders share form-level
' state: TipoDoAmbiente, CGC, CodigoDoEstado, ocertificadoGlobal and ws. They also rely on folders
' under the application startup path.
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.Security.Permissions
Imports System.Xml.Xsl


Partial Public Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends one recipient event for the NF-e with key chave and records the outcome on the
    ''' downloadnfe row iddownloadnfe. It returns True only when the event is linked (cStat 135) or
    ''' already registered (573). Every failure path sets situacao='N' with a motive and returns
    ''' False.
    ''' </summary>
    Private Function confirmacaoDaOperacao(chave As String, iddownloadnfe As Integer, Optional tipoOperacao As Integer = 1, Optional justificativa As String = "") As Boolean
        Dim cmdSequencia As New SqlClient.SqlCommand
        Dim rsRetorno As SqlClient.SqlDataReader
        Dim strXml As String = ""
        Dim docXmlEnvioEvento As XmlDocument = New XmlDocument
        Dim docXmlRetornoEvento As XmlDocument = New XmlDocument
        Dim IdLote As String = ""
        Dim id As String = ""
        Dim descEvento As String = ""
        Dim xJust As String = ""
        ' A tipoOperacao outside 1 to 3 keeps this default code but leaves descEvento empty.
        Dim tpEvento As String = "210200"

        Select Case tipoOperacao
            Case 1
                tpEvento = "210200"
                descEvento = "Confirmacao da Operacao"
            Case 2
                tpEvento = "210220"
                descEvento = "Desconhecimento da Operacao"
            Case 3
                tpEvento = "210240"
                descEvento = "Operacao nao Realizada"
                ' Only the non-execution event carries a justification, and it is this fixed text;
                ' it is appended only when tipoOperacao is 3.
                xJust = "<xJust>operação não realizada pela empresa destinatária.</xJust>"
        End Select

        Try
            cmdSequencia.Connection = New SqlClient.SqlConnection(Module1.getStrCNX)
            cmdSequencia.Connection.Open()
            ' Each call inserts a sequence row, and the new identity value becomes the batch
            ' number, so every send gets a distinct idLote.
            cmdSequencia.CommandText = "insert into SeqEventoNFE (chave, operacao) values (@chave, 'Download Nfe'); select SCOPE_IDENTITY(); "
            cmdSequencia.Parameters.AddWithValue("@chave", chave)
            rsRetorno = cmdSequencia.ExecuteReader
            If rsRetorno.HasRows Then
                rsRetorno.Read()
                ' Left-pads the identity to 15 characters, e.g. identity 42 becomes
                ' "000000000000042".
                IdLote = Strings.Right(New String("0"c, 15) & rsRetorno.Item(0).ToString, 15)
                rsRetorno.Close()
            End If
            ' The event Id joins "ID", the six-digit event code, the key and sequence "01"; a
            ' 44-character key gives a 54-character Id, which matches nSeqEvento 1 written below.
            id = "ID" & tpEvento & chave & "01"
            strXml = "<envEvento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">" & _
                     " <idLote>" & IdLote & "</idLote>" & _
                     "<evento versao=""1.00"">" & _
                     "<infEvento Id=""" & id & """>" & _
                     "<cOrgao>91</cOrgao>" & _
                     "<tpAmb>" & TipoDoAmbiente & "</tpAmb>" & _
                     "<CNPJ>" & CGC & "</CNPJ>" & _
                     "<chNFe>" & chave & "</chNFe>" & _
                     "<dhEvento>" & Format(Now, "yyyy-MM-ddTHH:mm:sszzz") & "</dhEvento>" & _
                     "<tpEvento>" & tpEvento & "</tpEvento>" & _
                     "<nSeqEvento>1</nSeqEvento>" & _
                     "<verEvento>1.00</verEvento>" & _
                     "<detEvento versao=""1.00"">" & _
                     "<descEvento>" & descEvento & "</descEvento>"
            If tipoOperacao = 3 Then
                strXml &= xJust
            End If
            strXml &= "</detEvento>" & _
                "</infEvento>" & _
                "</evento>" & _
                "</envEvento>"
            ' Parsing here turns an ill-formed string into an exception handled by the Catch
            ' below, before anything is written to disk.
            docXmlEnvioEvento.LoadXml(strXml)
            docXmlEnvioEvento.Save(Application.StartupPath.ToUpper & "\nfe\entrada\eventos\conf-" & chave & ".xml")
            ' The signature is written into the file on disk, so the order save, sign, reload
            ' matters. Sending docXmlEnvioEvento without the reload would send the unsigned
            ' document.
            If AssinarEventos(Application.StartupPath.ToUpper & "\nfe\entrada\eventos\conf-" & chave & ".xml", False) Then
                docXmlEnvioEvento.Load(Application.StartupPath.ToUpper & "\nfe\entrada\eventos\conf-" & chave & ".xml")
                ' Value 1 selects the production proxy classes; any other value goes to the
                ' homologation service.
                If TipoDoAmbiente = 1 Then 'PRODUCAO
                    Dim RecepcaoEvento As New NfeEventoAN.RecepcaoEvento
                    Dim nfeCabecMsg = New NfeEventoAN.nfeCabecMsg
                    nfeCabecMsg.versaoDados = "1.00" 'numero da versao
                    nfeCabecMsg.cUF = CodigoDoEstado 'Código da UF do Web Service, onde será enviado as informações.
                    RecepcaoEvento.nfeCabecMsgValue = nfeCabecMsg
                    RecepcaoEvento.ClientCertificates.Add(ocertificadoGlobal)
                    docXmlRetornoEvento.LoadXml(ws.nfeRecepcaoEventoNF(docXmlEnvioEvento).OuterXml)
                Else 'HOMOLOGACAO
                    Dim RecepcaoEvento As New homNfeEventoAN.RecepcaoEvento
                    Dim nfeCabecMsg = New homNfeEventoAN.nfeCabecMsg
                    nfeCabecMsg.versaoDados = "1.00" 'numero da versao
                    nfeCabecMsg.cUF = CodigoDoEstado 'Código da UF do Web Service, onde será enviado as informações.
                    RecepcaoEvento.nfeCabecMsgValue = nfeCabecMsg
                    RecepcaoEvento.ClientCertificates.Add(ocertificadoGlobal)
                    docXmlRetornoEvento.LoadXml(RecepcaoEvento.nfeRecepcaoEvento(docXmlEnvioEvento).OuterXml)
                End If
                docXmlRetornoEvento.Save(Application.StartupPath.ToUpper & "\nfe\entrada\eventos\ret-conf-" & chave & ".xml")
                ' The first cStat in the reply belongs to the batch; 128 means the batch was
                ' processed, and only then is the per-event status inside infEvento examined.
                If docXmlRetornoEvento.GetElementsByTagName("cStat").Item(0).InnerText = "128" Then
                    ' Both 135 and 136 carry a protocol number, so nProt is stored before the two
                    ' codes are told apart.
                    If docXmlRetornoEvento.GetElementsByTagName("infEvento").Count > 0 AndAlso (docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("cStat").InnerText = "135" Or docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("cStat").InnerText = "136") Then 'Operacao foi confirmada pelo destinaratio
                        Dim cStatEvento As Integer = docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("cStat").InnerText
                        cmdSequencia.Parameters.Clear()
                        cmdSequencia.CommandText = "update downloadnfe set protEventConfirmacao=@protocolo where iddownloadnfe= " & iddownloadnfe
                        cmdSequencia.Parameters.AddWithValue("@protocolo", docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("nProt").InnerText)
                        cmdSequencia.ExecuteNonQuery()
                        ' Only 135 counts as success; 136 keeps the stored protocol but still
                        ' marks the row 'N' with the returned reason.
                        If cStatEvento = 135 Then
                            NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Confirmação da operação", docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("xMotivo").InnerText, Windows.Forms.ToolTipIcon.Info)
                            Return True
                        Else
                            MsgBox("Erro ao executar o evento de confirmação da operação. Detalhes: " & docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("xMotivo").InnerText)
                            cmdSequencia.Parameters.Clear()
                            cmdSequencia.CommandText = "update downloadnfe set situacao='N', motivo=@motivo where iddownloadnfe= " & iddownloadnfe
                            cmdSequencia.Parameters.AddWithValue("@motivo", docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("xMotivo").InnerText)
                            cmdSequencia.ExecuteNonQuery()
                            Return False
                        End If
                    ElseIf (docXmlRetornoEvento.GetElementsByTagName("infEvento").Count > 0 AndAlso docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("cStat").InnerText = "573") Then 'duplicidade
                        Return True
                    Else
                        MsgBox("Erro ao executar o evento de confirmação da operação. Detalhes: " & docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("xMotivo").InnerText)
                        cmdSequencia.Parameters.Clear()
                        cmdSequencia.CommandText = "update downloadnfe set situacao='N', motivo=@motivo where iddownloadnfe= " & iddownloadnfe
                        cmdSequencia.Parameters.AddWithValue("@motivo", docXmlRetornoEvento.GetElementsByTagName("infEvento").Item(0).Item("xMotivo").InnerText)
                        cmdSequencia.ExecuteNonQuery()
                        Return False
                    End If
                Else
                    ' When the batch itself is rejected there is no infEvento to read, so the
                    ' first xMotivo in the reply is shown and stored.
                    MsgBox("Erro ao executar o evento de confirmação da operação. Detalhes: " & docXmlRetornoEvento.GetElementsByTagName("xMotivo").Item(0).InnerText)
                    cmdSequencia.Parameters.Clear()
                    cmdSequencia.CommandText = "update downloadnfe set situacao='N', motivo=@motivo where iddownloadnfe= " & iddownloadnfe
                    cmdSequencia.Parameters.AddWithValue("@motivo", docXmlRetornoEvento.GetElementsByTagName("xMotivo").Item(0).InnerText)
                    cmdSequencia.ExecuteNonQuery()
                    Return False
                End If
            Else
                MsgBox("Erro ao assinar o xml do evento confirmação de operação.")
                ' A signing failure stores a fixed motive in the SQL text itself, so no parameter
                ' is added.
                cmdSequencia.CommandText = "update downloadnfe set situacao='N', motivo='Erro ao assinar xml do evento confirmação de operação' where iddownloadnfe =  " & iddownloadnfe
                cmdSequencia.ExecuteNonQuery()
                Return False
            End If
        Catch ex As Exception
            ' Any exception from the database, file or web-service steps ends here, and its
            ' message becomes the stored motive.
            MsgBox("Erro ao realizar confirmação da operação. Detalhes: " & ex.Message)
            cmdSequencia.Parameters.Clear()
            cmdSequencia.CommandText = "update downloadnfe set situacao='N', motivo=@motivo where iddownloadnfe= " & iddownloadnfe
            cmdSequencia.Parameters.AddWithValue("@motivo", ex.Message)
            cmdSequencia.ExecuteNonQuery()
            Return False
        Finally
            ' Runs on every return path, including the early returns inside the Try, so the
            ' connection opened at the start is always closed.
            cmdSequencia.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Makes sure the barcode images for notes with an additional barcode exist under
    ''' NFE\DANF\CODIGOBARRA, then calls VerificaSistemaDanf once. A failure on one note resets that
    ''' note's flags and stores the error text, and the loop continues with the next note.
    ''' </summary>
    Public Function gerarChaveAuxiliar() As Boolean
        Dim rs_notafiscal As New DataSet
        Try
            ' Selects notes still marked pdf_fsda='N' that have a non-empty additional barcode;
            ' columns 0 to 3 are barcode, file name, key and note id.
            Banco("select codigobarraadicional, nomearquivo, chave, idnota from NOTAFISCAL where pdf_fsda='N' and codigobarraadicional<>''", rs_notafiscal)
            If rs_notafiscal.Tables(0).Rows.Count > 0 Then
                For iRemessa As Integer = 0 To rs_notafiscal.Tables(0).Rows.Count - 1 'controle do for
                    Try
                        ' Images are generated only when the JPG is missing, so a repeated run
                        ' does no work for notes already done.
                        If Not File.Exists(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\AUX" & rs_notafiscal.Tables(0).Rows(iRemessa).Item(0).ToString.Trim & ".JPG") Then GERACODIGODEBARRASAUXILIAR(rs_notafiscal.Tables(0).Rows(iRemessa).Item(0).ToString.Trim)
                        ' The name is uppercased before the replacement because Replace compares
                        ' case-sensitively by default; "nota.xml" becomes "NOTA.JPG" instead of
                        ' staying unchanged.
                        If Not File.Exists(Application.StartupPath.ToUpper & "\NFE\DANF\CODIGOBARRA\" & Replace(rs_notafiscal.Tables(0).Rows(iRemessa).Item(1).ToString.Trim.ToUpper, ".XML", ".JPG")) Then GERACODIGODEBARRASCHAVEAUXILIAR(rs_notafiscal.Tables(0).Rows(iRemessa).Item(1).ToString.Trim, rs_notafiscal.Tables(0).Rows(iRemessa).Item(2).ToString.Trim)
                    Catch ex As Exception
                        ' Single quotes are stripped from the message because it is placed inside
                        ' a quoted SQL literal; clearing codigobarraadicional removes the note
                        ' from the next selection.
                        abreConexao_executa("update notafiscal set pdf_fsda='', codigobarraadicional='', informacoes='Erro ao gerar codigo de barras chave auxiliar. Detalhes: " & ex.Message.Replace("'", "") & "' where idnota= " & rs_notafiscal.Tables(0).Rows(iRemessa).Item(3).ToString.Trim)
                    End Try
                Next iRemessa
                ' Runs only when at least one note was selected, after all of them were handled.
                VerificaSistemaDanf()
            End If
        Catch ex As Exception
            MsgBox("Erro na função ChaveAuxicliar. Detalhes: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sends the pending correction letter with the lowest sequence (situacao 'X') and stores its
    ''' outcome in situacao. On a linked event, the protocol is saved and a protocol file is
    ''' written. Otherwise, the reason truncated to 100 characters becomes the situacao text.
    ''' </summary>
    Private Function TransmitirCartaEnvio() As Boolean
        Dim rs As New DataSet
        Dim docxml As New XmlDocument
        Dim arquivo_nfe As String
        Dim nomeEnvio As String
        Dim idcarta As Integer
        Try
            ' Ordering by sequencia and then reading only row 0 means each call handles a single
            ' letter; further pending letters wait for later calls.
            Banco("select b.idnota, a.sequencia, A.NOMEARQUIVO, a.idcarta from NOTAFISCALCARTACORRECAO a, notafiscal b where a.situacao='X' and a.chavedeacesso=b.chave order by a.sequencia", rs)
            If rs.Tables(0).Rows.Count > 0 Then
                nomeEnvio = rs.Tables(0).Rows(0).Item(2).ToString.Trim
                arquivo_nfe = Application.StartupPath.ToUpper & "\NFE\CARTA\" & nomeEnvio
                idcarta = rs.Tables(0).Rows(0).Item(3)
                If File.Exists(arquivo_nfe) Then
                    ' The letter is signed in its file on disk, so the document is loaded only
                    ' after signing succeeds.
                    If AssinarEventocarta(arquivo_nfe) Then
                        docxml.Load(arquivo_nfe)
                        ' The environment is set on the shared service object before each send so
                        ' it matches the current TipoDoAmbiente.
                        ws.ambiente = TipoDoAmbiente
                        docxml = ws.RecepcaoEvento(docxml)
                        ' The letter is already sent: a reply that cannot be saved is still read.
                        SalvarRetorno(docxml, Function() Application.StartupPath.ToUpper & "\NFE\CARTA\RETORNO\RET-CARTA-" & nomeEnvio)
                        ' The letter is moved to 'Aguardando' before the reply is examined; an
                        ' exception in the later steps is caught and overwrites this with the
                        ' error text.
                        If abreConexao_executa("update NOTAFISCALCARTACORRECAO set SITUACAO='Aguardando'  where idcarta=" & idcarta) Then
                            If docxml.GetElementsByTagName("cStat").Item(0).InnerText = "128" Then 'Lote Processado
                                If docxml.GetElementsByTagName("infEvento").Count > 0 AndAlso docxml.GetElementsByTagName("infEvento").Item(0).Item("cStat").InnerText = "135" Then 'Evento Vinculado
                                    ' Writes the PROT- file from the letter and the reply; its
                                    ' Boolean result is not used here, so the protocol is still
                                    ' stored when that file cannot be written.
                                    GERAXMLCARTACOMPROTOCOLO(nomeEnvio, docxml.OuterXml)
                                    Dim nprotocolo As String = docxml.GetElementsByTagName("nProt").Item(0).InnerText
                                    ' Single quotes in the protocol are doubled because it is
                                    ' concatenated into the SQL literal; emailenviado='N' marks
                                    ' the letter for a later e-mail.
                                    If abreConexao_executa("update NOTAFISCALCARTACORRECAO set situacao='Enviada', protocolo='" & nprotocolo.Replace("'", "''") & "',emailenviado='N'  where idcarta=" & idcarta) Then
                                        Dim motivo1 As String = docxml.GetElementsByTagName("xMotivo").Item(0).InnerText
                                        NotifyIcon1.ShowBalloonTip(1000, "Carta de correção ", motivo1, Windows.Forms.ToolTipIcon.Info)
                                        VerificaSistemaDanf()
                                        Return True
                                    Else
                                        MsgBox("Carta Correção enviada, porém ocorreu um erro ao gravar o protocolo.", MsgBoxStyle.Exclamation)
                                        Return True
                                    End If
                                Else
                                    ' An event rejection inside a processed batch takes its reason
                                    ' from infEvento rather than from the batch-level xMotivo.
                                    Dim motivo1 As String = docxml.GetElementsByTagName("infEvento").Item(0).Item("xMotivo").InnerText
                                    NotifyIcon1.ShowBalloonTip(1000, "Carta de correção: NÃO ENVIADA ", motivo1, Windows.Forms.ToolTipIcon.Error)
                                    If abreConexao_executa("update NOTAFISCALCARTACORRECAO set situacao='" & Mid(motivo1, 1, 100).Replace("'", "''") & "' where idcarta=" & idcarta) = False Then
                                        MsgBox("Erro ao atualizar registro Carta Correção", MsgBoxStyle.Exclamation)
                                    End If
                                    Return False
                                End If
                            Else
                                ' A batch-level rejection has no per-event status, so the first
                                ' xMotivo in the reply is used.
                                Dim motivo1 As String = docxml.GetElementsByTagName("xMotivo").Item(0).InnerText
                                NotifyIcon1.ShowBalloonTip(1000, "Carta de correção: NÃO ENVIADA ", motivo1, Windows.Forms.ToolTipIcon.Error)
                                If abreConexao_executa("update NOTAFISCALCARTACORRECAO set situacao='" & Mid(motivo1, 1, 100).Replace("'", "''") & "' where idcarta=" & idcarta) = False Then
                                    MsgBox("Erro ao atualizar registro Carta Correção")
                                End If
                                Return False
                            End If
                        Else
                            MsgBox("Não foi possivel atualizar registro")
                            Return False
                        End If
                    Else
                        MsgBox("Não foi possivel assinar a carta de envio")
                        If abreConexao_executa("update NOTAFISCALCARTACORRECAO set situacao='Não foi possivel assinar a carta de envio' where idcarta=" & idcarta) = False Then
                            MsgBox("Erro ao atualizar registro Carta Correção")
                        End If
                        Return False
                    End If
                Else
                    MsgBox("Arquivo não encontrado." & vbNewLine & "Arquivo: " & arquivo_nfe)
                    ' The missing-file message is cut to 100 characters before quotes are doubled,
                    ' to fit the situacao text.
                    If abreConexao_executa("update NOTAFISCALCARTACORRECAO set situacao='" & Mid("Arquivo não encontrado. Arquivo: " & arquivo_nfe, 1, 100).Replace("'", "''") & "' where idcarta=" & idcarta) = False Then
                        MsgBox("Erro ao atualizar registro Carta Correção")
                    End If
                    Return False
                End If
            End If
        Catch ex As Exception
            MsgBox("Erro ao enviar Carta Envio. Detalhes: " & ex.Message)
            ' idcarta is still 0 when the exception occurs before the first row was read.
            If abreConexao_executa("update NOTAFISCALCARTACORRECAO set situacao='" & Mid(ex.Message, 1, 100).Replace("'", "''") & "' where idcarta=" & idcarta) = False Then
                MsgBox("Erro ao atualizar registro Carta Correção")
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an NF-e access key from the form's state code and CGC plus the given series, number
    ''' and random code, and appends its modulo-11 check digit. The result goes in a 2x2 array:
    ''' (0,0) holds the full key, (0,1) holds the digit, and the row 1 cells are left as Nothing.
    ''' </summary>
    Public Function geraChaveDV(ByVal cnfRandom As String, ByVal numnfe As Integer, ByVal numserie As String, Optional ByVal data As String = "") As String(,)
        Dim chavecompleta As String
        Dim strdata As String
        Dim resultado(1, 1) As String
        ' An empty or blank date uses the current month; a non-empty value that is not a date
        ' throws instead of falling back.
        If data.Trim.Length > 0 Then
            If IsDate(data) Then
                strdata = Format(CDate(data), "yyMM")
            Else
                Throw New Exception("Parametro data inválido")
            End If
        Else
            strdata = Format(Date.Now, "yyMM")
        End If
        ' COLOCAZERO pads each part to its fixed width (14 for CGC, 3 for series, 9 for the
        ' number); "55" and "1" are fixed segments between them.
        chavecompleta = CodigoDoEstado & strdata & COLOCAZERO(CGC, 14) & "55" & COLOCAZERO(numserie, 3) & COLOCAZERO(CStr(numnfe), 9) & "1" & cnfRandom

        ' Permite gerar o Digito Verificador do Codigo de Barras
        Dim IntMultiplicador As Integer = 4, intTotal As Integer, intContador As Integer
        ' The weights run 4,3,2 and then cycle 9 down to 2, so across the first 43 digits the
        ' rightmost digit gets weight 2. Every one of these characters must be a digit, or CInt
        ' throws.
        For intContador = 1 To 43
            If IntMultiplicador = 1 Then
                IntMultiplicador = 9
            End If

            intTotal = intTotal + (CInt(Mid(chavecompleta, intContador, 1)) * IntMultiplicador)

            IntMultiplicador = IntMultiplicador - 1
        Next

        ' A remainder of 0 or 1 gives digit 0; otherwise the digit is 11 minus the remainder, e.g.
        ' a total of 105 leaves 6, so the digit is 5.
        If ((intTotal Mod 11) = 0 Or (intTotal Mod 11) = 1) Then
            intTotal = 0
        Else
            intTotal = 11 - (intTotal Mod 11)
        End If

        chavecompleta = chavecompleta & intTotal

        resultado(0, 0) = chavecompleta
        resultado(0, 1) = CStr(intTotal)
        Return resultado
    End Function

    ''' <summary>
    ''' Writes PROT-&lt;name&gt; in NFE\INUTILIZACAO: the original request file wrapped in
    ''' procInutNFe with the reply's infInut. It returns False, with a message, when the tag or the
    ''' source file is missing or when anything throws.
    ''' </summary>
    Private Function GERAXMLINUTILIZACOMPROTOCOLO(ByVal NomedoArquivoxml As String, ByVal XmlRetorno As String) As Boolean
        Try
            Dim docXmlinutilizacao As New XmlDocument : docXmlinutilizacao.LoadXml(XmlRetorno)
            If docXmlinutilizacao.GetElementsByTagName("infInut").Count > 0 Then
                ' Only the first infInut element of the reply is kept; the rest of the reply is
                ' dropped.
                XmlRetorno = docXmlinutilizacao.GetElementsByTagName("infInut").Item(0).OuterXml
                If File.Exists(Application.StartupPath.ToUpper & "\NFE\INUTILIZACAO\" & NomedoArquivoxml) Then
                    Dim st As StreamReader
                    st = File.OpenText(Application.StartupPath.ToUpper & "\NFE\INUTILIZACAO\" & NomedoArquivoxml)
                    Dim xml As String = st.ReadToEnd
                    st.Close()
                    Dim sfile As New FileStream(Application.StartupPath.ToUpper & "\NFE\INUTILIZACAO\PROT-" & NomedoArquivoxml, FileMode.Create, FileAccess.Write)
                    Dim sw As New StreamWriter(sfile)
                    ' The request file text is inserted as read, and FileMode.Create overwrites an
                    ' earlier PROT- file with the same name.
                    sw.Write("<procInutNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & xml & "<retInutNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XmlRetorno & "</retInutNFe></procInutNFe>")
                    sw.Close()
                    Return True
                Else
                    MsgBox("Arquivo: " & Application.StartupPath.ToUpper & "\NFE\INUTILIZACAO\" & NomedoArquivoxml & " não encontrado")
                    Return False
                End If
            Else
                MsgBox("xml inconsistente. Detalhes: TAG infInut não encontrada")
                Return False
            End If
        Catch ex As Exception
            MsgBox("Erro na funçâo GeraXmlInutilizacaoComProtocolo. Detalhes: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes PROT-&lt;name&gt; in NFE\CANCELAMENTO by the same steps as the disabling variant,
    ''' using the reply's first infCanc inside retCancNFe and procCancNFe.
    ''' </summary>
    Private Function GERAXMLCANCELACOMPROTOCOLO(ByVal NomedoArquivoxml As String, ByVal XmlRetorno As String) As Boolean
        Try
            Dim docXmlcancela As New XmlDocument : docXmlcancela.LoadXml(XmlRetorno)
            If docXmlcancela.GetElementsByTagName("infCanc").Count > 0 Then
                XmlRetorno = docXmlcancela.GetElementsByTagName("infCanc").Item(0).OuterXml
                If File.Exists(Application.StartupPath.ToUpper & "\NFE\CANCELAMENTO\" & NomedoArquivoxml) Then
                    Dim st As StreamReader
                    st = File.OpenText(Application.StartupPath.ToUpper & "\NFE\CANCELAMENTO\" & NomedoArquivoxml)
                    Dim xml As String = st.ReadToEnd
                    st.Close()
                    Dim sfile As New FileStream(Application.StartupPath.ToUpper & "\NFE\CANCELAMENTO\PROT-" & NomedoArquivoxml, FileMode.Create, FileAccess.Write)
                    Dim sw As New StreamWriter(sfile)
                    ' The request text and the extracted infCanc are joined as strings, so the
                    ' output is only as well-formed as the request file is.
                    sw.Write("<procCancNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & xml & "<retCancNFe versao=""2.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XmlRetorno & "</retCancNFe></procCancNFe>")
                    sw.Close()
                    Return True
                Else
                    MsgBox("Arquivo: " & Application.StartupPath.ToUpper & "\NFE\CANCELAMENTO\" & NomedoArquivoxml & " não encontrado")
                    Return False
                End If
            Else
                MsgBox("xml inconsistente. Detalhes: TAF infCanc não encontrada")
                Return False
            End If
        Catch ex As Exception
            MsgBox("Erro na função GeraXmlCancelaComProtocolo. Detalhes: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends a procEventoNFe, made of the first evento element of xmlcancel and the raw reply, to
    ''' xmlcancel and stores the combined text in notafiscal.XMLCancelamento for idnota. An empty
    ''' xmlcancel returns False.
    ''' </summary>
    Private Function GeraXMLCancelamentoEventoProtocolo(ByVal xmlcancel As String, ByVal XmlRetorno As String, ByVal idnota As String) As Boolean
        Try
            Dim xmldocument As New XmlDocument
            Dim ProtEventoNfe As String = ""
            If xmlcancel <> "" Then
                xmldocument.LoadXml(xmlcancel)
                ' XmlRetorno is inserted unparsed, so the reply text goes into the stored value
                ' exactly as received.
                ProtEventoNfe = "<procEventoNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.00"">" & xmldocument.GetElementsByTagName("evento").Item(0).OuterXml & XmlRetorno & "</procEventoNFe>"
                xmlcancel = xmlcancel & ProtEventoNfe
                ' Single quotes are doubled for the SQL literal; the method returns True whatever
                ' this update returns.
                abreConexao_executa("update notafiscal set XMLCancelamento = '" & xmlcancel.Replace("'", "''") & "' where idnota = " & idnota)
                Return True
            Else
                MsgBox("Não foi possivel protocolar o cancelamento!", MsgBoxStyle.Exclamation)
                Return False
            End If
        Catch ex As Exception
            MsgBox("Erro" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes PROT-&lt;name&gt; in NFE\CARTA from the correction letter file and the first
    ''' infEvento of the reply. TransmitirCartaEnvio calls it after a linked event (cStat 135).
    ''' </summary>
    Private Function GERAXMLCARTACOMPROTOCOLO(ByVal NomedoArquivoxml As String, ByVal XmlRetorno As String) As Boolean
        Try
            Dim docXmlcancela As New XmlDocument : docXmlcancela.LoadXml(XmlRetorno)
            If docXmlcancela.GetElementsByTagName("infEvento").Count > 0 Then
                XmlRetorno = docXmlcancela.GetElementsByTagName("infEvento").Item(0).OuterXml
                If File.Exists(Application.StartupPath.ToUpper & "\NFE\CARTA\" & NomedoArquivoxml) Then
                    Dim st As StreamReader
                    st = File.OpenText(Application.StartupPath.ToUpper & "\NFE\CARTA\" & NomedoArquivoxml)
                    Dim xml As String = st.ReadToEnd
                    st.Close()
                    Dim sfile As New FileStream(Application.StartupPath.ToUpper & "\NFE\CARTA\PROT-" & NomedoArquivoxml, FileMode.Create, FileAccess.Write)
                    Dim sw As New StreamWriter(sfile)
                    ' The letter file text and the reply's infEvento go into procEventoNFe and
                    ' retEvento with version 1.00, while the disabling and cancellation variants
                    ' use 2.00.
                    sw.Write("<procEventoNFe versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & xml & "<retEvento versao=""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" & XmlRetorno & "</retEvento></procEventoNFe>")
                    sw.Close()
                    Return True
                Else
                    MsgBox("Arquivo: " & Application.StartupPath.ToUpper & "\NFE\CARTA\" & NomedoArquivoxml & " não encontrado")
                    Return False
                End If
            Else
                MsgBox("xml inconsistente. Detalhes: TAG infEvento não encontrada")
                Return False
            End If
        Catch ex As Exception
            MsgBox("Erro na função GeraXmlCataComProtocolo. Detalhes: " & ex.Message)
            Return False
        End Try
    End Function
End Class
