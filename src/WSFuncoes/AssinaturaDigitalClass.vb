Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml

Namespace WSFuncoes

    ''' <summary>
    ''' Assinatura XML-DSig envelopada dos documentos da NF-e (infNFe, infEvento, infInut) com o
    ''' certificado da empresa. O resultado sai em vResultado (0 = assinado) e vResultadoString;
    ''' nenhuma exceção sai destes métodos.
    ''' </summary>
    Public Class AssinaturaDigitalClass

        Public vResultado As Integer
        Public vResultadoString As String = ""

        ''' <summary>
        ''' Assina o primeiro elemento de nome tag do texto xml, que é substituído pelo texto assinado.
        ''' </summary>
        Public Sub Assinar(ByRef xml As String, ByVal tag As String, ByVal certificado As X509Certificate2)
            Try
                Dim doc As New XmlDocument
                doc.LoadXml(xml)
                If AssinarDocumento(doc, tag, certificado) Then xml = doc.OuterXml
            Catch ex As Exception
                vResultado = 3
                vResultadoString = "Erro ao assinar o documento: " & ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Assina o primeiro elemento de nome tag do arquivo e grava o arquivo assinado no mesmo lugar.
        ''' </summary>
        Public Sub Assinarporaquivo(ByVal caminho As String, ByVal tag As String, ByVal certificado As X509Certificate2)
            Try
                Dim doc As New XmlDocument
                doc.Load(caminho)
                If AssinarDocumento(doc, tag, certificado) Then doc.Save(caminho)
            Catch ex As Exception
                vResultado = 3
                vResultadoString = "Erro ao assinar o arquivo " & caminho & ": " & ex.Message
            End Try
        End Sub

        Private Function AssinarDocumento(ByVal doc As XmlDocument, ByVal tag As String, ByVal certificado As X509Certificate2) As Boolean
            Dim elementos As XmlNodeList = doc.GetElementsByTagName(tag)
            If elementos.Count = 0 Then
                vResultado = 1
                vResultadoString = "A tag " & tag & " não foi encontrada no XML."
                Return False
            End If
            If certificado Is Nothing OrElse Not certificado.HasPrivateKey Then
                vResultado = 2
                vResultadoString = "O certificado digital não possui chave privada."
                Return False
            End If

            Dim elemento As XmlElement = CType(elementos(0), XmlElement)
            Dim assinatura As New SignedXml(doc)
            assinatura.SigningKey = certificado.PrivateKey
            assinatura.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigC14NTransformUrl
            assinatura.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url

            Dim referencia As New Reference("#" & elemento.GetAttribute("Id"))
            referencia.DigestMethod = SignedXml.XmlDsigSHA1Url
            referencia.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            referencia.AddTransform(New XmlDsigC14NTransform())
            assinatura.AddReference(referencia)

            Dim info As New KeyInfo
            info.AddClause(New KeyInfoX509Data(certificado))
            assinatura.KeyInfo = info
            assinatura.ComputeSignature()

            elemento.ParentNode.InsertAfter(doc.ImportNode(assinatura.GetXml(), True), elemento)
            vResultado = 0
            vResultadoString = ""
            Return True
        End Function
    End Class

End Namespace
