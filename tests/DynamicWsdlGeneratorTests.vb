Imports System.IO
Imports System.Web
Imports CALNENIX.API.Wsdl.AspNetStuff
Imports Xunit

Public Class DynamicWsdlGeneratorTests

    ''' <summary>
    ''' Captures everything the handler writes in a StringWriter, so the returned text is the whole
    ''' response body. The host and port given here become the base of the service location that the
    ''' WSDL is expected to carry. The response is handed back ByRef so that a test can read its
    ''' encoding afterwards.
    ''' </summary>
    Private Shared Function Request(ByVal path As String, Optional ByRef response As HttpResponse = Nothing) As String
        Dim body As New StringWriter()
        response = New HttpResponse(body)
        Dim context As New HttpContext(New HttpRequest("", "http://localhost:1175" & path, ""), response)
        Call New DynamicWsdlGenerator().ProcessRequest(context)
        Return body.ToString()
    End Function

    <Fact>
    Public Sub ServesTheWsdlOfAServiceRegisteredAtApplicationStart()
        ' The service must be registered before the request, because the handler finds it by the
        ' name in the URL; an unregistered name gets the same answer as "Nope" below.
        Call New GlobalApplication().Application_Start(Nothing, EventArgs.Empty)

        Dim response As HttpResponse = Nothing
        Dim wsdl As String = Request("/BogusWebService.wsdl", response)

        Assert.StartsWith("<wsdl:definitions", wsdl)
        Assert.Contains("location=""http://localhost:1175/BogusWebService.asmx""", wsdl)
        Assert.Equal("utf-8", response.ContentEncoding.WebName)
    End Sub

    <Fact>
    Public Sub AnswersWithTheErrorForAMissingOrUnknownName()
        ' "/.wsdl" has no name before the extension, so the test expects the error message instead
        ' of a WSDL.
        Assert.StartsWith("The URL must contain the name of the service", Request("/.wsdl"))
        Assert.Equal("Could not find Web Service named Nope", Request("/Nope.wsdl"))
    End Sub

End Class
