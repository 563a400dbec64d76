' Moves queued electronic invoices (NF-e) and number-range voidings through signing, submission
' and status handling, one row per call, using the notafiscal and notafiscalinutilizacao tables.
' transmitirNfe takes the first note row flagged situacao='X' and numbers it from the numNfe
' counter of its series. It writes the key into the stored XML, signs it, wraps it in an enviNFe
' batch and submits it, then polls with the returned receipt until the batch is processed.
' transmitirInutilizacao takes the first voiding row that has a file but no protocol or message,
' stamps version 4.00 into that file, signs and submits it, and on success moves the series
' counter past the voided range. Both report through balloon tips and message boxes, and a row
' leaves its queue once situacao becomes 'N' or 'S' or informacoes gets text.
Imports System.Text.RegularExpressions

Partial Public Class FrmPrincipal
    Inherits System.Windows.Forms.Form

#Region "Funções para controle NFe"


    ''' <summary>
    ''' Handles one queued note per call. The row's situacao and recibo act as shared state: the
    ''' selection below only sees situacao='X' with no protocol and recibo 'X' or empty. Storing a
    ''' real receipt, or setting situacao to 'N' or 'S', therefore removes the row from later calls.
    ''' </summary>
    Private Function transmitirNfe() As Boolean
        Dim dsNfe As DataSet = New DataSet
        Dim idnota, numnfe As Integer
        Dim serie As String
        Dim chave As String       ''Field Texto.Caracteres, size 70 0:1
        Dim numChave As String
        Dim recibo, protocolo As String  ''Field Texto.Caracteres, size 20 0:1
        Dim xmlDoc As Xml.XmlDocument = New Xml.XmlDocument
        Dim retTxt As String = ""
        protocolo = ""
        Dim codNfe As String
        Dim dvNfe As Integer
        '##############################
        'Valida a regra da expressao regular antes de importar para o xml
        Dim expressaoReg As New Regex("[^a-z0-9-\s]", RegexOptions.IgnoreCase)
        Dim retorno As String
        Dim nomeArquivo As String
        Dim tentativas As Short
        Dim aguarde As Boolean
        '##############################


        Try


            '#######################################################################
            'Rotina de geração do lote de notas fiscais:
            'Busca no banco de dados se existe nota para processamento
            'e monta o reclamentos para processamento
            '########################################################################

            Call Banco("select isnull(nomearquivo,'') as nomearquivo, datan, idnota, serie, operacao, isnull(xml1,'') as xml1,informacoes,chave " +
                "from notafiscal " +
                "where isnull(cancelado,'') <> 'S' " + 'incluido critério para não gerar notas canceladas
                " and situacao='X' " +
                "and isnull(protocolo, '') = '' " +
                "and (recibo='X' OR recibo ='') " +
                "and isnull(nomearquivo,'') <> ''", dsNfe)

            ' Only the first matching row is handled; later rows wait for later calls.
            If dsNfe.Tables(0).Rows.Count > 0 Then


                ' Column 2 of the select list is idnota, read by position.
                idnota = CInt(dsNfe.Tables(0).Rows(0).Item(2))
                serie = dsNfe.Tables(0).Rows(0).Item("serie")
                nomeArquivo = dsNfe.Tables(0).Rows(0).Item("nomearquivo")
                ' retorno starts as the stored xml1 text and is reassigned twice below: first to
                ' the numbered note XML, then to the enviNFe batch text.
                retorno = dsNfe.Tables(0).Rows(0).Item("xml1")
                Dim informacoes As String = dsNfe.Tables(0).Rows(0).Item("informacoes")
                chave = dsNfe.Tables(0).Rows(0).Item("chave")

                ' A note whose last message mentions Duplicidade is not sent again; it goes to the
                ' correction form with its stored key and the call ends.
                If informacoes.Contains("Duplicidade") Then
                    frmCorrecaoNotas.correcao(idnota, chave)
                    Return True
                End If

                ' dsNfe is reused, and the code then reads Tables(0) as the counter row of this
                ' series, whose value becomes the note number. The counter only advances after
                ' authorization, so a note that fails leaves the same number for the next attempt.
                Call Banco("Select numNfe from numNfe where serie = '" + serie.Replace("'", "''") + "'", dsNfe)

                '''CONTINUA COM A TRANSMISSÃO
                If dsNfe.Tables(0).Rows.Count > 0 Then
                    Try
                        ' An empty xml1 is not signed here; the row leaves the queue flagged so the
                        ' note is generated again.
                        If retorno.Trim.Length > 0 Then
                            ' Any earlier file of the same name is removed so the save below
                            ' writes a fresh copy.
                            If System.IO.File.Exists(Application.StartupPath.ToUpper + "\NFE\ENVIO\" + nomeArquivo) Then
                                My.Computer.FileSystem.DeleteFile(Application.StartupPath.ToUpper + "\NFE\ENVIO\" + nomeArquivo)
                            End If


                            '##################################################################
                            'Assina e envia para a receita e alem de armazenar em uma pasta local

                            xmlDoc.LoadXml(retorno.Trim())


                            Dim chaveDV(1, 1) As String
                            numNfe = dsNfe.Tables(0).Rows(0).Item(0)

                            ' cNF is the current year multiplied by the note number, passed
                            ' through COLOCAZERO with 8; for note 150 it is 150 times the year, so
                            ' the same number in another year gives a different code.
                            codNfe = Module1.COLOCAZERO((Now.Year * numNfe), 8)
                            ' geraChaveDV returns a two-dimensional array whose element (0,0) is
                            ' the access key and (0,1) its check digit, built from the code,
                            ' number, series and the dhEmi emission timestamp.
                            chaveDV = Me.geraChaveDV(codNfe, numNfe, serie, xmlDoc.GetElementsByTagName("dhEmi").Item(0).InnerText)
                            numChave = chaveDV(0, 0)
                            dvNfe = CInt(chaveDV(0, 1))

                            'Atualizando o Xml da nota com a chave
                            xmlDoc.GetElementsByTagName("infNFe").Item(0).Attributes("Id").Value = "NFe" + numChave
                            ' nNF, cNF and cDV are overwritten so the body matches the key just
                            ' placed in the Id attribute.
                            xmlDoc.GetElementsByTagName("nNF").Item(0).InnerText = CStr(numNfe)
                            xmlDoc.GetElementsByTagName("cNF").Item(0).InnerText = codNfe
                            xmlDoc.GetElementsByTagName("cDV").Item(0).InnerText = CStr(dvNfe)

                            ' Environment 2 is the homologation one, as the literal below says;
                            ' the recipient's name is overwritten with that notice.
                            If TipoDoAmbiente = 2 Then
                                xmlDoc.GetElementsByTagName("dest").Item(0).Item("xNome").InnerText = "NF-E EMITIDA EM AMBIENTE DE HOMOLOGACAO - SEM VALOR FISCAL"
                            End If

                            ' The numbered XML is written back to xml1 and to the send folder
                            ' before signing, so both hold the numbered document.
                            retorno = xmlDoc.OuterXml
                            atualizaxml1(retorno, CStr(idnota))
                            xmlDoc.Save(Application.StartupPath.ToUpper + "\NFE\ENVIO\" + nomeArquivo)

                        Else
                            abreConexao_executa("Update notafiscal set situacao='N', recibo='', INFORMACOES='Gerar Novamente Nfe' where idnota=" + CStr(idnota))
                            Return False
                        End If
                    Catch ex As Exception
                        ' The error text is cut to 200 characters and apostrophes are doubled for
                        ' the SQL literal. The row leaves the queue, and nothing is signed or sent.
                        Call Module1.abreConexao_executa("update notafiscal set situacao='N', recibo='', informacoes='" & Mid("Erro ao realizar leitura/gravação do arquivo. .Detalhes erro:" + expressaoReg.Replace(ex.Message, ""), 1, 200).Replace("'", "''") + "' where idnota= " + CStr(idnota))
                        Return False
                    End Try


                    ' Submission only starts when signing succeeds; otherwise the final else
                    ' branch takes the row out of the queue.
                    If ASSINARNFE(retorno, nomeArquivo) = True Then
                        Try
                            xmlDoc = New Xml.XmlDocument()
                            xmlDoc.LoadXml(retorno)
                            '''##############################################################################
                            Dim xmlE As String
                            xmlE = "<enviNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">"
                            ' The batch id is "0" plus the short date without slashes and the long
                            ' time without colons, so its length depends on the current culture;
                            ' with dd/MM/yyyy and HH:mm:ss formats it is a zero followed by
                            ' fourteen digits.
                            xmlE += "<idLote>0" + Replace(FormatDateTime(DateTime.Now, DateFormat.ShortDate), "/", "", 1, -1, CompareMethod.Binary) + Replace(FormatDateTime(DateTime.Now, DateFormat.LongTime), ":", "", 1, -1, CompareMethod.Binary) + "</idLote>"
                            ' indSinc 0 asks for asynchronous processing, which is why the code
                            ' then polls with a receipt instead of reading a protocol here.
                            xmlE += "<indSinc>0</indSinc>"
                            xmlE += xmlDoc.OuterXml
                            xmlE += "</enviNFe>"

                            ' Reparsing the concatenated text checks that the wrapper is
                            ' well-formed; retorno then holds the full enviNFe text, which is what
                            ' is later stored in xml1.
                            xmlDoc.LoadXml(xmlE)
                            retorno = xmlDoc.OuterXml

                            ws.ambiente = TipoDoAmbiente
                            xmlDoc = ws.Autorizacao(xmlDoc)
                            ' The batch is already sent: a reply that cannot be saved is still read.
                            SalvarRetorno(xmlDoc, Function() Application.StartupPath.ToUpper() + "\NFE\ENVIO\PROTOCOLO\Recibo-" + nomeArquivo)

                            ' Only statuses 103 and 105 are read as carrying a receipt in infRec;
                            ' any other status goes to the else branch that stores the reason.
                            If xmlDoc.GetElementsByTagName("cStat").Item(0).InnerText = "103" Or xmlDoc.GetElementsByTagName("cStat").Item(0).InnerText = "105" Then
                                recibo = xmlDoc.GetElementsByTagName("infRec").Item(0).Item("nRec").InnerText

                                ' The receipt is stored before polling, and because the selection
                                ' only accepts recibo 'X' or empty, the row is no longer picked up
                                ' by later calls even if polling never finishes.
                                If Module1.abreConexao_executa("update notafiscal set informacoes='',  recibo='" + recibo.Replace("'", "''") + "'  where idnota= " + CStr(idnota)) Then
                                    NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio", "Aguarde alguns segundos. " + xmlDoc.GetElementsByTagName("xMotivo").Item(0).InnerText, ToolTipIcon.Info)

                                    '''''''''consultando retorno
                                    Try
                                        aguarde = False

                                        ' Polling needs all four values; if any is missing, each
                                        ' missing one is reported below and the row is set to 'N'.
                                        If (idnota > 0) And (recibo.Trim().Length > 0) And (numNfe > 0) And (numChave.Trim().Length > 0) Then
                                            'Consultando : execução
                                            'Se o lote estiver em processamento, aguarde e consulta novamente em até 3 tentativas
                                            tentativas = 0
                                            ' At most three queries, each after a 7-second sleep,
                                            ' so a slow batch gets about 21 seconds; tentativas
                                            ' only grows on status 105, and every other outcome
                                            ' leaves the loop through Exit Do.
                                            Do While tentativas < 3
                                                System.Threading.Thread.Sleep(7000)

                                                Dim xmlC As String
                                                ' The receipt query carries the environment and the
                                                ' receipt number and is rebuilt on every attempt.
                                                xmlC = "<consReciNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">"
                                                xmlC += "<tpAmb>" + CStr(TipoDoAmbiente) + "</tpAmb>"
                                                xmlC += "<nRec>" + recibo + "</nRec>"
                                                xmlC += "</consReciNFe>"

                                                xmlDoc = New Xml.XmlDocument()
                                                xmlDoc.LoadXml(xmlC)
                                                retTxt = ""

                                                ' A failed query is caught here so retTxt can carry
                                                ' its text to the message in the else branch below.
                                                Try
                                                    xmlDoc = ws.RetAutorizacao(xmlDoc)
                                                    aguarde = True
                                                Catch ex As Exception
                                                    aguarde = False
                                                    retTxt = ex.Message
                                                End Try

                                                If aguarde = True Then
                                                    ' Each answered query overwrites the same Protocolo-
                                                    ' file, so it keeps the last reply.
                                                    xmlDoc.Save(Application.StartupPath.ToUpper() + "\NFE\envio\protocolo\Protocolo-" + nomeArquivo)

                                                    If xmlDoc.GetElementsByTagName("cStat").Item(0).InnerText = "104" Then  'Trata o retorno de lote processado
                                                        If xmlDoc.GetElementsByTagName("infProt").Item(0).Item("cStat").InnerText = "100" Then ' Trata Nota Autorizada

                                                            ' xMsg may be absent from the reply; retMsg then
                                                            ' stays empty.
                                                            Dim xmlNodes As IEnumerable(Of Xml.XmlNode) = xmlDoc.GetElementsByTagName("xMsg").OfType(Of Xml.XmlNode)
                                                            Dim retMsg As String = ""

                                                            If xmlNodes.Count() > 0 Then
                                                                retMsg = xmlDoc.GetElementsByTagName("xMsg").Item(0).InnerText
                                                            End If

                                                            protocolo = xmlDoc.GetElementsByTagName("infProt").Item(0).Item("nProt").InnerText

                                                            ' A barcode failure only warns; the authorization is
                                                            ' still recorded.
                                                            If GERACODIGODEBARRAS(numChave, nomeArquivo) = False Then
                                                                MsgBox("Não foi possivel gerar o codigo de barras da NFe." & vbCrLf & "Possivel Solução: Utilize a opção gerar codigo de barras no NfeTaltatix.")
                                                            End If

                                                            ' The note row is marked 'S' with its number, key,
                                                            ' protocol and filtered xMsg. datan is copied from
                                                            ' the COMPRA row linked by IDNotaFiscal, and xml1
                                                            ' receives retorno, the enviNFe text built before
                                                            ' sending.
                                                            If Module1.abreConexao_executa("update notafiscal set situacao='S', numnfe=" + CStr(numNfe) + ", chave ='" + numChave.Replace("'", "''") + "', protocolo='" + protocolo.Replace("'", "''") + "',informacoes='', xmsg='" + expressaoReg.Replace(retMsg, "").Replace("'", "''") + "', datan = (select MTDATA from COMPRA where IDNotaFiscal='" + CStr(idnota) + "'),xml1='" + retorno.Replace("'", "''") + "'" +
                                                                   "  where idnota= " + CStr(idnota)) Then
                                                                ' The series counter advances only after the note
                                                                ' row is saved, so a number is consumed only once a
                                                                ' note records it.
                                                                If Module1.abreConexao_executa("update numnfe set numnfe= numnfe + 1 where serie='" + serie.Replace("'", "''") + "'") Then
                                                                    ' The linked COMPRA row receives model 55, the
                                                                    ' series and the key.
                                                                    Module1.abreConexao_executa("update compra set modelo ='55', serie='" + serie.Replace("'", "''") + "', ChaveNFE = '" + numChave.Replace("'", "''") + "' where idnotafiscal= " + CStr(idnota))
                                                                    GERAXMLCOMPROTOCOLO(nomeArquivo, xmlDoc.OuterXml())
                                                                    NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio", "Nota enviada com sucesso. Protocolo número:" + protocolo, ToolTipIcon.Info)
                                                                    VerificaSistemaDanf()
                                                                    Exit Do
                                                                Else
                                                                    MsgBox("Erro ao incrementar NumNfe." & vbCrLf & "Possivel Solução: Utilize a opção alterar Numnfe no NFeTaltatix.")
                                                                    Exit Do
                                                                End If
                                                            Else
                                                                MsgBox("Erro ao atualizar registro de confirmação Nfe. Execute a função corigir")
                                                                Exit Do
                                                            End If
                                                        Else ' Trata Nota nao Autorizada
                                                            ' A rejected note leaves the queue with its reason:
                                                            ' Mid cuts xMotivo to 200 characters, the filter
                                                            ' strips characters and apostrophes are doubled. For
                                                            ' example "Rejeição: Duplicidade de NF-e" is stored
                                                            ' as "Rejeio Duplicidade de NF-e", which the
                                                            ' Duplicidade check above then routes to the
                                                            ' correction form.
                                                            If Module1.abreConexao_executa("update notafiscal set situacao='N', recibo='', informacoes='" + expressaoReg.Replace(Mid(xmlDoc.GetElementsByTagName("infProt").Item(0).Item("xMotivo").InnerText, 1, 200), "").Replace("'", "''") + "' where idnota=" + CStr(idnota)) Then
                                                                NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio: Erro", Mid(xmlDoc.GetElementsByTagName("infProt").Item(0).Item("xMotivo").InnerText, 1, 200), ToolTipIcon.Error)
                                                                Exit Do
                                                            Else
                                                                MsgBox("Erro ao atualizar registro Nfe de nota não enviada")
                                                                Exit Do
                                                            End If
                                                        End If

                                                    ElseIf xmlDoc.GetElementsByTagName("cStat").Item(0).InnerText = "105" Then  'Se ainda estiver em processamento aguarda e consulta novamente
                                                        ' Status 105 counts one attempt and goes back to
                                                        ' sleep and query again.
                                                        tentativas = tentativas + 1
                                                        Continue Do

                                                    Else ' Trato outro tipo de erro
                                                        ' Any other batch status stores the top-level
                                                        ' xMotivo, filtered the same way, and the row leaves
                                                        ' the queue.
                                                        If Module1.abreConexao_executa("update notafiscal set situacao='N', recibo='', informacoes='" + expressaoReg.Replace(Mid(xmlDoc.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200), "").Replace("'", "''") + "' where idnota=" + CStr(idnota)) Then
                                                            NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio: Erro", Mid(xmlDoc.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200), ToolTipIcon.Error)
                                                            Exit Do
                                                        Else
                                                            MsgBox("Erro ao atualizar registro quando status <> 104 ")
                                                            Exit Do
                                                        End If
                                                    End If

                                                Else
                                                    MsgBox("Erro ao comunicar com o webService. Execute a opção corrigir. Detalhes: " + retTxt)
                                                    ' Unlike the other failure paths, recibo is left in
                                                    ' place, so the stored receipt stays with the row.
                                                    Call Module1.abreConexao_executa("update notafiscal set situacao='N', informacoes='NÃO FOI POSSIVEL COMUNICAR COM O WEBSERVICE' where idnota=" + CStr(idnota))
                                                    Exit Do
                                                End If

                                            Loop


                                            ' tentativas reaches 3 only after three 105 replies in
                                            ' a row; the row is then set to 'N' with a message
                                            ' naming that status.
                                            If tentativas = 3 Then
                                                MsgBox("Atraso no processamento do Lote. Aguarde alguns segundos e execute a função correção automática")
                                                Module1.abreConexao_executa("update notafiscal set situacao='N', informacoes='Atraso no processamento do Lote. Lote em processamento, Status = 105' where idnota=" + CStr(idnota))
                                            End If
                                        Else

                                            ' Each check runs separately, so one call can show
                                            ' several messages.
                                            If idnota = 0 Then
                                                MsgBox("Parametro idnota sem valor")
                                            End If
                                            If recibo.Trim.Length = 0 Then
                                                MsgBox("Parametro recibo sem valor")
                                            End If
                                            If numChave.Trim.Length = 0 Then
                                                MsgBox("parametro numchave sem valor")
                                            End If
                                            If numNfe = 0 Then
                                                MsgBox("parametro numnfe sem valor")
                                            End If

                                            Module1.abreConexao_executa("update notafiscal set situacao='N' where idnota=" + CStr(idnota))
                                        End If
                                    Catch ex As Exception
                                        MsgBox("Erro ao consultar Nfe. Detalhes " + ex.Message)
                                        ' With a protocol the note is authorized, so the row is not reset to 'N'.
                                        If protocolo.Length = 0 AndAlso Module1.abreConexao_executa("update notafiscal set situacao='N' where idnota=" + CStr(idnota)) = False Then
                                            MsgBox("Erro ao atualizar registro Nfe.")
                                        End If
                                    End Try

                                Else
                                    ' The receipt could not be stored, so the note leaves the
                                    ' queue and the user is warned.
                                    Module1.abreConexao_executa("update notafiscal set situacao='N' where idnota=" + CStr(idnota))
                                    MsgBox("Não foi possivel atualizar registro com o Numero do Recibo")
                                End If
                            Else
                                ' Submission was refused: the reply's reason, cut and filtered as
                                ' above, is stored, recibo is cleared and the row leaves the
                                ' queue.
                                Module1.abreConexao_executa("update notafiscal set situacao='N', RECIBO='', informacoes='" + expressaoReg.Replace(Mid(xmlDoc.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200), "").Replace("'", "''") + "' where idnota= " + CStr(idnota))
                                NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Envio: Erro", Mid(xmlDoc.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200), ToolTipIcon.Error)
                            End If
                            ' After polling, xmlDoc holds the last consReciNFe response, so this
                            ' shows its top-level reason. When the query failed it still holds the
                            ' request, which has none.
                            If xmlDoc.GetElementsByTagName("xMotivo").Count > 0 Then
                                txtCstatus.Text = Mid(xmlDoc.GetElementsByTagName("xMotivo").Item(0).InnerText, 1, 200)
                            End If

                        Catch ex1 As Exception
                            ' Failures after signing that occur outside polling, such as a reply
                            ' missing an expected node, reset situacao and clear recibo.
                            MsgBox("Erro na funcao EnvioNFE. Detalhes: " + ex1.Message)
                            Module1.abreConexao_executa("update notafiscal set situacao='N', RECIBO='' where idnota=" + CStr(idnota))
                        End Try


                    Else
                        ' Signing failed, so the row leaves the queue; the message only appears
                        ' when even that update fails.
                        If Not Module1.abreConexao_executa("update notafiscal set situacao ='N', recibo='' where idnota=" + CStr(idnota)) Then
                            MsgBox("Erro ao atualizar regsitro nfe. Detalhes: update para cancelar envio de nfe, devido falhas ao executar função ValidaNfe")
                        End If

                    End If
                Else
                    ' Without a counter row for the series no number can be assigned, so nothing
                    ' is sent.
                    MsgBox("Nenhum registro encontrado para esta serie.")
                    Return False

                End If
            End If
        Catch ex As Exception
            ' A note that already has a protocol is authorized, so its row is left unchanged and
            ' only the error is shown; otherwise it leaves the queue.
            If protocolo.Length > 0 Then
                MsgBox("Protoloco de Nfe identificado, porém a função retornou uma exceção. Detalhes: " + ex.Message)
            Else
                MsgBox("Erro ao enviar Nota " + ex.Message)
                Module1.abreConexao_executa("update notafiscal set situacao ='N' where idnota=" + CStr(idnota))
            End If
        End Try

    End Function

    ''' <summary>
    ''' Handles one pending voiding per call. A row is pending while it has a file name, no protocol
    ''' and an empty informacoes. Both the 'Aguardando' marker and the error messages write
    ''' informacoes, which removes the row from later calls. Returns True once status 102 arrives,
    ''' even if the database updates that follow fail.
    ''' </summary>
    Private Function transmitirInutilizacao() As Boolean

        Dim idnotainutilizacao As Integer
        Dim dsInutz As DataSet = New DataSet
        Dim nomeArquivo As String
        Dim final As Integer
        Dim arquivo As String
        Dim versao As String
        Dim xmlDoc As Xml.XmlDocument

        Try

            Call Banco("select idnota, nomearquivo, final from notafiscalinutilizacao where isnull(nomearquivo,'') <> '' and isnull(protocolo,'') = '' and isnull(informacoes,'') = '' ", dsInutz)
            If dsInutz.Tables(0).Rows.Count > 0 Then
                ' Columns are read by position (0 idnota, 1 nomearquivo, 2 final), and the strings
                ' are converted implicitly to Integer.
                idnotainutilizacao = dsInutz.Tables(0).Rows(0).Item(0).ToString
                final = dsInutz.Tables(0).Rows(0).Item(2).ToString
                nomeArquivo = dsInutz.Tables(0).Rows(0).Item(1).ToString.Trim

                arquivo = Application.StartupPath.ToUpper + "\NFE\INUTILIZACAO\" + nomeArquivo
                versao = "4.00"

                xmlDoc = New Xml.XmlDocument()
                xmlDoc.Load(arquivo)
                ' The version attribute is set and the file saved before signing, because
                ' ASSINAR_INUTILIZACAO receives the path, not the document.
                xmlDoc.GetElementsByTagName("inutNFe").Item(0).Attributes("versao").Value = versao
                xmlDoc.Save(arquivo)

                If ASSINAR_INUTILIZACAO(arquivo) = True Then

                    Dim xmlDoc2 As Xml.XmlDocument = New Xml.XmlDocument()

                    xmlDoc2.Load(arquivo)
                    ws.ambiente = TipoDoAmbiente
                    xmlDoc2 = ws.Inutilizacao(xmlDoc2)
                    ' The range is already sent: a reply that cannot be saved is still read.
                    SalvarRetorno(xmlDoc2, Function() Application.StartupPath.ToUpper() + "\NFE\INUTILIZACAO\RETORNO\RET-inut-" + nomeArquivo)

                    ' 'Aguardando' is written after the reply arrives, which already removes the
                    ' row from the pending selection whatever the reply says.
                    If abreConexao_executa("update notafiscalinutilizacao set informacoes='Aguardando' where idnota= " + CStr(idnotainutilizacao)) = True Then

                        ' 102 is the only status treated as a confirmed voiding.
                        If xmlDoc2.GetElementsByTagName("cStat").Item(0).InnerText = "102" Then
                            Dim protocolo As String = xmlDoc2.GetElementsByTagName("nProt").Item(0).InnerText

                            If abreConexao_executa("update notafiscalinutilizacao set protocolo='" + protocolo.Replace("'", "''") + "', informacoes='Confirmada a Inutilização' where idnota = " + CStr(idnotainutilizacao)) Then

                                ' The series is read from the reply, not the row, and the counter
                                ' becomes final + 1; for a range ending at 120 the next note
                                ' number is 121.
                                Dim serieP As Integer = CInt(xmlDoc2.GetElementsByTagName("serie").Item(0).InnerText)

                                If abreConexao_executa("update numnfe set numnfe = " + CStr(final + 1) + " where serie= " + CStr(serieP)) Then

                                    GERAXMLINUTILIZACOMPROTOCOLO(nomeArquivo, xmlDoc2.OuterXml)

                                    Dim msgInut As String = xmlDoc2.GetElementsByTagName("xMotivo").Item(0).InnerText

                                    NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Inutilização", msgInut, ToolTipIcon.Info)
                                    Return True
                                Else
                                    ' The voiding is already confirmed, so True is returned even
                                    ' though the counter was not moved.
                                    MsgBox("Inutilização realizada, porém ocorreu um erro ao atualizar numnfe no banco de dados", MsgBoxStyle.Exclamation)
                                    Return True
                                End If
                            Else
                                MsgBox("Inutilização realizada, porém ocorreu um erro ao gravar o protocolo " + protocolo + " no banco de dados", MsgBoxStyle.Exclamation)
                                Return True
                            End If

                        Else 'se o xml retornado não tiver cStat=102

                            Dim msgInut As String = xmlDoc2.GetElementsByTagName("xMotivo").Item(0).InnerText
                            NotifyIcon1.ShowBalloonTip(1000, "Nota Fiscal Eletrônica - Inutilização Erro: ", msgInut, ToolTipIcon.Error)

                            ' The reason, cut to 200 characters with apostrophes doubled, replaces
                            ' 'Aguardando', so the row stays out of the queue with its cause
                            ' visible.
                            If Not abreConexao_executa("update notafiscalinutilizacao set informacoes='" + Mid(msgInut, 1, 200).Replace("'", "''") + "' where idnota = " + CStr(idnotainutilizacao)) Then
                                MsgBox("Erro ao atualizar registro de erro de inutilização")
                            End If
                            Return False
                        End If
                    Else
                        MsgBox("Não foi possivel atualizar registro de inutilização")
                        Return False
                    End If
                Else
                    MsgBox("Não foi possivel assinar Xml Inutilização")
                    If Not abreConexao_executa("update notafiscalinutilizacao set informacoes='Não foi possivel assinar Xml Inutilização' where idnota = " + CStr(idnotainutilizacao)) Then
                        MsgBox("Erro ao atualizar registro de erro de inutilização")
                    End If
                    Return False
                End If

            End If

        Catch ex As Exception
            MsgBox("Erro ao enviar inutilização. Detalhes: " + ex.Message)
            ' If the failure happened before the row was read, idnotainutilizacao is still 0 and
            ' this update targets idnota 0.
            If Not abreConexao_executa("update notafiscalinutilizacao set informacoes='" + Mid(ex.Message, 1, 200).Replace("'", "''") + "' where idnota = " + CStr(idnotainutilizacao)) Then
                MsgBox("Erro ao atualizar registro de erro de inutilização")
            End If
            Return False
        End Try

    End Function


#End Region

End Class
