Option Strict Off
Option Explicit On

Namespace homNfeEventoAN

    ''' <summary>
    ''' Cliente do serviço RecepcaoEvento do Ambiente Nacional (homologação), com o cabeçalho
    ''' nfeCabecMsg. O endereço vem de My.Settings.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="RecepcaoEventoSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")>  _
    Public Class RecepcaoEvento
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Header sent with each call. The SoapHeader attribute below names this field as a string,
        ''' so renaming the field breaks the binding. Set cUF and versaoDados before invoking.
        ''' </summary>
        Public nfeCabecMsgValue As nfeCabecMsg

        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.NFETaltatix_homNfeEventoAN_RecepcaoEvento
        End Sub

        ''' <summary>
        ''' With Bare literal style, the XmlNode argument is serialized as the nfeDadosMsg element
        ''' itself in the RecepcaoEvento namespace, and the response element is returned as a node.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("nfeCabecMsgValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento/nfeRecepcaoEvento", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function nfeRecepcaoEvento(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> ByVal nfeDadosMsg As System.Xml.XmlNode) As <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")> System.Xml.XmlNode
            ' Invoke finds the attributes above by method name. results(0) is the single return
            ' value, and a SOAP fault surfaces as a SoapException.
            Dim results() As Object = Me.Invoke("nfeRecepcaoEvento", New Object() {nfeDadosMsg})
            Return CType(results(0), System.Xml.XmlNode)
        End Function
    End Class

    ''' <summary>
    ''' Serialized as the nfeCabecMsg header element in the RecepcaoEvento namespace. Each field
    ''' becomes a child element and is omitted when it is Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento", IsNullable:=False)>  _
    Public Class nfeCabecMsg
        Inherits System.Web.Services.Protocols.SoapHeader

        Public cUF As String
        Public versaoDados As String
    End Class
End Namespace
