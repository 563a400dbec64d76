Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml

Namespace WSFuncoes

    ''' <summary>
    ''' Holds only the amb enum, which selects between production and homologation settings.
    ''' </summary>
    Public Class WebService
        ''' <summary>
        ''' Ambiente da SEFAZ: 1 = produção, 2 = homologação.
        ''' </summary>
        Public Enum amb
            Producao = 1
            Homologacao = 2
        End Enum
    End Class

    ''' <summary>
    ''' Cliente dos web services NF-e 4.00 do autorizador da empresa e do Ambiente Nacional.
    ''' Cada método recebe a mensagem e devolve a resposta; falhas de transporte ou SOAP Fault
    ''' lançam exceção. O endereço de cada serviço vem de My.Settings, por ambiente.
    ''' </summary>
    Public Class WebServicesNFe

        Private Const NamespaceNFe As String = "http://www.portalfiscal.inf.br/nfe"
        ''' <summary>
        ''' Prefix for each service's SOAP action and for the nfeDadosMsg wrapper namespace. The
        ''' service name is appended directly, so this value must end with a slash.
        ''' </summary>
        Private Const NamespaceWsdl As String = "http://www.portalfiscal.inf.br/nfe/wsdl/"

        ''' <summary>
        ''' Client certificate attached to every request. It may be Nothing, in which case requests
        ''' are sent without one.
        ''' </summary>
        Private certificado As X509Certificate2
        Public Property ambiente As WebService.amb

        Public Sub New(ByVal CodigoDoEstado As Integer, ByVal TipoDoAmbiente As Integer, ByVal certificadoDigital As X509Certificate2)
            ' The Integer is converted implicitly to the enum. Only Producao is ever tested, so
            ' any value other than 1 behaves as homologation.
            ambiente = TipoDoAmbiente
            certificado = certificadoDigital
        End Sub

        ''' <summary>
        ''' Each wrapper passes a service name and an operation name. The service name serves as the
        ''' settings key, the wrapper namespace and the action prefix. For example, StatusServico
        ''' reads NFeStatusServico4_Producao and posts action NFeStatusServico4/nfeStatusServicoNF.
        ''' </summary>
        Public Function StatusServico(ByVal mensagem As XmlDocument) As XmlDocument
            Return Enviar("NFeStatusServico4", "nfeStatusServicoNF", mensagem)
        End Function

        Public Function Autorizacao(ByVal mensagem As XmlDocument) As XmlDocument
            Return Enviar("NFeAutorizacao4", "nfeAutorizacaoLote", mensagem)
        End Function

        Public Function RetAutorizacao(ByVal mensagem As XmlDocument) As XmlDocument
            Return Enviar("NFeRetAutorizacao4", "nfeRetAutorizacaoLote", mensagem)
        End Function

        Public Function ConsultaProtocolo(ByVal mensagem As XmlDocument) As XmlDocument
            Return Enviar("NFeConsultaProtocolo4", "nfeConsultaNF", mensagem)
        End Function

        Public Function Inutilizacao(ByVal mensagem As XmlDocument) As XmlDocument
            Return Enviar("NFeInutilizacao4", "nfeInutilizacaoNF", mensagem)
        End Function

        Public Function RecepcaoEvento(ByVal mensagem As XmlDocument) As XmlDocument
            Return Enviar("NFeRecepcaoEvento4", "nfeRecepcaoEvento", mensagem)
        End Function

        ''' <summary>
        ''' Serviço de eventos do Ambiente Nacional (manifestação do destinatário).
        ''' </summary>
        Public Function nfeRecepcaoEventoNF(ByVal mensagem As XmlDocument) As XmlDocument
            ' Keeps the action and wrapper namespace of NFeRecepcaoEvento4 but reads its address
            ' from the NFeRecepcaoEventoAN_ settings, for example NFeRecepcaoEventoAN_Homologacao.
            Return Enviar("NFeRecepcaoEvento4", "nfeRecepcaoEventoNF", mensagem, "NFeRecepcaoEventoAN")
        End Function

        ''' <summary>
        ''' Distribuição de DF-e do Ambiente Nacional. A mensagem já é o elemento
        ''' nfeDistDFeInteresse completo, enviado como está no corpo SOAP.
        ''' </summary>
        Public Function NFeDistribuicaoDFe(ByVal mensagem As XmlDocument) As XmlDocument
            Dim url As String
            ' Bypasses Enviar. The address comes from the web-reference settings rather than the
            ' _Producao/_Homologacao keys, and the message is not wrapped in nfeDadosMsg.
            If ambiente = WebService.amb.Producao Then
                url = My.Settings.NFETaltatix_NFeDistribuicaoDFeAN_NFeDistribuicaoDFe
            Else
                url = My.Settings.NFETaltatix_homNfeDistribuicaoDFeAN_NFeDistribuicaoDFe
            End If
            Return Postar(url, NamespaceWsdl & "NFeDistribuicaoDFe/nfeDistDFeInteresse", mensagem.DocumentElement.OuterXml)
        End Function

        Private Function Enviar(ByVal servico As String, ByVal operacao As String, ByVal mensagem As XmlDocument, Optional ByVal configuracao As String = "") As XmlDocument
            ' An empty configuracao means the settings key is the service name itself.
            If configuracao = "" Then configuracao = servico
            ' The key is configuracao plus the environment suffix. If that setting is missing, the
            ' My.Settings indexer throws.
            Dim url As String = CStr(My.Settings(configuracao & If(ambiente = WebService.amb.Producao, "_Producao", "_Homologacao")))
            ' Only the document element is embedded, so any XML declaration in the message is
            ' dropped. The wrapper's default namespace is specific to each service.
            Dim corpo As String = "<nfeDadosMsg xmlns=""" & NamespaceWsdl & servico & """>" & mensagem.DocumentElement.OuterXml & "</nfeDadosMsg>"
            Return Postar(url, NamespaceWsdl & servico & "/" & operacao, corpo)
        End Function

        ''' <summary>
        ''' Envia o corpo num envelope SOAP 1.2 com o certificado do cliente e devolve a primeira
        ''' mensagem do namespace da NF-e encontrada no corpo da resposta.
        ''' </summary>
        Private Function Postar(ByVal url As String, ByVal acao As String, ByVal corpo As String) As XmlDocument
            Dim envelope As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
                "<soap12:Envelope xmlns:soap12=""http://www.w3.org/2003/05/soap-envelope"">" &
                "<soap12:Body>" & corpo & "</soap12:Body></soap12:Envelope>"
            ' The length is taken from the UTF-8 bytes rather than the string, so multibyte
            ' characters are counted correctly.
            Dim dados As Byte() = Encoding.UTF8.GetBytes(envelope)

            Dim requisicao As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            requisicao.Method = "POST"
            ' SOAP 1.2 carries the action as a content-type parameter instead of a SOAPAction
            ' header.
            requisicao.ContentType = "application/soap+xml; charset=utf-8; action=""" & acao & """"
            requisicao.ContentLength = dados.Length
            If certificado IsNot Nothing Then requisicao.ClientCertificates.Add(certificado)
            ' ContentLength must match the bytes written here before GetResponse is called.
            Using s As Stream = requisicao.GetRequestStream()
                s.Write(dados, 0, dados.Length)
            End Using

            Dim texto As String
            Try
                Using resposta As WebResponse = requisicao.GetResponse()
                    texto = New StreamReader(resposta.GetResponseStream(), Encoding.UTF8).ReadToEnd()
                End Using
            Catch ex As WebException When ex.Response IsNot Nothing
                texto = New StreamReader(ex.Response.GetResponseStream(), Encoding.UTF8).ReadToEnd()
                If Not texto.Contains("Fault") Then Throw
            End Try

            Dim doc As New XmlDocument
            doc.LoadXml(texto)
            ' The fault is matched by local name, so any prefix matches. The exception message is
            ' the fault's whole text, trimmed.
            Dim falha As XmlNode = doc.SelectSingleNode("//*[local-name()='Fault']")
            If falha IsNot Nothing Then
                Throw New Exception("SOAP Fault: " & falha.InnerText.Trim)
            End If
            ' Takes the first descendant of Body that lies in the NF-e namespace, in document
            ' order. This skips any result wrapper in the wsdl namespace and returns the message
            ' inside it.
            Dim mensagem As XmlNode = doc.SelectSingleNode("//*[local-name()='Body']//*[namespace-uri()='" & NamespaceNFe & "']")
            If mensagem Is Nothing Then
                Throw New Exception("Resposta do web service sem mensagem: " & url)
            End If
            Dim retorno As New XmlDocument
            ' The node is imported into a fresh document, so the caller receives the message as
            ' DocumentElement, detached from the envelope.
            retorno.AppendChild(retorno.ImportNode(mensagem, True))
            Return retorno
        End Function
    End Class

End Namespace
