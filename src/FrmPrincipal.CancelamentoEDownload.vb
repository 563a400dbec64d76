' Runs two background jobs of the main form against the database and the tax authority's web
' services: sending one pending NF-e cancellation, and downloading one incoming NF-e by its access
' key. Each job reads the first pending row, builds or signs the XML, calls the service and saves
' the reply under the startup path. It then writes the outcome back to that row. The saves expect
' the folder tree that CriarPastas creates. Each file name built from stored text goes through
' CaminhoDentroDaPasta, so no write lands outside its folder. Most failures are shown in a message
' box and end with an update that takes the row out of its pending query, so they do not reach the
' caller.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Path
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Partial Public Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Resolves nomeArquivo against pasta and throws unless the result stays inside pasta. For
    ''' example, with pasta "C:\APP\NFE\" and the name "..\x.xml", the full path is "C:\APP\x.xml".
    ''' That path does not start with "C:\APP\NFE\", so it throws. GetFullPath also throws on
    ''' characters that are not valid in a path.
    ''' </summary>
    Private Function CaminhoDentroDaPasta(pasta As String, nomeArquivo As String) As String
        ' The base is normalised to end in exactly one separator, so "C:\A" and "C:\A\" compare
        ' the same. The separator also stops a sibling folder such as "C:\AB\x" from passing the
        ' prefix test against "C:\A".
        Dim baseCompleta As String = IO.Path.GetFullPath(pasta).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Dim caminhoCompleto As String = IO.Path.GetFullPath(IO.Path.Combine(baseCompleta, nomeArquivo))
        ' The comparison ignores case because Windows paths are case-insensitive, and the callers
        ' pass upper-cased folders.
        If Not caminhoCompleto.StartsWith(baseCompleta, StringComparison.OrdinalIgnoreCase) Then
            Throw New IO.IOException("Nome de arquivo inválido: " & nomeArquivo)
        End If
        Return caminhoCompleto
    End Function

    ''' <summary>
    ''' Saves a reply of the authority's services. The request is already sent and acted on, so a
    ''' save that fails (a missing folder, or a name that CaminhoDentroDaPasta refuses: the path is
    ''' made in here) is only shown, and the caller still reads the reply.
    ''' </summary>
    Private Sub SalvarRetorno(retorno As XmlDocument, caminho As Func(Of String))
        Try
            ' caminho is invoked inside the Try, so a name refused by CaminhoDentroDaPasta ends
            ' here as a message like any other save error.
            retorno.Save(caminho())
        Catch ex As Exception
            MsgBox("Não foi possivel gravar o retorno do serviço. Detalhes: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the nfe folder tree under the startup path for the send, cancellation, correction,
    ''' print, incoming and voiding jobs. When nfe itself is missing, only that folder is made on
    ''' this call. The subfolders are made on a later call, once nfe exists.
    ''' </summary>
    Private Sub CriarPastas()
        Try
            ' The startup path is upper-cased here and by the callers that save files. This is
            ' harmless on Windows, where paths ignore case.
            If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe") = False Then
                IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe")
            Else
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\envio") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\envio")
                End If
                ' Parents are checked before their children in this list. CreateDirectory would
                ' also make any missing parent folders.
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\envio\assina") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\envio\assina")
                End If

                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\envio\protocolo") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\envio\protocolo")
                End If

                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\cancelamento") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\cancelamento")
                End If
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\cancelamento\retorno") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\cancelamento\retorno")
                End If
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\carta") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\carta")
                End If
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\carta\retorno") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\carta\retorno")
                End If
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\danf") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\danf")
                End If
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\danf\codigobarra") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\danf\codigobarra")
                End If

                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\entrada") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\entrada")
                End If

                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\entrada\eventos") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\entrada\eventos")
                End If

                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\entrada\downloadsnfe") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\entrada\downloadsnfe")
                End If
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\inutilizacao") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\inutilizacao")
                End If
                If IO.Directory.Exists(Application.StartupPath.ToUpper() + "\nfe\inutilizacao\retorno") = False Then
                    IO.Directory.CreateDirectory(Application.StartupPath.ToUpper() + "\nfe\inutilizacao\retorno")
                End If

            End If

        Catch ex As Exception
            MsgBox("Erro na função verifica_criaPastas. Detalhes: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the first pending cancellation, records the protocol and reverses the stock of the
    ''' linked purchase. A signing failure, a rejection or an uncaught error sets cancelado back to
    ''' 'N'; a reply that cannot be saved is still read.
    ''' </summary>
    Private Function cancelarNFE() As Boolean
        'Solicita o cancelamento da NFe para a SEFAZ'
        Dim ds As New DataSet
        Dim idnota As Integer
        Dim arquivo, XMLCancelamento As String
        Dim doc As New XmlDocument
        Dim docEvento, docProt As XmlDocument
        Dim motivo As String
        Dim idcompra As Integer
        Dim idestoquedia As Integer
        Try
            ' A row qualifies only when the note is authorised (SITUACAO 'S'), flagged for
            ' cancellation and not yet sent, with a null cancelamentoenviado counting as not sent.
            ' Rows without a file name are skipped because the reply file is named after it. Only
            ' the first row is handled per call.
            Banco("select idnota, nomearquivo,XMLCancelamento from notafiscal where SITUACAO='S' AND cancelado='S' and  (cancelamentoenviado = 'N' or isnull(cancelamentoenviado,'')='') and nomearquivo <> '' ", ds)
            If ds.Tables(0).Rows.Count > 0 Then
                idnota = ds.Tables(0).Rows(0)(0)
                arquivo = ds.Tables(0).Rows(0)(1).ToString.Trim
                XMLCancelamento = ds.Tables(0).Rows(0)("XMLCancelamento").ToString.Trim
                ' Loading and re-serialising drops the whitespace-only nodes, since
                ' PreserveWhitespace is off. The text passed to signing is therefore the compact
                ' form of the stored event.
                doc.LoadXml(XMLCancelamento)
                XMLCancelamento = doc.OuterXml
                If AssinarEventos(XMLCancelamento, True) Then
                    docEvento = New XmlDocument
                    ' The document sent is built from XMLCancelamento as it stands after the
                    ' AssinarEventos call.
                    docEvento.LoadXml(XMLCancelamento)
                    ' The environment is set just before each send, so it follows the current
                    ' value of TipoDoAmbiente.
                    ws.ambiente = TipoDoAmbiente
                    ' The response is saved before its status is checked, so rejections are kept
                    ' on disk too. The event is already sent, so if the save fails (a missing
                    ' folder, or a file name that leaves it) the error is shown and the response
                    ' is still read.
                    docProt = ws.RecepcaoEvento(docEvento)
                    'Salva arquivo
                    SalvarRetorno(docProt, Function() CaminhoDentroDaPasta(Application.StartupPath.ToUpper & "\NFE\CANCELAMENTO\RETORNO\", "RET-CANC-" & arquivo))
                    ' Two statuses are checked. The first cStat in the reply must be 128, and then
                    ' the cStat child of the first infEvento must be 135 or 155. A missing element
                    ' makes Item(0) Nothing, which ends in the outer handler.
                    If docProt.GetElementsByTagName("cStat").Item(0).InnerText = "128" Then
                        If docProt.GetElementsByTagName("infEvento").Item(0)("cStat").InnerText = "135" Or
                            docProt.GetElementsByTagName("infEvento").Item(0)("cStat").InnerText = "155" Then
                            ' The protocol number is stored as "ProtCanc:" plus nProt, with quotes
                            ' doubled for the SQL literal. Setting cancelamentoenviado to 'S'
                            ' removes the row from the pending query, so it is not sent again. The
                            ' protocol file, the notice and the stock reversal all depend on this
                            ' update succeeding.
                            If abreConexao_executa("update notafiscal set informacoes='ProtCanc:" & docProt.GetElementsByTagName("infEvento").Item(0)("nProt").InnerText.Replace("'", "''") & "',cancelamentoenviado='S' where idnota = " & idnota) Then
                                ' Receives the signed event text and the whole reply together with
                                ' the note id.
                                GeraXMLCancelamentoEventoProtocolo(XMLCancelamento, docProt.OuterXml, idnota)
                                motivo = docProt.GetElementsByTagName("infEvento").Item(0)("xMotivo").InnerText
                                NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Cancelamento ", motivo, ToolTipIcon.Info)
                                VerificaSistemaDanf()
                                'END CANCELAMENTO COM SUCESSO NA SEFA
                                'INICIO RECOMPOR ESTOQUES
                                Banco("select numero from compra where idnotafiscal =" & idnota & " and isnull(cancelado, '') <> 'S'", ds)
                                If ds.Tables(0).Rows.Count > 0 Then
                                    idcompra = ds.Tables(0).Rows(0)(0)
                                    If idcompra > 0 Then
                                        Try
                                            Dim dsItens As New DataSet
                                            ' Only entries of this purchase that are not yet
                                            ' cancelled are returned, because cancelled entries no
                                            ' longer count in stock.
                                            Banco("SELECT CODPROD, QUANT FROM ENTRADA WHERE IDCOMPRA =" & ds.Tables(0).Rows(0)(0) & " AND isnull(CANCELADO,'N') <> 'S'", dsItens)

                                            ' Each item gets its own connection and transaction. A
                                            ' failing item is rolled back and the rethrow ends the
                                            ' loop, so items already processed stay committed. In
                                            ' that case compra and entrada are not marked
                                            ' cancelled.
                                            For Each row As DataRow In dsItens.Tables(0).Rows
                                                Dim cmdEstoque = New SqlCommand
                                                idestoquedia = 0
                                                Try
                                                    With cmdEstoque
                                                        .Connection = New SqlConnection(getStrCNX)
                                                        .Connection.Open()
                                                        .Transaction = .Connection.BeginTransaction

                                                        .CommandText = "select idestoquedia from estoquedia where datainventario=@datainventario and produto =@produto"
                                                        ' The date is cut to its date part, so it matches
                                                        ' the datainventario of today's row.
                                                        .Parameters.Add("@datainventario", SqlDbType.DateTime).Value = FormatDateTime(Now, DateFormat.ShortDate)
                                                        .Parameters.Add("@produto", SqlDbType.Int).Value = CInt(row("codprod"))
                                                        ' Parameters stay on the command across every
                                                        ' CommandText change below. For that reason @quant
                                                        ' is added once up front, and @idestoquedia once in
                                                        ' whichever branch runs.
                                                        .Parameters.Add("@quant", SqlDbType.Decimal).Value = CDec(row("quant"))

                                                        Dim dr As SqlDataReader
                                                        dr = .ExecuteReader
                                                        If dr.HasRows Then
                                                            dr.Read()
                                                            idestoquedia = dr("idestoquedia")
                                                            dr.Close()
                                                            ' The movement is taken back out of saida because
                                                            ' the goods return to stock. For example, with
                                                            ' inicio 10, venda 2, saida 5, quant 3 and the other
                                                            ' columns 0, saida becomes 2. The next update then
                                                            ' turns final from 3 into 10-2-2 = 6.
                                                            .CommandText = "update estoquedia set saida = saida  - @quant where idestoquedia=@idestoquedia"
                                                            .Parameters.Add("@idestoquedia", SqlDbType.Int).Value = idestoquedia
                                                            ' If no row changed, final is not recomputed and the
                                                            ' code goes straight to the product update.
                                                            If .ExecuteNonQuery > 0 Then
                                                                .CommandText = "update estoquedia set final = inicio + producao + compra - venda - saida - perda - devolucao - retirada + transferencia + ajuste where idestoquedia = @idestoquedia"
                                                                If .ExecuteNonQuery <= 0 Then
                                                                    Throw New Exception("Não foi possivel atualizar o registro estoquedia")
                                                                End If
                                                            End If

                                                        Else
                                                            'caso produto nao seja do tipo controla mercadoria '
                                                            dr.Close()

                                                            ' With no row for today, one is created from
                                                            ' produto, starting at its current estoque with
                                                            ' saida set to -quant so the return counts as stock
                                                            ' in. SET DATEFORMAT dmy makes the style-103 text
                                                            ' (dd/mm/yyyy) parse as day-month. SCOPE_IDENTITY
                                                            ' returns the new id from the same statement batch.
                                                            .CommandText = "set dateformat dmy insert into estoquedia (datainventario, produto, descricao, tipo, inicio, saida, codloja) " _
                                                                            & "select convert(char(10),getdate(),103), codigo, nome, tipo, estoque, @quant * (-1), codloja " _
                                                                            & "from produto where codigo = @produto; select SCOPE_IDENTITY()"

                                                            ' A code with no produto row inserts nothing.
                                                            ' SCOPE_IDENTITY then gives null, and the conversion
                                                            ' to Integer fails into the rollback handler.
                                                            idestoquedia = .ExecuteScalar()

                                                            If idestoquedia > 0 Then
                                                                .Parameters.Add("@idestoquedia", SqlDbType.Int).Value = idestoquedia

                                                                .CommandText = "update estoquedia set final = inicio + producao + compra - venda - saida - perda - devolucao - retirada + transferencia + ajuste where idestoquedia = @idestoquedia"

                                                                If .ExecuteNonQuery <= 0 Then
                                                                    Throw New Exception("Não foi possivel atualizar o registro estoquedia")
                                                                End If

                                                            Else
                                                                Throw New Exception("Não foi possivel inserir o registro em estoquedia")
                                                            End If

                                                        End If

                                                        ' produto.estoque rises by the returned quantity.
                                                        ' The transaction commits only when that row exists,
                                                        ' so the estoquedia changes are undone with it
                                                        ' otherwise.
                                                        .CommandText = "update produto set estoque= estoque + @quant where codigo=@produto "
                                                        If .ExecuteNonQuery > 0 Then
                                                            .Transaction.Commit()
                                                        Else
                                                            Throw New Exception("Erro ao realizar correção de estoque")
                                                        End If

                                                    End With
                                                Catch exCorrEstq As Exception
                                                    ' Rolls back this item's work and rethrows with a
                                                    ' prefix. The message reaches the exCom handler,
                                                    ' which shows it and skips the purchase updates.
                                                    cmdEstoque.Transaction.Rollback()
                                                    Throw New Exception("Erro: " & exCorrEstq.Message)
                                                Finally
                                                    cmdEstoque.Connection.Close()
                                                End Try

                                            Next
                                            ' These run only after every item has committed. The
                                            ' purchase is marked cancelled with a date, then its
                                            ' entries, and then the saida rows tagged with this
                                            ' note are released by setting baixa to 'N' and
                                            ' clearing nfe. A failed step is only shown.
                                            If abreConexao_executa("update compra set cancelado ='S', datacancelado = getdate() where numero = " & idcompra) Then
                                                If Not abreConexao_executa("update entrada set cancelado = 'S' where idcompra = " & idcompra) Then
                                                    MsgBox("Erro ao cancelar registros de itens da nota Fiscal")
                                                Else
                                                    'zera baixa das saidas'
                                                    abreConexao_executa("update saida set baixa = 'N', nfe = '' where nfe = " & idnota)
                                                End If
                                            Else
                                                MsgBox("Erro ao cancelar registro da nota de compra")
                                            End If
                                        Catch exCom As Exception
                                            MsgBox("Erro ao corrigir estoque Pedido. Detalhes: " & exCom.Message)
                                        End Try
                                    End If
                                End If
                            Else
                                MsgBox("Erro ao atualizar registo nfe, com o protocolo de cancelamento")
                            End If
                        Else
                            ' The event was rejected. The first 200 characters of its reason are
                            ' stored and cancelado goes back to 'N'. The row then leaves the
                            ' pending query until it is flagged again.
                            If Not abreConexao_executa("update notafiscal set informacoes='" & Mid(docProt.GetElementsByTagName("infEvento").Item(0)("xMotivo").InnerText, 1, 200).Replace("'", "''") & "', cancelado='N' where idnota = " & idnota) Then MsgBox("Erro ao atualizar registro NFe, cancelamento")
                            motivo = docProt.GetElementsByTagName("infEvento").Item(0)("xMotivo").InnerText
                            NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Cancelamento Erro: ", motivo, ToolTipIcon.Error)
                        End If

                    Else
                        ' The batch itself was rejected, so the reason is taken from the first
                        ' xMotivo anywhere in the reply rather than from infEvento.
                        If Not abreConexao_executa("update notafiscal set informacoes='" & Mid(docProt.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200).Replace("'", "''") & "', cancelado='N' where idnota = " & idnota) Then MsgBox("Erro ao atualizar registro NFe, cancelamento")
                        motivo = Mid(docProt.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200)
                        NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Cancelamento Erro: ", motivo, ToolTipIcon.Error)
                    End If
                Else
                    MsgBox("Erro ao assinar cancelamento")
                    If Not abreConexao_executa("update notafiscal set cancelado='N' where idnota = " & idnota) Then MsgBox("Erro ao atualiza registro")
                End If
            End If

        Catch ex As Exception
            ' idnota is still 0 if the failure came before a row was read, and the update then
            ' targets idnota 0.
            MsgBox("Erro ao cancelar nfe. Detalhes: " & ex.Message)
            If Not abreConexao_executa("update notafiscal set cancelado='N' where idnota = " & idnota) Then MsgBox("Erro ao atualiza registro")
        End Try
    End Function

    ''' <summary>
    ''' Downloads the XML of one incoming NF-e. The first row with situacao 'X' is taken, the
    ''' operation is confirmed when no confirmation protocol is stored, and the distribution service
    ''' is queried by access key. The document in the reply is unzipped and saved, and the row is
    ''' set to 'S' on success or 'N' with a reason otherwise. A single connection on cmdNfe serves
    ''' every statement.
    ''' </summary>
    Private Sub downloadNfe()
        Dim cmdNfe As New SqlCommand
        Dim dr As SqlDataReader
        Dim idDownload As Integer
        Dim chaveNfe As String = ""
        Dim xmlProconsulta As String = ""
        Dim xmlProcOriginal As New XmlDocument
        Dim xmlprocFinal As New XmlDocument
        Dim docRetorno As New XmlDocument

        Dim nomefornecedor As String = ""

        Try
            With cmdNfe
                .Connection = New SqlConnection(getStrCNX)
                .Connection.Open()
                ' ISNULL turns nulls into blanks so the string reads below do not hit DBNull, and
                ' a missing operacao defaults to 1.
                .CommandText = "select isnull(nomefornecedor,'') as nomefornecedor,iddownloadNfe, isnull(chave,'') as chave, isnull(protEventConfirmacao,'') as protEventConfirmacao, isnull(operacao,'1') as operacao from downloadNfe where situacao ='X' "
                dr = .ExecuteReader()
                If dr.HasRows Then
                    Dim protConfirmacao As String
                    Dim operacao As Integer
                    dr.Read()
                    idDownload = CInt(dr("iddownloadNfe"))
                    chaveNfe = dr("chave")
                    protConfirmacao = dr("protEventConfirmacao")
                    operacao = CInt(dr("operacao"))
                    nomefornecedor = dr("nomefornecedor")
                    ' The reader is closed before the command is reused, because a connection runs
                    ' one open reader at a time unless multiple active result sets are enabled.
                    dr.Close()

                    If chaveNfe.Trim.Length > 0 Then
                        If protConfirmacao.Trim.Length = 0 Then
                            ' When confirmation fails, the method ends and the row keeps 'X'.
                            ' Finally still closes the connection.
                            If Not confirmacaoDaOperacao(chaveNfe, idDownload, operacao, "") Then
                                Exit Sub
                            End If
                        End If

                        ' The request is assembled as text from the environment, state code, CGC
                        ' and the stored key. It is then parsed before sending.
                        xmlProconsulta = "<nfeDistDFeInteresse xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe"">" _
                                            & "<nfeDadosMsg>" _
                                            & "<distDFeInt versao = ""1.01"" xmlns=""http://www.portalfiscal.inf.br/nfe"">" _
                                            & "<tpAmb>" & TipoDoAmbiente & "</tpAmb>" _
                                            & "<cUFAutor>" & CodigoDoEstado & "</cUFAutor>" _
                                            & "<CNPJ>" & CGC & "</CNPJ>" _
                                            & "<consChNFe>" _
                                            & "<chNFe>" & chaveNfe & "</chNFe>" _
                                            & "</consChNFe>" _
                                            & "</distDFeInt>" _
                                            & "</nfeDadosMsg>" _
                                            & "</nfeDistDFeInteresse>"

                        xmlProcOriginal = New XmlDocument
                        docRetorno = New XmlDocument

                        xmlProcOriginal.LoadXml(xmlProconsulta)
                        ' TipoDoAmbiente 1 uses the form's ws. Any other value builds a local
                        ' client of the second proxy class, which shadows ws inside this block,
                        ' and attaches ocertificadoGlobal to it.
                        If TipoDoAmbiente = 1 Then
                            docRetorno.LoadXml(ws.NFeDistribuicaoDFe(xmlProcOriginal).OuterXml)
                        Else
                            Dim ws As New homNfeDistribuicaoDFeAN.NFeDistribuicaoDFe
                            ws.ClientCertificates.Add(ocertificadoGlobal)
                            docRetorno.LoadXml(ws.nfeDistDFeInteresse(xmlProcOriginal).OuterXml)
                        End If
                        ' The raw reply is saved under the row id before its status is checked, so
                        ' rejections are kept on disk too. An integer name cannot leave the
                        ' folder.
                        docRetorno.Save(Application.StartupPath.ToUpper & "\NFE\ENTRADA\DOWNLOADSNFE\" & idDownload & ".xml")
                        ' Only status 138 goes on to unpacking. Only the first docZip is read,
                        ' even if the reply holds several.
                        If docRetorno.GetElementsByTagName("cStat").Item(0).InnerText = "138" Then
                            If docRetorno.GetElementsByTagName("docZip").Count > 0 Then
                                Dim arquivoEncodado As Byte()
                                Dim xmlDesencodado As Byte()
                                Dim XMLARRAYCONVERTIDO As String
                                Dim xmlStringNfe As String

                                ' docZip is Base64 text of gzip data holding UTF-8 XML. Bad
                                ' Base64, bad gzip data or bad XML each throw into the handler,
                                ' which marks the row 'N'.
                                arquivoEncodado = Convert.FromBase64String(docRetorno.GetElementsByTagName("docZip").Item(0).InnerText)
                                xmlDesencodado = DecompressGZip(arquivoEncodado)
                                XMLARRAYCONVERTIDO = System.Text.Encoding.UTF8.GetString(xmlDesencodado)
                                xmlprocFinal.LoadXml(XMLARRAYCONVERTIDO)

                                ' The supplier name is part of the file name. A name that leaves
                                ' the folder or holds invalid characters throws, and the handler
                                ' marks the row 'N'. The row's arquivo is this file.
                                Dim arquivo As String = CaminhoDentroDaPasta(Application.StartupPath.ToUpper & "\NFE\ENTRADA\DOWNLOADSNFE\", nomefornecedor & "-" & chaveNfe & ".xml")
                                xmlprocFinal.Save(arquivo)

                                xmlStringNfe = XMLARRAYCONVERTIDO

                                ' The file path goes in as a parameter. The XML is inlined with
                                ' its apostrophes removed, so the stored text can differ from the
                                ' saved file. A zero row count is only shown, and the file stays
                                ' on disk.
                                .CommandText = "update downloadnfe set situacao='S', arquivo= @arquivo, motivo='downlod concluido com sucesso', xmlnfe='" & xmlStringNfe.Replace("'", "") & "' where iddownloadnfe= " & idDownload
                                .Parameters.AddWithValue("@arquivo", arquivo)
                                If .ExecuteNonQuery > 0 Then

                                    NotifyIcon1.ShowBalloonTip(1000, "Download XML", "Download concluido com sucesso", ToolTipIcon.Info)

                                Else
                                    MsgBox("Não possivel realizar o download da NFE")
                                End If
                            Else
                                MsgBox("Erro ao executar download Nfe. Detalhes: " & "Tag docZip não encontrada ")
                                .CommandText = "update downloadnfe set situacao='N', motivo='" & "Tag docZip não encontrada" & "' where iddownloadnfe= " & idDownload
                                .ExecuteNonQuery()

                            End If
                        Else
                            ' For this specific reason, the user is told to wait and retry. Either
                            ' way, the row is set to 'N' below with the reason.
                            If docRetorno.GetElementsByTagName("xMotivo").Item(0).InnerText = "Nenhum documento localizado" Then
                                MsgBox("Estamos localizando seu documento, aguarde alguns minutos, e clique em Download Novamente!")
                            Else
                                MsgBox("Erro ao executar download Nfe. Detalhes: " & docRetorno.GetElementsByTagName("xMotivo").Item(0).InnerText)
                            End If
                            .CommandText = "update downloadnfe set situacao='N', motivo='" & "Erro download nfe. " & docRetorno.GetElementsByTagName("xMotivo").Item(0).InnerText.Replace("'", "''") & "' where iddownloadnfe =" & idDownload
                            .ExecuteNonQuery()
                        End If
                    Else
                        MsgBox("Registro de importação inválido. Detalhes: Registro não contem chave.")
                        ' A row without a key cannot be queried, so it is set to 'N' to leave the
                        ' pending list.
                        .CommandText = "update downloadnfe set situacao='N', motivo='Registro de importação inválido. Detalhes: Registro não contem chave.' where iddownloadnfe =  " & idDownload
                        .ExecuteNonQuery()
                    End If

                End If
                ' Also closes the reader when no row was pending. Closing an already closed reader
                ' is allowed.
                dr.Close()
            End With
        Catch ex As Exception
            MsgBox("Erro ao executar Operacao. Detalhes: " & ex.Message)
            ' idDownload is still 0 if the failure came before a row was read. A reader left open
            ' is closed first, and with no open connection the row is left as it is.
            If dr IsNot Nothing AndAlso Not dr.IsClosed Then dr.Close()
            If cmdNfe.Connection IsNot Nothing AndAlso cmdNfe.Connection.State = ConnectionState.Open Then
                cmdNfe.CommandText = "update downloadnfe set situacao='N', motivo='" & ex.Message.Replace("'", "''") & "' where iddownloadnfe =  " & idDownload
                cmdNfe.ExecuteNonQuery()
            End If
        Finally
            ' The connection is closed on every path, including the early exit after a failed
            ' confirmation.
            cmdNfe.Connection.Close()
        End Try
    End Sub
End Class
