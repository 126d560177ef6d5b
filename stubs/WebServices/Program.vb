' Stands in for the IIS host of the ASMX web services the MELRILIX clients call: one
' HttpListener on 127.0.0.1 that answers SOAP 1.1 document/literal requests.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading.Tasks
Imports System.Xml
Imports System.Xml.Linq

Module Program
    Public ReadOnly SoapNs As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly XsiNs As XNamespace = "http://www.w3.org/2001/XMLSchema-instance"
    Private ReadOnly XsdNs As XNamespace = "http://www.w3.org/2001/XMLSchema"

    ' Usage: WebServices <port> "<Npgsql connection string>" <index-log-file>
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 18080)
        Dim connString As String = If(args.Length > 1, args(1), "Host=127.0.0.1;Port=5432;Username=melrilix;Password=melrilix;Database=melrilix")
        Dim logFile As String = If(args.Length > 2, args(2), "indexserver.log")

        Dim indexServer As New IndexServerService(Path.GetFullPath(logFile))
        Dim clientServices As New ClientServicesService(connString)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & port & "/ (IndexServer.asmx, ClientServices.asmx)")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Task.Run(Sub() Handle(context, indexServer, clientServices))
        Loop
    End Sub

    Private Sub Handle(context As HttpListenerContext, indexServer As IndexServerService, clientServices As ClientServicesService)
        Dim status As Integer = 200
        Dim answer As XElement
        Try
            Dim path As String = context.Request.Url.AbsolutePath.ToLowerInvariant()
            If path <> "/indexserver.asmx" AndAlso path <> "/clientservices.asmx" Then
                context.Response.StatusCode = 404
                context.Response.Close()
                Return
            End If
            ' ASMX answers a GET with a help page, or with WSDL for ?wsdl. Here any method but
            ' POST gets a soap:Client fault with status 500.
            If context.Request.HttpMethod <> "POST" Then
                Throw New SoapClientException("Only SOAP 1.1 POST requests are served.")
            End If
            Dim request As XDocument = XDocument.Load(context.Request.InputStream)
            Dim body As XElement = request.Root?.Element(SoapNs + "Body")
            ' The method is chosen by the Body's first child, and the SOAPAction header is never
            ' read, whereas ASMX routes on SOAPAction by default. A SOAP 1.2 envelope finds no
            ' Body here and gets a fault, though ASMX also serves SOAP 1.2.
            Dim call_ As XElement = body?.Elements().FirstOrDefault()
            If call_ Is Nothing Then Throw New SoapClientException("The request has no SOAP 1.1 Body element.")
            If path = "/indexserver.asmx" Then
                answer = indexServer.Dispatch(call_)
            Else
                answer = clientServices.Dispatch(call_)
            End If
        Catch ex As SoapClientException
            status = 500
            answer = Fault("soap:Client", ex.Message)
        Catch ex As XmlException
            status = 500
            answer = Fault("soap:Client", "The request is not well-formed XML: " & ex.Message)
        Catch ex As Exception
            status = 500
            answer = Fault("soap:Server", ex.Message)
        End Try
        Try
            Dim envelope As New XElement(SoapNs + "Envelope",
                New XAttribute(XNamespace.Xmlns + "soap", SoapNs.NamespaceName),
                New XAttribute(XNamespace.Xmlns + "xsi", XsiNs.NamespaceName),
                New XAttribute(XNamespace.Xmlns + "xsd", XsdNs.NamespaceName),
                New XElement(SoapNs + "Body", answer))
            Dim buffer As New MemoryStream()
            Using writer As XmlWriter = XmlWriter.Create(buffer, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                Dim document As New XDocument(New XDeclaration("1.0", "utf-8", Nothing), envelope)
                document.Save(writer)
            End Using
            context.Response.StatusCode = status
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.ContentLength64 = buffer.Length
            context.Response.OutputStream.Write(buffer.ToArray(), 0, CInt(buffer.Length))
            context.Response.Close()
        Catch ex As Exception
            Console.Error.WriteLine("Could not answer a request: " & ex.Message)
        End Try
    End Sub

    ' faultcode is a QName; the "soap" prefix is declared on the envelope.
    Private Function Fault(code As String, message As String) As XElement
        Return New XElement(SoapNs + "Fault", New XElement("faultcode", code), New XElement("faultstring", message))
    End Function

    ' Text of the first child with this local name (the proxies qualify it with the method's
    ' namespace), or Nothing when the element is missing because the caller passed Nothing.
    Public Function Arg(call_ As XElement, name As String) As String
        Dim element As XElement = call_.Elements().FirstOrDefault(Function(e) e.Name.LocalName = name)
        Return If(element Is Nothing, Nothing, element.Value)
    End Function
End Module

' A request the client got wrong: answered with a soap:Client fault.
Public Class SoapClientException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
