' Client proxy for the SOAP operation nfeDistDFeInteresse, which sends one XML node and receives
' one XML node from an endpoint whose address comes from application settings. Calls go through
' the SoapHttpClientProtocol base, either synchronously through Invoke or asynchronously through
' InvokeAsync. The async completion callback raises nfeDistDFeInteresseCompleted with an args
' object that exposes the reply node. The class also tracks whether the caller set
' UseDefaultCredentials, so that it can switch default credentials off when the URL moves from a
' local address to a remote one.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace homNfeDistribuicaoDFeAN
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="NFeDistribuicaoDFeSoap", [Namespace]:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe")>  _
    Public Class NFeDistribuicaoDFe
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion delegate, created on the first async call and reused by later ones.
        ''' </summary>
        Private nfeDistDFeInteresseOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen a credentials value, or when the starting URL is not
        ''' local; while False, the Url setter may turn default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.NFETaltatix_homNfeDistribuicaoDFeAN_NFeDistribuicaoDFe
            ' A localhost endpoint on a high port turns default credentials on without counting as
            ' an explicit choice.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when leaving a local URL for a remote one
                ' and the caller never set them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment through this property, even False, marks the choice as explicit,
                ' so later URL changes leave it alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event nfeDistDFeInteresseCompleted As nfeDistDFeInteresseCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe/nfeDistDFeInteresse", RequestNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe", ResponseNamespace:="http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function nfeDistDFeInteresse(ByVal nfeDadosMsg As System.Xml.XmlNode) As System.Xml.XmlNode
            ' Invoke matches the operation by this name and returns the reply parts; the single
            ' XmlNode reply is element 0.
            Dim results() As Object = Me.Invoke("nfeDistDFeInteresse", New Object() {nfeDadosMsg})
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub nfeDistDFeInteresseAsync(ByVal nfeDadosMsg As System.Xml.XmlNode)
            Me.nfeDistDFeInteresseAsync(nfeDadosMsg, Nothing)
        End Sub
        
        Public Overloads Sub nfeDistDFeInteresseAsync(ByVal nfeDadosMsg As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.nfeDistDFeInteresseOperationCompleted Is Nothing) Then
                Me.nfeDistDFeInteresseOperationCompleted = AddressOf Me.OnnfeDistDFeInteresseOperationCompleted
            End If
            Me.InvokeAsync("nfeDistDFeInteresse", New Object() {nfeDadosMsg}, Me.nfeDistDFeInteresseOperationCompleted, userState)
        End Sub
        
        Private Sub OnnfeDistDFeInteresseOperationCompleted(ByVal arg As Object)
            ' With no event handler attached, the result of the async call is dropped.
            If (Not (Me.nfeDistDFeInteresseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent nfeDistDFeInteresseCompleted(Me, New nfeDistDFeInteresseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats only a localhost host with port 1024 or above as local; null and empty strings
        ''' return False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Building the Uri throws on a malformed address, so a bad URL fails here rather than
            ' returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0")>  _
    Public Delegate Sub nfeDistDFeInteresseCompletedEventHandler(ByVal sender As Object, ByVal e As nfeDistDFeInteresseCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.2558.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class nfeDistDFeInteresseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Xml.XmlNode
            Get
                ' Throws the stored error if the call failed or was cancelled, so Result is only
                ' readable after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlNode)
            End Get
        End Property
    End Class
End Namespace
