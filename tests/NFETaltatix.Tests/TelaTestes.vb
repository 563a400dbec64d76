''' <summary>
''' The jobs a user starts from the main window, through its own buttons and the forms they open.
''' </summary>
Public Class TelaTestes

    ''' <summary>
    ''' These are keys of two supplier notes known to the services. The first is consulted and typed
    ''' during manual correction, and the second is picked in the download grid.
    ''' </summary>
    Private Const ChaveFornecedor1 As String = "35261245872136000120550010000045211703159422"
    Private Const ChaveFornecedor2 As String = "41261278301452000109550010000880121135724683"

    ''' <summary>
    ''' AoAbrir answers each dialog opened during acao. The Finally clears it so that a failing
    ''' assertion never leaves a handler for the next test. The cancel case passes Nothing, and the
    ''' click then ends with the no-certificate message.
    ''' </summary>
    Private Shared Sub ComDialogos(resposta As Action(Of Form), acao As Action)
        AoAbrir = resposta
        Try
            acao()
        Finally
            AoAbrir = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub CertificadoEscolhidoEGravadoCancelarAvisa()
        Iniciar()
        ' A stored name that matches nothing forces the picker. OK takes the test certificate,
        ' whose subject then goes to the empresa row and the text box.
        Executar("update empresa set nomecertificado = 'CN=OUTRO'")
        ComDialogos(Sub(f) Clicar(f, "OK"), Sub() Clicar(Principal.btnAdicionarCertificado))
        Dim sujeito = ocertificadoGlobal.SubjectName.Name
        Assert.Contains("11222333000181", sujeito)
        Assert.Equal(sujeito, CStr(Valor("select nomecertificado from empresa where nromaquina = 1")))
        Assert.Equal(sujeito, Ui(Function() Principal.txtcertificado.Text))

        ComDialogos(Nothing, Sub() Clicar(Principal.btnAdicionarCertificado))
        Assert.StartsWith("Nenhum certificado digital foi selecionado", UltimaMensagem().Trim)

        ' A stored name the store does not hold: the picker opens at start-up too.
        Dim escolheu = False
        ComDialogos(Sub(f) Clicar(f, "OK"), Sub() escolheu = Ui(Function() Principal.SelecionarCertificado("CN=OUTRO")))
        ' True means the picker returned a choice, after a warning that the stored name was not
        ' found.
        Assert.True(escolheu)
        Assert.Contains("Certificado não encontrado", String.Join(" | ", MensagensAteAgora()))
    End Sub

    <Fact>
    Public Sub AmbienteVaiNoTpAmbDoStatus()
        Iniciar()
        Try
            ' Index 1 gives tpAmb 2. The Finally restores index 0 so other tests send tpAmb 1.
            Ui(Sub() Principal.TAmbiente.SelectedIndex = 1)
            Assert.Equal(2, TipoDoAmbiente)
            Clicar(Principal.btnVerificar)
            Assert.Equal("Serviço em Operação", Ui(Function() Principal.TextBox1.Text))
            Dim status As New XmlDocument
            ' The saved reply carries cStat 107 and tpAmb 2, which shows that the combo's choice
            ' reached the request.
            status.Load(Arquivo("ultimoStatusServico.xml"))
            Assert.Equal("107", status.GetElementsByTagName("cStat")(0).InnerText)
            Assert.Equal("2", status.GetElementsByTagName("tpAmb")(0).InnerText)
        Finally
            Ui(Sub() Principal.TAmbiente.SelectedIndex = 0)
        End Try
        Assert.Equal(1, TipoDoAmbiente)
    End Sub

    <Fact>
    Public Sub ConsultaDaNotaPelaChave()
        Iniciar()
        Ui(Sub() Principal.txtChaveNFE.Text = ChaveFornecedor1)
        Clicar(Principal.btnconsulta)
        ' A full 44-digit key fills status, protocol and date. The 4-digit key below is refused
        ' with a message instead.
        Assert.Equal("Autorizado o uso da NF-e", Ui(Function() Principal.txtCstatus.Text))
        Assert.NotEqual("", Ui(Function() Principal.txtprotocolo.Text))
        Assert.NotEqual("", Ui(Function() Principal.txtData.Text))

        Ui(Sub() Principal.txtChaveNFE.Text = "3526")
        Clicar(Principal.btnconsulta)
        Assert.Equal("Chave inválida", UltimaMensagem().Trim)
    End Sub

    <Fact>
    Public Sub CodigoDeBarrasDaChave()
        Iniciar()
        ' The row ties the key to file nfe000007.xml, and the image takes the same name,
        ' upper-cased, with a JPG extension.
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, situacao, chave) values (7, 'nfe000007.xml', 1, '', 'S', '35261211222333000181550010000000071000141701')")
        Ui(Sub() Principal.txtChaveNFE.Text = "35261211222333000181550010000000071000141701")
        Clicar(Principal.btnGerarCodBarras)
        Assert.True(File.Exists(Arquivo("NFE", "DANF", "CODIGOBARRA", "NFE000007.JPG")), UltimaMensagem())
        Using img = Drawing.Image.FromStream(New MemoryStream(File.ReadAllBytes(Arquivo("NFE", "DANF", "CODIGOBARRA", "NFE000007.JPG"))))
            ' The bar code is drawn 40 pixels high.
            Assert.Equal(40, img.Height)
        End Using

        Ui(Sub() Principal.txtChaveNFE.Text = "")
        Clicar(Principal.btnGerarCodBarras)
        ' An empty key is refused with a message about the blank field.
        Assert.Contains("branco", UltimaMensagem())
    End Sub

    <Fact>
    Public Sub ValidacaoListaErrosDoSchema()
        Iniciar()
        Dim valida = Path.Combine(Raiz, "stubs", "Sefaz", "notas", "fornecedor1-procNFe.xml")
        Dim invalida = Path.Combine(Path.GetTempPath(), "sem-emit.xml")
        ' Removing the emit block from a valid file gives a document whose schema errors name
        ' emit.
        File.WriteAllText(invalida, Text.RegularExpressions.Regex.Replace(File.ReadAllText(valida), "<emit>.*</emit>", ""))
        Ui(Sub() Principal.TextBox2.Text = valida)
        Clicar(Principal.btnValidar)
        ' A valid file leaves the error list empty.
        Assert.Equal("", Ui(Function() Principal.lstValida.Text))
        Ui(Sub() Principal.TextBox2.Text = invalida)
        Clicar(Principal.btnValidar)
        ' After validating the bad file, Button9 shows the result group with the error list, and
        ' FechaResultado hides it again.
        Clicar(Principal.Button9)
        Assert.Contains("emit", Ui(Function() Principal.lstValida.Text))
        Assert.True(Ui(Function() Principal.GroupResultado.Visible))
        ' The list lies inside its group, where the errors can be read.
        Assert.True(Ui(Function() Principal.GroupResultado.ClientRectangle.Contains(Principal.lstValida.Bounds)))
        Clicar(Principal.FechaResultado)
        Assert.False(Ui(Function() Principal.GroupResultado.Visible))
    End Sub

    <Fact>
    Public Sub CorrecaoAutomaticaPeloRecibo()
        ' This receipt draws a rejection. The note stays N, its receipt is cleared and the
        ' rejection text goes into informacoes, so it can be sent again.
        Dim nota = NotaAutorizada()
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, chave, situacao, recibo, protocolo) values (9, 'NFE000009.XML', 1, '', '', 'N', '350000000000999', '')")
        Clicar(Principal.btnCorrigirNotas)
        Assert.Equal("N", CStr(Valor("select situacao from notafiscal where idnota = 9")))
        Assert.Equal("", CStr(Valor("select recibo from notafiscal where idnota = 9")))
        Assert.Contains("Rejei", CStr(Valor("select informacoes from notafiscal where idnota = 9")))

        ' The note's signed file, and a longer protocol file left by an earlier run, which the new one replaces.
        File.Copy(Arquivo("NFE", "ENVIO", "ASSINA", "NFE000001.XML"), Arquivo("NFE", "ENVIO", "ASSINA", "NFE000006.XML"), True)
        File.WriteAllText(Arquivo("NFE", "ENVIO", "ASSINA", "PROT-NFE000006.XML"),
                          File.ReadAllText(Arquivo("NFE", "ENVIO", "ASSINA", "PROT-NFE000001.XML")).Replace("</nfeProc>", "<!-- " & New String("x"c, 2000) & " --></nfeProc>"))
        ' Note 6 reuses the authorized note's receipt. The correction fetches that protocol, sets
        ' S, copies key and number, and rewrites PROT-NFE000006.XML.
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, chave, situacao, recibo, protocolo) values (6, 'NFE000006.XML', 1, '', '', 'N', '" & CStr(nota("recibo")) & "', '')")
        Clicar(Principal.btnCorrigirNotas)
        Dim r = Tabela("select situacao, chave, numnfe, protocolo from notafiscal where idnota = 6").Rows(0)
        Assert.Equal("S", CStr(r("situacao")))
        Assert.Equal(CStr(nota("chave")), CStr(r("chave")))
        Assert.Equal(1, CInt(r("numnfe")))
        Assert.NotEqual("", CStr(r("protocolo")))
        Dim prot As New XmlDocument
        prot.Load(Arquivo("NFE", "ENVIO", "ASSINA", "PROT-NFE000006.XML"))
        ' Had the longer old file not been truncated, its 2000-character tail would remain after
        ' the new root and this load would fail.
        Assert.Equal(CStr(r("protocolo")), prot.GetElementsByTagName("nProt")(0).InnerText)
    End Sub

    <Fact>
    Public Sub CorrecaoManualComSenhaDoDia()
        Iniciar()
        ' The day password is 35 plus the day followed by 17 plus the month. On 15 December that
        ' is 50 and 29, giving 5029.
        Dim senha = CStr(35 + Now.Day) & CStr(17 + Now.Month)
        ' Two unsent notes, 8 and 10, each tied to a purchase, fill the correction grid. Column 1
        ' of the grid holds their idnota.
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, chave, situacao, recibo) values (8, 'NFE000008.XML', 1, '', '', 'N', '')")
        Executar("insert into compra (numero, idnotafiscal, mtforn, mtfisc) values (800, 8, 10, 'PEDIDO 800')")
        Executar("insert into notafiscal (idnota, nomearquivo, serie, informacoes, chave, situacao, recibo) values (10, 'NFE000010.XML', 1, '', '', 'N', '')")
        Executar("insert into compra (numero, idnotafiscal, mtforn, mtfisc) values (1000, 10, 10, 'PEDIDO 1000')")
        Dim chaveDigitada = ChaveFornecedor1
        Dim escolher = 8
        Dim marcadaPeloCabecalho = True
        ' One handler answers every dialog of the flow. The password form gets senha, the grid
        ' gets the row chosen by escolher, and any other form is the key prompt, whose first text
        ' box takes chaveDigitada.
        Dim resposta = Sub(f As Form)
                           If TypeOf f Is frmSenha Then
                               DirectCast(f, frmSenha).txtsenha.Text = senha
                               Clicar(f, "OK")
                           ElseIf TypeOf f Is frmCorrecaoNotas Then
                               Dim c = DirectCast(f, frmCorrecaoNotas)
                               ' A click on the check column's header, as the grid reports it on Windows (row -1).
                               Chamar(c, "dgvnfe_CellClick", c.dgvnfe, New DataGridViewCellEventArgs(0, -1))
                               ' A header click reports row -1. No row may become ticked by it, so
                               ' it must not toggle any cell.
                               marcadaPeloCabecalho = c.dgvnfe.Rows.Cast(Of DataGridViewRow).Any(Function(l) CInt(l.Cells(0).Value) = 1)
                               For Each linha As DataGridViewRow In c.dgvnfe.Rows
                                   ' With escolher at 0 no row matches, which leads to the
                                   ' no-selection message.
                                   If CInt(linha.Cells(1).Value) = escolher Then linha.Cells(0).Value = 1
                               Next
                               c.btncorrigir.PerformClick()
                               f.Close()
                           Else
                               Controles(f).OfType(Of TextBox).First().Text = chaveDigitada
                               Clicar(f, "OK")
                           End If
                       End Sub
        ComDialogos(resposta, Sub() Clicar(Principal.btnCManual))
        Assert.Equal("S", CStr(Valor("select situacao from notafiscal where idnota = 8")))
        Assert.Equal(ChaveFornecedor1, CStr(Valor("select chave from notafiscal where idnota = 8")))
        Assert.False(marcadaPeloCabecalho)

        ' Each later run breaks one input in turn: a three-digit key with note 10, then no row,
        ' then a wrong password. Each ends on its own message.
        chaveDigitada = "123"
        escolher = 10
        ComDialogos(resposta, Sub() Clicar(Principal.btnCManual))
        Assert.Equal("Chave inválida", UltimaMensagem().Trim)
        escolher = 0
        ComDialogos(resposta, Sub() Clicar(Principal.btnCManual))
        Assert.Equal("Nenhuma Nfe Selecionada", UltimaMensagem().Trim)
        senha = "0000"
        ComDialogos(resposta, Sub() Clicar(Principal.btnCManual))
        Assert.Equal("Senha invalida", UltimaMensagem().Trim)
    End Sub

    <Fact>
    Public Sub AlterarNumeroComSenhas()
        Iniciar()
        Dim numero = "50"
        ' The restricted password is derived from the CGC, and the handler tells the prompts apart
        ' by their label text.
        Dim restrita = Ui(Function() Principal.CalculaSenhaSuperRestrita(CGC))
        Dim resposta = Sub(f As Form)
                           Dim m = DirectCast(f, MaskedInputBoxForm)
                           Select Case m.lblinfo.Text
                               Case "Digite a senha super restrita" : m.txtvalor.Text = restrita
                               Case "Informa o Numero Nfe" : m.txtvalor.Text = numero
                               Case "Digite a senha do operador" : m.txtvalor.Text = "1234"
                               ' Any other prompt gets 1, and the log row is then found with
                               ' operador = 1.
                               Case Else : m.txtvalor.Text = "1"
                           End Select
                           Clicar(f, "OK")
                       End Sub
        ' A non-numeric number with a correct password gives the value message. With both wrong,
        ' the password message wins, so the password is checked first. Only the third run, with
        ' both correct, sets series 1 to 50 and logs it.
        numero = "cinquenta"
        ComDialogos(resposta, Sub() Clicar(Principal.btnAlterarnroNfe))
        Assert.Equal("valor inválido", UltimaMensagem().Trim)
        restrita = "9999"
        ComDialogos(resposta, Sub() Clicar(Principal.btnAlterarnroNfe))
        Assert.Equal("Senha invalida", UltimaMensagem().Trim)

        restrita = Ui(Function() Principal.CalculaSenhaSuperRestrita(CGC))
        numero = "50"
        ComDialogos(resposta, Sub() Clicar(Principal.btnAlterarnroNfe))
        Assert.Equal(50, CInt(Valor("select numnfe from numnfe where serie = 1")))
        Assert.Contains("para 50", CStr(Valor("select descricao from logoperacional where operador = 1")))

        ' The form then closes itself, which asks whether to end the program (answered No).
        Assert.True(Esperar(Function() UltimaMensagem().StartsWith("Deseja encerrar"), 10))
    End Sub

    <Fact>
    Public Sub PesquisaDasNotasEmitidas()
        Dim nota = NotaAutorizada()
        Dim chave = CStr(nota("chave"))
        Dim linhas As New List(Of String)
        ' Year and month come from the key. Characters 2 and 3 give 26, so 2026, and characters 4
        ' and 5 give the month, whose leading zero CInt drops.
        Dim ano = "20" & chave.Substring(2, 2)
        ComDialogos(Sub(f)
                        Dim p = DirectCast(f, frmpoesquisa)
                        p.txtano.Text = ano
                        p.txtmes.Text = CStr(CInt(chave.Substring(4, 2)))
                        p.txtserie.Text = "1"
                        p.btnpesquisa.PerformClick()
                        For Each l As DataGridViewRow In p.dgvNfe.Rows
                            linhas.Add(String.Join(";", l.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value))))
                        Next
                        f.Close()
                    End Sub, Sub() Clicar(Principal.btnPesquisa))
        ' Exactly one row appears: number, key and protocol joined by semicolons.
        Assert.Equal({"1;" & chave & ";" & CStr(nota("protocolo"))}, linhas.ToArray())

        LimparMensagens()
        ComDialogos(Sub(f)
                        Dim p = DirectCast(f, frmpoesquisa)
                        p.txtano.Text = "ano"
                        p.txtmes.Text = "13"
                        p.txtnrofinal.Text = "0"
                        p.btnpesquisa.PerformClick()
                        f.Close()
                    End Sub, Sub() Clicar(Principal.btnPesquisa))
        ' One search reports all three bad fields in this order. Distinct keeps each message once.
        Assert.Equal({"Ano inválido", "Mês inválido", "Nro final inválido"}, MensagensAteAgora().Select(Function(m) m.Trim).Distinct().ToArray())
    End Sub

    <Fact>
    Public Sub NotasRecebidasPorNsu()
        Iniciar()
        ' The interval is 900000 ms, which is 15 minutes. The tick is raised directly rather than
        ' waited for, and it stores two documents with an NSU.
        Assert.Equal(900000, Ui(Function() Principal.TimeDownload.Interval))
        Ui(Sub() Chamar(Principal, "TimeDownload_Tick", Principal, EventArgs.Empty))
        Assert.Equal(2, CInt(Valor("select count(*) from downloadnfe where nsu > 0")))

        Dim linhas = 0
        ComDialogos(Sub(f)
                        Dim c = DirectCast(f, frmConsultar)
                        c.txtdataInicio.Text = "01/01/2000"
                        c.txtDataFinal.Text = Format(Now.AddDays(1), "dd/MM/yyyy")
                        c.btnConsultar.PerformClick()
                        linhas = c.dgvConsulta.Rows.Count
                        c.dgvConsulta.ClearSelection()
                        ' Column 9 holds the key, and only the second supplier's row is selected
                        ' before the download.
                        c.dgvConsulta.Rows.Cast(Of DataGridViewRow).First(Function(l) CStr(l.Cells(9).Value) = ChaveFornecedor2).Selected = True
                        c.btnDownload.PerformClick()
                        c.txtdataInicio.Text = ""
                        ' Clearing the start date makes the second query fail with the date
                        ' message checked last.
                        c.btnConsultar.PerformClick()
                        f.Close()
                    End Sub, Sub() Clicar(Principal.Button1))
        Assert.Equal(2, linhas)
        ' The download changes the existing NSU row instead of adding one, and sets its operacao
        ' to 1.
        Assert.Equal(2, CInt(Valor("select count(*) from downloadnfe where nsu > 0")))
        Assert.Equal(1, CInt(Valor("select operacao from downloadnfe where nsu > 0 and chave = '" & ChaveFornecedor2 & "'")))
        Assert.Equal("Data início inválida.", UltimaMensagem().Trim)
    End Sub

    <Fact>
    Public Sub ExportaXmlAutorizadosDoPeriodo()
        NotaAutorizada()
        Dim destino = Path.Combine(Path.GetTempPath(), "exportados")
        Directory.CreateDirectory(destino)
        ' Yesterday to today covers the authorized note, so its protocol file PROT-NFE000001.XML
        ' is copied to the folder.
        Dim inicio = Format(Now.AddDays(-1), "dd/MM/yyyy")
        ComDialogos(Sub(f)
                        Dim e = DirectCast(f, frmexportarxml)
                        e.txtdataInicio.Text = inicio
                        e.txtDataFinal.Text = Format(Now, "dd/MM/yyyy")
                        e.txtPasta.Text = destino
                        e.btnExportar.PerformClick()
                        f.Close()
                    End Sub, Sub() Clicar(Principal.exportarxml))
        Assert.True(File.Exists(Path.Combine(destino, "PROT-NFE000001.XML")), UltimaMensagem())
        Assert.StartsWith("Arquivos XML exportados: ", UltimaMensagem().Trim)

        ' A blank start date is refused with the same message the download form gives.
        inicio = ""
        ComDialogos(Sub(f)
                        Dim e = DirectCast(f, frmexportarxml)
                        e.txtdataInicio.Text = inicio
                        e.btnExportar.PerformClick()
                        f.Close()
                    End Sub, Sub() Clicar(Principal.exportarxml))
        Assert.Equal("Data início inválida.", UltimaMensagem().Trim)
    End Sub

    <Fact>
    Public Sub FecharMinimizarEIconeDaBandeja()
        Iniciar()
        Ui(Sub() Principal.Show())
        LimparMensagens()
        ' Close asks whether to end the program. With that answered No, the form is only hidden,
        ' as the wait below shows.
        Ui(Sub() Principal.Close())
        Assert.True(Esperar(Function() Not Ui(Function() Principal.Visible), 10))
        Assert.StartsWith("Deseja encerrar o Programa de Envio da NFE?", UltimaMensagem().Trim)
        ' A click on the tray icon shows the form again.
        Ui(Sub() Chamar(Principal, "NotifyIcon1_Click", Principal, EventArgs.Empty))
        Assert.True(Ui(Function() Principal.Visible))
        ' Minimizing hides the form as well.
        Ui(Sub() Principal.WindowState = FormWindowState.Minimized)
        Assert.True(Esperar(Function() Not Ui(Function() Principal.Visible), 10))
        Ui(Sub() Chamar(Principal, "NotifyIcon1_Click", Principal, EventArgs.Empty))
        ' Under Mono the Show of a minimized form raises Resize while still minimized, which hides it
        ' again; the click still brings it back to Normal, and the next click shows it.
        Assert.True(Esperar(Function() Ui(Function() Principal.WindowState = FormWindowState.Normal), 10))
    End Sub
End Class
