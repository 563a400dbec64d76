' Downloads fiscal documents for a CNPJ from a distribution web service and saves the ones it
' keeps into table downloadnfe, with one row per document. consultarDownload drives the work. It
' starts from the highest NSU already stored (consultaMaxNsu), sends a request and checks the
' status of the response. It then decodes, gunzips and filters each returned docZip and inserts
' it, looking up the linked purchase with retornaNumeroCompra. The request repeats through GoTo
' while the service reports a higher maxNSU than the last one read. The properties hold the fields
' of one row.
Imports System.Data.SqlClient
Imports System.IO
Public Class DownloadNFE
    Private _idDownload As Int32
    Public Property idDownload() As Int32
        Get
            Return _idDownload
        End Get
        Set(ByVal value As Int32)
            _idDownload = value
        End Set
    End Property

    Private _chave As String
    Public Property chave() As String
        Get
            Return _chave
        End Get
        Set(ByVal value As String)
            _chave = value
        End Set
    End Property

    Private _situacao As String
    Public Property situacao() As String
        Get
            Return _situacao
        End Get
        Set(ByVal value As String)
            _situacao = value
        End Set
    End Property
    Private _nomeFornecedor As String
    Public Property nomeFornecedor() As String
        Get
            Return _nomeFornecedor
        End Get
        Set(ByVal value As String)
            _nomeFornecedor = value
        End Set
    End Property

    Private _nsu As Integer
    Public Property nsu() As Integer
        Get
            Return _nsu
        End Get
        Set(ByVal value As Integer)
            _nsu = value
        End Set
    End Property
    Private _dataEmissao As DateTime
    Public Property dataEmissao() As DateTime
        Get
            Return _dataEmissao
        End Get
        Set(ByVal value As DateTime)
            _dataEmissao = value
        End Set
    End Property

    Public Sub consultarDownload(ByVal CodigoDoEstado As Integer, ByVal cnpj As String)
        Dim mCommand As New SqlCommand
        ' Strips every character that is not a word character, whitespace, dot, @ or hyphen from
        ' the supplier name, so "ACME & Cia." becomes "ACME  Cia.".
        Dim regex As New System.Text.RegularExpressions.Regex("[^\w\s\.@-]")

        Dim maxNsu As Integer = consultaMaxNsu()
        ' Without the last stored NSU the query would start over and store every document again.
        If maxNsu < 0 Then Exit Sub
        Try
consultanfe:
            ' The last known NSU is padded to 15 digits, so 42 is sent as "000000000000042". The
            ' environment is fixed at 1 in tpAmb.
            Dim xmlString As String = "<?xml version=""1.0"" encoding=""UTF-8""?><distDFeInt xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""1.01"">" + "<tpAmb>1</tpAmb>" + "<cUFAutor>" & CodigoDoEstado & "</cUFAutor>" + "<CNPJ>" + cnpj + "</CNPJ>" + "<distNSU><ultNSU>" + maxNsu.ToString().PadLeft(15, "0"c) + "</ultNSU></distNSU>" + "</distDFeInt>"

            Dim docXML As New Xml.XmlDocument
            Dim resultadoXML As New Xml.XmlDocument

            docXML.LoadXml(xmlString)
            Dim nfeObj As New NFeDistribuicaoDFeAN.NFeDistribuicaoDFe
            'chamar a propriedade passando o certificado digital usado na assinatura
            nfeObj.ClientCertificates.Add(ocertificadoGlobal)
            resultadoXML.LoadXml(nfeObj.nfeDistDFeInteresse(docXML).OuterXml)

            ' Each call overwrites this fixed file with the latest response.
            resultadoXML.Save("c:\taltatix\nfe\recebimento.XML")
