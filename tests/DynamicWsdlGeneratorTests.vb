Imports System.IO
Imports System.Web
Imports CALNENIX.API.Wsdl.AspNetStuff
Imports Xunit

Public Class DynamicWsdlGeneratorTests

    Private Shared Function Request(ByVal path As String) As String
        Dim body As New StringWriter()
        Dim context As New HttpContext(New HttpRequest("", "http://localhost:1175" & path, ""), New HttpResponse(body))
        Call New DynamicWsdlGenerator().ProcessRequest(context)
        Return body.ToString()
    End Function

    <Fact>
    Public Sub ServesTheWsdlOfAServiceRegisteredAtApplicationStart()
        Call New GlobalApplication().Application_Start(Nothing, EventArgs.Empty)

        Dim wsdl As String = Request("/BogusWebService.wsdl")

        Assert.StartsWith("<wsdl:definitions", wsdl)
        Assert.Contains("location=""http://localhost:1175/BogusWebService.asmx""", wsdl)
    End Sub

    <Fact>
    Public Sub AnswersWithTheErrorForAMissingOrUnknownName()
        Assert.StartsWith("The URL must contain the name of the service", Request("/.wsdl"))
        Assert.Equal("Could not find Web Service named Nope", Request("/Nope.wsdl"))
    End Sub

End Class
