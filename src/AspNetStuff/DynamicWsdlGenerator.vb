' An HTTP handler that serves a WSDL document for a registered web service type. It takes the word
' just before ".WSDL" in the raw URL as the service key and finds the type in
' WsdlGenerationSettings.RegisteredWebServices. It builds the service location as BaseUri plus the
' URL path up to that word with ".asmx" appended. It then passes the type and location to
' WsdlGenerationHelper.GenerateWsdlForService and writes the result as UTF-8 XML.
Imports System.Web
Imports System.Web.Services
Imports System.Text.RegularExpressions
Imports System.CodeDom
Imports CALNENIX.API.Wsdl.CodeDOM
Imports System
Imports System.Web.Services.Description

Namespace AspNetStuff

Public NotInheritable Class DynamicWsdlGenerator
    Implements IHttpHandler

    ''' <summary>
    ''' The handler keeps no per-request fields, so one instance can serve every request.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property


    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        Try

            context.Request.InputStream.Close()

            ' For "/svc/MyService1.wsdl?x=1" the lookahead matches "MyService1", in any letter
            ' case.
            Dim wsdlNameMatch As Match = System.Text.RegularExpressions.Regex.Match(context.Request.RawUrl, "\w+(?=\.WSDL)", RegexOptions.IgnoreCase)

            If Not wsdlNameMatch.Success Then
                Throw New ApplicationException("The URL must contain the name of the service and "".WSDL"" extension. For instance, if we use service MyService1, the URL should contain MyServer1.WSDL")
            End If

            ' Cuts at the end of the match: "/svc/MyService1", then "/svc/MyService1.asmx", then
            ' prefixed with BaseUri.
            Dim inputLocation As String = context.Request.RawUrl.Substring(0, wsdlNameMatch.Index + wsdlNameMatch.Length)
            inputLocation = inputLocation & ".asmx"

            inputLocation = WsdlGenerationSettings.BaseUri & inputLocation

            Dim wsDefinition As Type = Nothing
            ' The key is the name exactly as typed in the URL, and the dictionary compares it
            ' case-sensitively.
            WsdlGenerationSettings.RegisteredWebServices.TryGetValue(wsdlNameMatch.Value, wsDefinition)


            If wsDefinition Is Nothing Then
                Throw New ApplicationException("Could not find Web Service named " & wsdlNameMatch.Value)
            End If

            Dim wsdlDescription As String = WsdlGenerationHelper.GenerateWsdlForService(wsDefinition, inputLocation)

            context.Response.ContentEncoding = System.Text.Encoding.UTF8
            context.Response.ContentType = "text/xml"

            context.Response.Write(wsdlDescription)

        Catch ex As Exception

            ' Any failure is written as the bare message text, as plain text with status 500.
            context.Response.StatusCode = 500
            context.Response.ContentType = "text/plain"
            context.Response.ContentEncoding = System.Text.Encoding.UTF8
            context.Response.Write(ex.Message)

        End Try
    End Sub

End Class

End Namespace