Analisa:
            ' maxNSU is the highest NSU the service holds; it is compared with the local maxNsu
            ' after the loop to decide whether to ask again.
            Dim maxNsuServico As Integer = resultadoXML.GetElementsByTagName("maxNSU").Item(0).InnerText
            Dim ultimoNSU As Integer = resultadoXML.GetElementsByTagName("ultNSU").Item(0).InnerText

            ' Status 138 is the only one on which documents are processed; 137 only shows a
            ' message.
            If resultadoXML.GetElementsByTagName("cStat").Item(0).InnerText = "138" Then

                Dim doczipDoc As New Xml.XmlDocument

                If resultadoXML.GetElementsByTagName("docZip").Count > 0 Then
                    ' The connection is opened once and reused when the GoTo repeats the query
                    ' while it is still open.
                    If mCommand.Connection Is Nothing OrElse mCommand.Connection.State <> ConnectionState.Open Then
                        mCommand.Connection = New SqlConnection(getStrCNX())
                        mCommand.Connection.Open()
                    End If

                    For intDocZip As Integer = 0 To resultadoXML.GetElementsByTagName("docZip").Count - 1
                        Dim decodeString As Byte() = Convert.FromBase64String(resultadoXML.GetElementsByTagName("docZip").Item(intDocZip).InnerText)
                        Dim decompressed As String = Text.Encoding.UTF8.GetString(DecompressGZip(decodeString))
                        ' The same XmlDocument is reused; LoadXml replaces its content on each
                        ' iteration.
                        doczipDoc.LoadXml(decompressed)

                        ' Relies on the outer XML starting with `<docZip NSU="` (13 characters),
                        ' so characters 14 to 28 are the 15-digit NSU. For example,
                        ' "000000000000123" converts to 123. The NSU is taken before any
                        ' filtering, so skipped documents still move the position forward.
                        maxNsu = Mid(resultadoXML.GetElementsByTagName("docZip").Item(intDocZip).OuterXml, 14, 15)
                        Try
                            If Not IsNothing(doczipDoc.GetElementsByTagName("cSitNFe").Item(0)) Then
                                'Verifica se NFe está cancelada
                                If doczipDoc.GetElementsByTagName("cSitNFe").Item(0).InnerText = 3 Then
                                    Continue For
                                End If
                            Else
                                ' When there is no cSitNFe, the document is skipped if its cStat
                                ' is 100. Any failure in these checks, such as a missing cStat,
                                ' also skips the document.
                                If doczipDoc.GetElementsByTagName("cStat").Item(0).InnerText = 100 Then
                                    Continue For
                                End If
                            End If
                        Catch ex As Exception
                            Continue For
                        End Try

                        Try
                            'ignorar NFe de Cancelamento
                            If Not IsNothing(doczipDoc.GetElementsByTagName("tpEvento").Item(0)) Then
                                ' Any event type other than "0" is skipped, and documents with no
                                ' tpEvento go on to be inserted.
                                If doczipDoc.GetElementsByTagName("tpEvento").Item(0).InnerText <> "0" Then
                                    Continue For
                                End If
                            End If

                        Catch ex As Exception
                            Continue For
                        End Try

                        ' The command is shared by every iteration, so the parameters of the
                        ' previous insert must be removed first. The situacao column is always
                        ' written as 'N'.
                        mCommand.Parameters.Clear()
                        mCommand.CommandText = "insert into downloadnfe (chave,situacao,nomefornecedor,nsu,dataemissao,valornfe,cnpj,numeroCompra) values (@chave,'N',@nomeFornecedor,@nsu,@dataemissao,@valornfe,@cnpj,@numeroCompra) "
                        mCommand.Parameters.Add("@nomeFornecedor", SqlDbType.VarChar).Value = regex.Replace(doczipDoc.GetElementsByTagName("xNome").Item(0).InnerText, "")
                        mCommand.Parameters.Add("@chave", SqlDbType.VarChar).Value = doczipDoc.GetElementsByTagName("chNFe").Item(0).InnerText
                        mCommand.Parameters.Add("@nsu", SqlDbType.Int).Value = Mid(resultadoXML.GetElementsByTagName("docZip").Item(intDocZip).OuterXml, 14, 15)
                        mCommand.Parameters.Add("@dataemissao", SqlDbType.DateTime).Value = doczipDoc.GetElementsByTagName("dhEmi").Item(0).InnerText
                        ' Dots are turned into commas before CDec, which reads the text with the
                        ' current culture. Under a culture with a comma as decimal separator,
                        ' "1234.56" becomes 1234.56.
                        mCommand.Parameters.Add("@valornfe", SqlDbType.Decimal).Value = CDec(doczipDoc.GetElementsByTagName("vNF").Item(0).InnerText.Replace(".", ","))
                        ' Uses the first CNPJ element in the document, and falls back to the first
                        ' CPF when there is no CNPJ at all.
                        mCommand.Parameters.Add("@cnpj", SqlDbType.VarChar).Value = If(IsNothing(doczipDoc.GetElementsByTagName("CNPJ").Item(0)), doczipDoc.GetElementsByTagName("CPF").Item(0).InnerText, doczipDoc.GetElementsByTagName("CNPJ").Item(0).InnerText)
                        ' Yields 0 when no purchase has this key or the lookup fails.
                        mCommand.Parameters.Add("@numeroCompra", SqlDbType.Int).Value = retornaNumeroCompra(doczipDoc.GetElementsByTagName("chNFe").Item(0).InnerText)

                        mCommand.ExecuteNonQuery()
                    Next

                    ' While the last NSU read is below the service's maxNSU, more documents
                    ' remain, so a new request starts from the updated maxNsu.
                    If maxNsu < maxNsuServico Then
                        GoTo consultanfe
                    End If
                    mCommand.Connection.Close()
                Else
                    MsgBox("Não existe retorno, para este CNPJ")
                End If
            ElseIf resultadoXML.GetElementsByTagName("cStat").Item(0).InnerText = "137" Then
                MsgBox("Não existem documentos novos!", vbExclamation)
            ElseIf File.Exists("c:\taltatix\recebimento.XML") Then
                resultadoXML.Load("c:\taltatix\recebimento.XML")
                File.Delete("c:\taltatix\recebimento.XML")
                GoTo Analisa
            Else
                ' The exception is caught just below, where its text is shown in a message box
                ' instead of reaching the caller.
                Throw New Exception("Erro na consulta: " & resultadoXML.GetElementsByTagName("xMotivo").Item(0).InnerText)

            End If
        Catch ex As Exception
            MsgBox("Erro ao realizar consulta download." & ex.Message)
        Finally
            ' Runs on every exit path, including after the GoTo loops and after the messages.
            If mCommand.Connection IsNot Nothing Then mCommand.Connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the highest NSU in downloadnfe, or 0 when the table is empty or every nsu is null.
    ''' It returns -1 when the database call fails, which consultarDownload treats as a reason not
    ''' to query.
    ''' </summary>
    Private Function consultaMaxNsu() As Integer

        Dim mCommand As New SqlCommand
        Try
            mCommand.Connection = New SqlConnection(getStrCNX())
            mCommand.Connection.Open()
            mCommand.CommandText = "select isnull(max(isnull(nsu,0)),0) from downloadnfe"
            ' The scalar is converted implicitly to the Integer return type.
            Return mCommand.ExecuteScalar()
        Catch ex As Exception
            ' After the message the function returns -1, and the caller does not query.
            MsgBox("Não foi possível obter ultimo numero NSU para consulta.")
            Return -1
        Finally
            mCommand.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Finds the purchase number whose chavenfe equals the given key. ExecuteScalar gives Nothing
    ''' when no row matches, which converts to 0. Any exception also returns 0, so a failed lookup
    ''' is stored as "no purchase".
    ''' </summary>
    Private Function retornaNumeroCompra(chave As String) As Integer

        Dim mCommand As New SqlCommand
        Try
            mCommand.Connection = New SqlConnection(getStrCNX())
            mCommand.Connection.Open()
            mCommand.CommandText = "select isnull(numero,0) from compra where chavenfe=@chave"
            mCommand.Parameters.Add("@chave", SqlDbType.VarChar).Value = chave
            Return mCommand.ExecuteScalar()
        Catch ex As Exception
            Return 0
        Finally
            ' Each lookup opens and closes its own connection, apart from the one used by the
            ' insert loop.
            mCommand.Connection.Close()
        End Try
    End Function

    Private _cnpj As String
    Public Property cnpj() As String
        Get
            Return _cnpj
        End Get
        Set(ByVal value As String)
            _cnpj = value
        End Set
    End Property

    Private _operacao As String
    Public Property operacao() As String
        Get
            ' The stored string is compared with numeric cases, so "1", "2" and "3" map to the
            ' three labels, and "0" or any other number gives empty text.
            Select Case _operacao
                Case 0
                    Return ""
                Case 1
                    Return "Confirmado"
                Case 2
                    Return "Desconhecimento"
                Case 3
                    Return "Não Realizada"
                Case Else
                    Return ""

            End Select
        End Get
        Set(ByVal value As String)
            ' The raw code is stored; only the getter turns it into a label.
            _operacao = value
        End Set
    End Property

    Private _numeroCompra As Integer
    Public Property numeroCompra() As Integer
        Get
            Return _numeroCompra
        End Get
        Set(ByVal value As Integer)
            _numeroCompra = value
        End Set
    End Property

    Private _valorNFE As Decimal
    Public Property valorNFE() As Decimal
        Get
            Return _valorNFE
        End Get
        Set(ByVal value As Decimal)
            _valorNFE = value
        End Set
    End Property
End Class
