Option Strict Off
Option Explicit On

Namespace NFeDistribuicaoDFeAN

    ''' <summary>
    ''' O mesmo cliente de homNfeDistribuicaoDFeAN, no endereço de produção.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="NFeDistribuicaoDFeSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe")>  _
    Public Class NFeDistribuicaoDFe
        Inherits homNfeDistribuicaoDFeAN.NFeDistribuicaoDFe

        ''' <summary>
        ''' Production client that inherits the operation, the header field and the binding from the
        ''' homologation class, and changes only the endpoint.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This runs after MyBase.New, so this setting replaces the address that the base
            ' constructor assigned.
            Me.Url = My.MySettings.Default.NFETaltatix_NFeDistribuicaoDFeAN_NFeDistribuicaoDFe
        End Sub
    End Class
End Namespace
