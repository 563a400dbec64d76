''' <summary>
''' Drives the main form's start-up and checks what it leaves behind: the state and CGC read from
''' the company row, the certificate loaded with its private key, the download timer switched on and
''' its folder created. A second test breaks start-up on purpose and checks the message shown, and a
''' third traces an access key.
''' </summary>
Public Class InicioTestes

    <Fact>
    Public Sub InicioLeUdlEmpresaECertificado()
        Iniciar()
        Dim f = Principal
        Assert.True(Ui(Function() f.TUF.Text) = "SP", String.Join(" | ", MensagensAteAgora()))
        Assert.Equal(35, CodigoDoEstado)
        Assert.Equal("11222333000181", CGC)
        Assert.Contains("11222333000181", Ui(Function() f.txtcertificado.Text))
        Assert.True(ocertificadoGlobal.HasPrivateKey)
        Assert.NotNull(ws)
        Assert.True(Ui(Function() f.TimeDownload.Enabled))
        Assert.True(Directory.Exists(Arquivo("nfe", "entrada", "downloadsnfe")))
    End Sub

    <Fact>
    Public Sub SemUdlOuSemEmpresaAvisa()
        Iniciar()
        Dim udl = Path.Combine(Path.GetDirectoryName(GetType(FrmPrincipal).Assembly.Location), "TALTATIX.UDL")
        ' Renaming the connection file makes the load fail, and the Finally puts it back so later
        ' tests can still start.
        File.Move(udl, udl & ".bak")
        Try
            Ui(Sub() Chamar(Principal, "Form1_Load", Principal, EventArgs.Empty))
            Assert.Equal("Arquivo taltatix.udl não encontrado.", UltimaMensagem().Trim)
        Finally
            File.Move(udl & ".bak", udl)
        End Try
        ' With the only company row moved to machine 2, the load finds nothing for machine 1.
        Executar("update empresa set nromaquina = 2")
        Try
            Ui(Sub() Chamar(Principal, "Form1_Load", Principal, EventArgs.Empty))
            Assert.Equal("Nenhum registro encontrado para Maquina NRO: 1 na tabela empresa", UltimaMensagem().Trim)
        Finally
            Executar("update empresa set nromaquina = 1")
        End Try
    End Sub

    <Fact>
    Public Sub ChaveDeAcessoTem44DigitosEDigitoVerificadorModulo11()
        Iniciar()
        Dim r = Ui(Function() Principal.geraChaveDV("00002026", 1, "1", "15/12/2026"))
        ' Traced, the key is state 35, year and month 2612 from the date, the CGC, model 55,
        ' series and number, then the code 00002026 and check digit 4, which r(0, 1) also returns
        ' alone.
        Assert.Equal("35261211222333000181550010000000011000020264", r(0, 0))
        Assert.Equal("4", r(0, 1))
        Assert.Throws(Of Exception)(Function() Principal.geraChaveDV("00002026", 1, "1", "31/02/2026"))
    End Sub
End Class
