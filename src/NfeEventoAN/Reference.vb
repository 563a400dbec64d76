Option Strict Off
Option Explicit On

Namespace NfeEventoAN

    ''' <summary>
    ''' O mesmo cliente de homNfeEventoAN, no endereço de produção.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="RecepcaoEventoSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/RecepcaoEvento")>  _
    Public Class RecepcaoEvento
        Inherits homNfeEventoAN.RecepcaoEvento

        ''' <summary>
        ''' Production counterpart of the homologation event client. Everything except the address
        ''' comes from the base class.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This is set after MyBase.New, so the production address overrides the one the base
            ' constructor assigned.
            Me.Url = My.MySettings.Default.NFETaltatix_NfeEventoAN_RecepcaoEvento
        End Sub
    End Class

    ''' <summary>
    ''' Adds no members. Because it derives from the base header type, it can be assigned to the
    ''' inherited nfeCabecMsgValue field.
    ''' </summary>
    Public Class nfeCabecMsg
        Inherits homNfeEventoAN.nfeCabecMsg
    End Class
End Namespace
