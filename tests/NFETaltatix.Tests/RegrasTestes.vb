Imports System.Security.Cryptography.Xml

''' <summary>
''' The rules the jobs rest on: Module1's conversions and database calls, and the signature.
''' </summary>
Public Class RegrasTestes

    <Fact>
    Public Sub CodigoDaUfSoParaSiglasConhecidas()
        Assert.Equal("35", CODUF("SP"))
        Assert.Equal("53", CODUF("DF"))
        ' Unknown or lower-case siglas come back unchanged, and an empty one stays empty.
        Assert.Equal("sp", CODUF("sp"))
        Assert.Equal("", CODUF(""))
    End Sub

    <Fact>
    Public Sub ColocaZeroCompletaOuCortaAEsquerda()
        ' The input is trimmed before padding, and a longer value keeps its rightmost digits, so
        ' 1234567 cut to 4 gives 4567.
        Assert.Equal("000123", COLOCAZERO(" 123 ", 6))
        Assert.Equal("4567", COLOCAZERO("1234567", 4))
    End Sub

    <Fact>
    Public Sub GZipIdaEVolta()
        Dim texto = "<resNFe>ação</resNFe>"
        Assert.Equal(texto, Text.Encoding.UTF8.GetString(DecompressGZip(CompressGZip(texto, Text.Encoding.UTF8))))
        ' The one-argument overload round-trips only when read back with Encoding.Unicode, so
        ' UTF-16 is its default.
        Assert.Equal(texto, Text.Encoding.Unicode.GetString(DecompressGZip(CompressGZip(texto))))
    End Sub

    <Fact>
    Public Sub ExecutaVerdadeiroSoQuandoUmaLinhaMuda()
        Iniciar()
        Executar("insert into clientes (codigo, nome) values (90, 'A')")
        Assert.True(abreConexao_executa("update clientes set nome = 'B' where codigo = 90"))
        ' When no row matches, the call returns False. Only a failing statement throws, and its
        ' message carries this prefix.
        Assert.False(abreConexao_executa("update clientes set nome = 'B' where codigo = -1"))
        Dim ex = Assert.Throws(Of Exception)(Function() abreConexao_executa("update tabela_que_nao_existe set x = 1"))
        Assert.StartsWith("Erro ao executar abreconexao_executa. Detalhes: ", ex.Message)
    End Sub

    <Fact>
    Public Sub BancoRecarregaODataSetEEmbrulhaAFalha()
        Iniciar()
        Dim ds As New DataSet
        Banco("select estado, cgc from empresa", ds)
        ' A second call replaces the first table instead of adding one, so only the vendas column
        ' remains.
        Banco("select codigo from vendas", ds)
        Assert.Equal(1, ds.Tables.Count)
        Assert.Equal("codigo", ds.Tables(0).Columns(0).ColumnName)
        Assert.Equal(1, CInt(ds.Tables(0).Rows(0)(0)))
        Dim ex = Assert.Throws(Of Exception)(Sub() Banco("select x from tabela_que_nao_existe", ds))
        ' Any failure, even a missing table, is reported with this connection-failure prefix.
        Assert.StartsWith("Não foi possível se conectar ao servidor: ", ex.Message)
    End Sub

    <Fact>
    Public Sub AssinaturaEnvelopadaConfereOuDizPorQueNao()
        Iniciar()
        Dim xml = "<NFe xmlns=""http://www.portalfiscal.inf.br/nfe""><infNFe Id=""NFe1"" versao=""4.00""><ide/></infNFe></NFe>"
        Dim assinador As New NFETaltatix.WSFuncoes.AssinaturaDigitalClass
        assinador.Assinar(xml, "infNFe", ocertificadoGlobal)
        ' Assinar writes the signed text back into xml, and a zero result means it signed. The
        ' check below finds the Signature element in the XMLDSig namespace.
        Assert.Equal(0, assinador.vResultado)
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Dim assinatura As New SignedXml(doc)
        assinatura.LoadXml(CType(doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Assert.True(assinatura.CheckSignature())
        ' The Signature is child 1 and its previous sibling is infNFe, so the signature is added
        ' after the signed element, not inside it.
        Assert.Equal("infNFe", doc.DocumentElement.ChildNodes(1).PreviousSibling.Name)

        ' The document holds no infInut, so signing gives a nonzero result and a text naming the
        ' tag.
        assinador.Assinar(xml, "infInut", ocertificadoGlobal)
        Assert.NotEqual(0, assinador.vResultado)
        Assert.Contains("infInut", assinador.vResultadoString)
    End Sub
End Class
