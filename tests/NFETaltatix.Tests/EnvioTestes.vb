''' <summary>
''' The jobs of the send timer (TimerEnvio_Tick): rows queued in the database, as the ERP queues
''' them, are picked up by the running program.
''' </summary>
Public Class EnvioTestes

    ''' <summary>
    ''' The NF-e namespace, set as the root namespace of every event and inutilization document
    ''' these tests build by hand.
    ''' </summary>
    Private Const NS As String = "http://www.portalfiscal.inf.br/nfe"

    Private Shared Function Evento(tpEvento As String, chave As String, detalhe As String) As String
        ' The Id is "ID", then the event type, the key and a fixed sequence "01", so a 6-digit
        ' type and a 44-digit key give 54 characters; nSeqEvento is always 1, so a test that sends
        ' a second event of the same note must rewrite both, as CartaDeCorrecaoEnviada does.
        ' cOrgao, tpAmb and CNPJ are fixed, and dhEvento takes the local clock with a fixed -03:00
        ' offset.
        Return "<envEvento xmlns=""" & NS & """ versao=""1.00""><idLote>1</idLote><evento versao=""1.00""><infEvento Id=""ID" & tpEvento & chave & "01"">" &
            "<cOrgao>35</cOrgao><tpAmb>1</tpAmb><CNPJ>11222333000181</CNPJ><chNFe>" & chave & "</chNFe><dhEvento>" & Format(Now, "yyyy-MM-ddTHH:mm:ss") & "-03:00</dhEvento>" &
            "<tpEvento>" & tpEvento & "</tpEvento><nSeqEvento>1</nSeqEvento><verEvento>1.00</verEvento><detEvento versao=""1.00"">" & detalhe & "</detEvento></infEvento></evento></envEvento>"
    End Function

    ''' <summary>The demo note's XML (stubs/dados.sql), as the ERP writes it into xml1.</summary>
    Private Shared Function NotaDemo() As String
        ' Without RegexOptions.Singleline the dot stops at a line break, so the NFe element must
        ' sit on one line of dados.sql; the greedy match runs from the first "<NFe " to the last
        ' "</NFe>" on that line.
        Return Text.RegularExpressions.Regex.Match(File.ReadAllText(Path.Combine(Raiz, "stubs", "dados.sql")), "<NFe .*</NFe>").Value
    End Function

    ''' <summary>Queues a note of series 1 for the send timer, as the ERP does.</summary>
    Private Shared Sub Enfileirar(idnota As Integer, xml1 As String)
        ' The file name pads idnota to six digits (20 gives NFE000020.XML), which is the name
        ' later checked under NFE\ENVIO. The row starts with situacao X, an empty key and receipt,
        ' and cancelado N; the tests then wait for situacao to move away from X.
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, chave, situacao, recibo, cancelado, xml1) values (" & idnota & ", 'NFE" & idnota.ToString("000000") & ".XML', 1, '', '', 'X', '', 'N', '" & xml1 & "')")
    End Sub

    <Fact>
    Public Sub NotaNaFilaEAutorizada()
        Dim nota = NotaAutorizada()
        Dim chave = CStr(nota("chave"))
        ' A key of 44 digits holds, in order, cUF (2), year and month (4), CNPJ (14), model (2)
        ' and series (3), so the 9-digit note number starts at offset 2+4+14+2+3 = 25; "000000001"
        ' is note number 1.
        Assert.Equal(44, chave.Length)
        Assert.Equal("000000001", chave.Substring(25, 9))
        Assert.NotEqual("", CStr(nota("protocolo")))
        Assert.Equal(1, CInt(Valor("select numnfe from notafiscal where idnota = 1")))
        ' At least 2 rather than exactly 2: Iniciar prepares the database once per run, and other
        ' tests in the run also take numbers from series 1.
        Assert.True(CInt(Valor("select numnfe from numnfe where serie = 1")) >= 2)
        ' The purchase linked to note 1 must carry the same key the note received.
        Assert.Equal(chave, CStr(Valor("select chavenfe from compra where idnotafiscal = 1")))
        Assert.True(File.Exists(Arquivo("NFE", "DANF", "CODIGOBARRA", "NFE000001.JPG")))
        Dim prot As New XmlDocument
        prot.Load(Arquivo("NFE", "ENVIO", "ASSINA", "PROT-NFE000001.XML"))
        ' The protocol file wraps the signed note in nfeProc, and its chNFe must match the key
        ' stored in the database.
        Assert.Equal("nfeProc", prot.DocumentElement.Name)
        Assert.Equal(chave, prot.GetElementsByTagName("chNFe")(0).InnerText)
    End Sub

    <Fact>
    Public Sub NotaRejeitadaFicaNComMotivo()
        ' Iniciar returns at once when the host is already up; otherwise it starts it and waits
        ' for the demo note to be authorized.
        Iniciar()
        Dim demo = NotaDemo()
        ' Only the state code changes, from 35 to 41; the test expects that alone to end in a
        ' rejection whose reason is stored in informacoes.
        Enfileirar(20, demo.Replace("<cUF>35</cUF>", "<cUF>41</cUF>"))
        Assert.True(Esperar(Function() CStr(Valor("select situacao from notafiscal where idnota = 20")) = "N"), String.Join(" | ", MensagensAteAgora()))
        Assert.Contains("Rejei", CStr(Valor("select informacoes from notafiscal where idnota = 20")))

        ' A note of the old layout (dEmi, no dhEmi) gets no key: it leaves the queue with the error and
        ' is neither signed nor sent.
        Enfileirar(21, Text.RegularExpressions.Regex.Replace(demo, "<dhEmi>(.{10})[^<]*</dhEmi>", "<dEmi>$1</dEmi>"))
        Assert.True(Esperar(Function() CStr(Valor("select situacao from notafiscal where idnota = 21")) = "N"), String.Join(" | ", MensagensAteAgora()))
        ' informacoes is read only once the send timer is enabled again, so the pass that handled
        ' note 21 has finished.
        Assert.True(Esperar(Function() Ui(Function() Principal.TimerEnvio.Enabled)))
        Assert.StartsWith("Erro ao realizar leitura/gravação do arquivo", CStr(Valor("select informacoes from notafiscal where idnota = 21")))
        ' Neither a signed copy under ASSINA nor a receipt under PROTOCOLO may exist for note 21.
        Assert.False(File.Exists(Arquivo("NFE", "ENVIO", "ASSINA", "NFE000021.XML")))
        Assert.False(File.Exists(Arquivo("NFE", "ENVIO", "PROTOCOLO", "Recibo-NFE000021.XML")))
    End Sub

    <Fact>
    Public Sub ConsultaDoReciboSemRespostaGuardaORecibo()
        NotaAutorizada()
        Dim configuracao = "NFeRetAutorizacao4_Producao"
        Dim endereco = CStr(Global.NFETaltatix.My.MySettings.Default(configuracao))
        Global.NFETaltatix.My.MySettings.Default(configuracao) = "http://localhost:1/fora-do-ar"
        Try
            ' The batch is received, then its receipt query finds no service: the note keeps the receipt.
            ' Its number (40) lies outside the range that the search of issued notes covers.
            Executar("update numnfe set numnfe = 40 where serie = 1")
            Enfileirar(22, NotaDemo())
            ' The exact text the program stores when the web service cannot be reached; Esperar
            ' gives up after its default 60 seconds.
            Assert.True(Esperar(Function() CStr(Valor("select informacoes from notafiscal where idnota = 22")) = "NÃO FOI POSSIVEL COMUNICAR COM O WEBSERVICE"), String.Join(" | ", MensagensAteAgora()))
            Assert.True(Esperar(Function() Ui(Function() Principal.TimerEnvio.Enabled)))
            ' A non-empty receipt shows the batch was accepted before the query failed.
            Assert.NotEqual("", CStr(Valor("select recibo from notafiscal where idnota = 22")))
            ' The automatic correction with no service keeps it as well.
            Clicar(Principal.btnCorrigirNotas)
            Assert.NotEqual("", CStr(Valor("select recibo from notafiscal where idnota = 22")))
        Finally
            Global.NFETaltatix.My.MySettings.Default(configuracao) = endereco
        End Try
        ' With the address restored, the same correction now gets the protocol and moves note 22
        ' to S; Clicar waits while a message box keeps the main window disabled.
        Clicar(Principal.btnCorrigirNotas)
        Assert.Equal("S", CStr(Valor("select situacao from notafiscal where idnota = 22")))
        Assert.NotEqual("", CStr(Valor("select protocolo from notafiscal where idnota = 22")))
    End Sub

    <Fact>
    Public Sub DuplicidadeVaiParaCorrecao()
        Dim chave = CStr(NotaAutorizada()("chave"))
        ' Note 3 reuses note 1's key and already carries a duplicate rejection in informacoes;
        ' with situacao X the send timer takes it up again, and the test expects it to end as S
        ' with a protocol.
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, situacao, recibo, cancelado, chave) values (3, 'NFE000003.XML', 1, 'Rejeicao: Duplicidade de NF-e', 'X', '', 'N', '" & chave & "')")
        Assert.True(Esperar(Function() CStr(Valor("select situacao from notafiscal where idnota = 3")) = "S"), String.Join(" | ", MensagensAteAgora()))
        Assert.NotEqual("", CStr(Valor("select protocolo from notafiscal where idnota = 3")))
    End Sub

    <Fact>
    Public Sub CancelamentoAceitoDevolveEstoque()
        Dim nota = NotaAutorizada()
        Dim chave = CStr(nota("chave"))
        ' A sale linked to note 1 with baixa S, so the cancellation has a sale to unlink and
        ' return to stock.
        Executar("insert into saida (nfe, baixa) values (1, 'S')")
        ' The reply's folder is missing: the authority has cancelled the note all the same.
        Dim retorno = Arquivo("NFE", "CANCELAMENTO", "RETORNO")
        ' Moving the reply folder away makes writing the authority's reply fail; the Finally puts
        ' it back so later tests find it.
        Directory.Move(retorno, retorno & ".FORA")
        Try
            ' Event 110111 carries the authorization protocol of note 1 and a justification;
            ' setting cancelado to S queues it for the send timer.
            Executar("update notafiscal set cancelado = 'S', XMLCancelamento = '" & Evento("110111", chave, "<descEvento>Cancelamento</descEvento><nProt>" & CStr(nota("protocolo")) & "</nProt><xJust>Cancelamento de teste da nota</xJust>") & "' where idnota = 1")
            Assert.True(Esperar(Function() CStr(Valor("select isnull(cancelamentoenviado,'') from notafiscal where idnota = 1")) = "S"), String.Join(" | ", MensagensAteAgora()))
        Finally
            Directory.Move(retorno & ".FORA", retorno)
        End Try
        Assert.StartsWith("ProtCanc:", CStr(Valor("select informacoes from notafiscal where idnota = 1")))
        ' Unlinking the sale from the note is the last thing the cancellation writes.
        Assert.True(Esperar(Function() CInt(Valor("select count(*) from saida where nfe = 1")) = 0), String.Join(" | ", MensagensAteAgora()))
        Assert.Contains("procEventoNFe", CStr(Valor("select XMLCancelamento from notafiscal where idnota = 1")))
        Assert.Equal("S", CStr(Valor("select cancelado from compra where numero = 500")))
        Assert.Equal(55D, CDec(Valor("select estoque from produto where codigo = 100")))
        Assert.Equal("S", CStr(Valor("select cancelado from entrada where idcompra = 500")))
        ' The sale inserted above is expected to end with nfe 0 and baixa N once it is unlinked.
        Assert.Equal("N", CStr(Valor("select baixa from saida where nfe = 0")))
        Assert.Equal(55D, CDec(Valor("select final from estoquedia where produto = 100")))

        ' The same cancellation again is refused: the note goes back to cancelado N with the reason.
        Executar("update notafiscal set cancelado = 'S', cancelamentoenviado = 'N', XMLCancelamento = '" & Evento("110111", chave, "<descEvento>Cancelamento</descEvento><nProt>" & CStr(nota("protocolo")) & "</nProt><xJust>Cancelamento de teste da nota</xJust>") & "' where idnota = 1")
        Assert.True(Esperar(Function() CStr(Valor("select cancelado from notafiscal where idnota = 1")) = "N"), String.Join(" | ", MensagensAteAgora()))
        Assert.Contains("Rejei", CStr(Valor("select informacoes from notafiscal where idnota = 1")))
    End Sub

    <Fact>
    Public Sub CartaDeCorrecaoEnviada()
        ' A note of its own: note 1 may be cancelled already, and a cancelled note takes no letter.
        ' Its number (60) lies outside the range that the search of issued notes covers.
        NotaAutorizada()
        Executar("update numnfe set numnfe = 60 where serie = 1")
        ' Note 23 comes from the demo XML and is numbered from the counter just set to 60.
        Enfileirar(23, NotaDemo())
        Assert.True(Esperar(Function() CStr(Valor("select situacao from notafiscal where idnota = 23")) = "S"), String.Join(" | ", MensagensAteAgora()))
        Dim chave = CStr(Valor("select chave from notafiscal where idnota = 23"))
        ' The letter file sits in NFE\CARTA under the name the row's nomearquivo gives; row 2
        ' names FALTA.XML, which is never written, so its situacao must report the missing file.
        File.WriteAllText(Arquivo("NFE", "CARTA", "CARTA1.XML"), Evento("110110", chave, "<descEvento>Carta de Correcao</descEvento><xCorrecao>Correcao do endereco do destinatario</xCorrecao><xCondUso>A Carta de Correcao e disciplinada pelo paragrafo 1o-A do art. 7o do Convenio S/N, de 15 de dezembro de 1970</xCondUso>"))
        Executar("insert into NOTAFISCALCARTACORRECAO (idcarta, sequencia, nomearquivo, chavedeacesso, situacao) values (1, 1, 'CARTA1.XML', '" & chave & "', 'X')")
        Executar("insert into NOTAFISCALCARTACORRECAO (idcarta, sequencia, nomearquivo, chavedeacesso, situacao) values (2, 2, 'FALTA.XML', '" & chave & "', 'X')")
        Assert.True(Esperar(Function() CStr(Valor("select situacao from NOTAFISCALCARTACORRECAO where idcarta = 1")) = "Enviada"), String.Join(" | ", MensagensAteAgora()))
        Assert.NotEqual("", CStr(Valor("select protocolo from NOTAFISCALCARTACORRECAO where idcarta = 1")))
        ' The protocol of an accepted letter is written next to it with the prefix PROT-.
        Assert.True(File.Exists(Arquivo("NFE", "CARTA", "PROT-CARTA1.XML")))
        Assert.True(Esperar(Function() CStr(Valor("select situacao from NOTAFISCALCARTACORRECAO where idcarta = 2")).StartsWith("Arquivo não encontrado")))

        ' A letter the authority refuses keeps its reason as the row's situacao.
        File.WriteAllText(Arquivo("NFE", "CARTA", "CARTA3.XML"), Evento("110110", chave, "<descEvento>Carta de Correcao</descEvento><xCorrecao>Curta</xCorrecao><xCondUso>A Carta de Correcao e disciplinada pelo paragrafo 1o-A do art. 7o do Convenio S/N, de 15 de dezembro de 1970</xCondUso>").Replace("110110" & chave & "01", "110110" & chave & "02").Replace("<nSeqEvento>1</nSeqEvento>", "<nSeqEvento>2</nSeqEvento>"))
        Executar("insert into NOTAFISCALCARTACORRECAO (idcarta, sequencia, nomearquivo, chavedeacesso, situacao) values (3, 3, 'CARTA3.XML', '" & chave & "', 'X')")
        Assert.True(Esperar(Function() CStr(Valor("select situacao from NOTAFISCALCARTACORRECAO where idcarta = 3")).StartsWith("Rejei")), String.Join(" | ", MensagensAteAgora()))
        ' A refused letter keeps no protocol; isnull turns a null one into an empty string for the
        ' comparison.
        Assert.Equal("", CStr(Valor("select isnull(protocolo,'') from NOTAFISCALCARTACORRECAO where idcarta = 3")))
    End Sub

    <Fact>
    Public Sub InutilizacaoHomologadaAjustaContador()
        Iniciar()
        File.WriteAllText(Arquivo("NFE", "INUTILIZACAO", "INUT1.XML"),
            "<inutNFe xmlns=""" & NS & """ versao=""4.00""><infInut Id=""ID35" & Format(Now, "yy") & "1122233300018155002000000010000000020""><tpAmb>1</tpAmb><xServ>INUTILIZAR</xServ><cUF>35</cUF><ano>" & Format(Now, "yy") & "</ano>" &
            "<CNPJ>11222333000181</CNPJ><mod>55</mod><serie>2</serie><nNFIni>10</nNFIni><nNFFin>20</nNFFin><xJust>Numeracao pulada por falha no sistema</xJust></infInut></inutNFe>")
        ' Series 2 starts with its counter at 10, the first number of the range.
        Executar("insert into numnfe (serie, numnfe) values (2, 10)")
        Executar("insert into notafiscalinutilizacao (idnota, nomearquivo, final) values (1, 'INUT1.XML', 20)")
        ' The protocol file is the last thing a confirmed range writes.
        Assert.True(Esperar(Function() File.Exists(Arquivo("NFE", "INUTILIZACAO", "PROT-INUT1.XML"))), String.Join(" | ", MensagensAteAgora()))
        Assert.NotEqual("", CStr(Valor("select isnull(protocolo,'') from notafiscalinutilizacao where idnota = 1")))
        Assert.Equal("Confirmada a Inutilização", CStr(Valor("select informacoes from notafiscalinutilizacao where idnota = 1")))
        ' A confirmed range moves the counter past its end: final 20 plus 1 gives 21.
        Assert.Equal(21, CInt(Valor("select numnfe from numnfe where serie = 2")))

        ' The same range again is refused: the reason is stored and the counter stays.
        File.Copy(Arquivo("NFE", "INUTILIZACAO", "INUT1.XML"), Arquivo("NFE", "INUTILIZACAO", "INUT2.XML"))
        Dim repetida As New XmlDocument
        repetida.Load(Arquivo("NFE", "INUTILIZACAO", "INUT2.XML"))
        ' The root's last child is dropped from the copy before it is queued as request 2.
        repetida.DocumentElement.RemoveChild(repetida.DocumentElement.LastChild)
        repetida.Save(Arquivo("NFE", "INUTILIZACAO", "INUT2.XML"))
        Executar("insert into notafiscalinutilizacao (idnota, nomearquivo, final) values (2, 'INUT2.XML', 20)")
        ' 'Aguardando' is written before the answer is read, and the reason after it.
        Assert.True(Esperar(Function() Not {"", "Aguardando"}.Contains(CStr(Valor("select isnull(informacoes,'') from notafiscalinutilizacao where idnota = 2")))), String.Join(" | ", MensagensAteAgora()))
        Assert.Contains("Rejei", CStr(Valor("select informacoes from notafiscalinutilizacao where idnota = 2")))
        ' The refused request leaves the counter at 21, as the first request set it.
        Assert.Equal(21, CInt(Valor("select numnfe from numnfe where serie = 2")))
    End Sub

    <Fact>
    Public Sub CodigosDeBarrasAuxiliares()
        Iniciar()
        ' Note 5 goes in already authorized (situacao S) with a key and an extra barcode value, so
        ' only the barcode images are left for the timer to write.
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, situacao, chave, pdf_fsda, codigobarraadicional) values (5, 'NFE000005.XML', 1, '', 'S', '35261211222333000181550010000000051000101305', 'N', '3512345678901234')")
        ' The extra code's image is named AUX followed by that code, and the note's own image
        ' takes the note's file name with .JPG.
        Assert.True(Esperar(Function() File.Exists(Arquivo("NFE", "DANF", "CODIGOBARRA", "AUX3512345678901234.JPG")) AndAlso File.Exists(Arquivo("NFE", "DANF", "CODIGOBARRA", "NFE000005.JPG"))), String.Join(" | ", MensagensAteAgora()))
    End Sub

    <Fact>
    Public Sub DownloadDeNotaRecebida()
        Iniciar()
        Dim chave = "35261245872136000120550010000045211703159422"
        ' Operation 1 on a key with situacao X queues a download; the row is found by
        ' nomefornecedor, which also prefixes the saved file's name.
        Executar("insert into downloadnfe (chave, situacao, nomefornecedor, operacao) values ('" & chave & "', 'X', 'DISTRIBUIDORA', 1)")
        Assert.True(Esperar(Function() CStr(Valor("select situacao from downloadnfe where nomefornecedor = 'DISTRIBUIDORA'")) <> "X"), String.Join(" | ", MensagensAteAgora()))
        Dim r = Tabela("select situacao, protEventConfirmacao, xmlnfe, motivo from downloadnfe where nomefornecedor = 'DISTRIBUIDORA'").Rows(0)
        ' motivo is the failure message, so a refusal shows its reason.
        Assert.True(CStr(r("situacao")) = "S", CStr(r("motivo")))
        Assert.NotEqual("", CStr(r("protEventConfirmacao")))
        Assert.Contains(chave, CStr(r("xmlnfe")))
        Assert.True(File.Exists(Arquivo("NFE", "ENTRADA", "DOWNLOADSNFE", "DISTRIBUIDORA-" & chave & ".xml")))

        ' A key the national environment does not hold: nothing found (137), row N with the reason.
        Executar("insert into downloadnfe (chave, situacao, nomefornecedor, operacao, protEventConfirmacao) values ('35261245872136000120550010000099991000000017', 'X', 'OUTRO', 1, '1')")
        Assert.True(Esperar(Function() CStr(Valor("select situacao from downloadnfe where nomefornecedor = 'OUTRO'")) = "N"))
        Assert.Contains("Nenhum documento localizado", CStr(Valor("select motivo from downloadnfe where nomefornecedor = 'OUTRO'")))
    End Sub

    <Fact>
    Public Sub EmHomologacaoPelasReferenciasDoAmbienteNacional()
        Iniciar()
        Dim chave = "41261278301452000109550010000880121135724683"
        Try
            ' The selection is changed on the UI thread and set back to 0 in Finally, since the
            ' main form is shared by every test in the run.
            Ui(Sub() Principal.TAmbiente.SelectedIndex = 1)
            Executar("insert into downloadnfe (chave, situacao, nomefornecedor, operacao) values ('" & chave & "', 'X', 'METALURGICA', 1)")
            Assert.True(Esperar(Function() CStr(Valor("select situacao from downloadnfe where nomefornecedor = 'METALURGICA'")) <> "X"), String.Join(" | ", MensagensAteAgora()))
        Finally
            Ui(Sub() Principal.TAmbiente.SelectedIndex = 0)
        End Try
        ' The row is checked after the Finally, once the selection is back to 0, because the
        ' download already finished while index 1 was selected.
        Assert.Equal("S", CStr(Valor("select situacao from downloadnfe where nomefornecedor = 'METALURGICA'")))
        Assert.True(File.Exists(Arquivo("NFE", "ENTRADA", "DOWNLOADSNFE", "METALURGICA-" & chave & ".xml")))
    End Sub
End Class
