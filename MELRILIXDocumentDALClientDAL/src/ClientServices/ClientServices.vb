Namespace Global.com.melrilix.data
    '''<summary>
    ''' Proxy of the client data service. Its address is the calling program's appSettings entry
    ''' ClientServicesUrl.
    '''</summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"), _
     System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Web.Services.WebServiceBindingAttribute(Name:="ClientServicesSoap", [Namespace]:="http://data.melrilix.com/ClientServices")> _
    Partial Public Class ClientServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            ' The URL is read once, when the proxy is built, so a configuration change does not
            ' affect a proxy that already exists.
            Me.Url = System.Configuration.ConfigurationManager.AppSettings("ClientServicesUrl")
        End Sub

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://data.melrilix.com/ClientServices/GetClientXml", RequestNamespace:="http://data.melrilix.com/ClientServices", ResponseNamespace:="http://data.melrilix.com/ClientServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function GetClientXml(ByVal userID As String, ByVal clientGUID As String, ByRef isXml As Boolean) As String
            ' Invoke sends all three values, including the current isXml, as the SOAP request. Its
            ' results array holds the return value first, then the ByRef values in order.
            Dim results() As Object = Me.Invoke("GetClientXml", New Object() {userID, clientGUID, isXml})
            ' results(1) is the isXml value the service sent back, and it is written into the
            ' caller's variable.
            isXml = CType(results(1), Boolean)
            ' results(0) is the service method's return value, the client XML text.
            Return CType(results(0), String)
        End Function

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://data.melrilix.com/ClientServices/UpdateClientXml", RequestNamespace:="http://data.melrilix.com/ClientServices", ResponseNamespace:="http://data.melrilix.com/ClientServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function UpdateClientXml(ByVal userID As String, ByVal clientXml As String, ByRef success As Boolean) As String
            ' success is sent in the request as well, because the proxy treats ByRef parameters as
            ' both input and output.
            Dim results() As Object = Me.Invoke("UpdateClientXml", New Object() {userID, clientXml, success})
            ' results(1) carries the service's success flag back into the caller's variable.
            success = CType(results(1), Boolean)
            ' results(0) is the text the service returns.
            Return CType(results(0), String)
        End Function
    End Class
End Namespace
