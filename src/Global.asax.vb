Imports CALNENIX.API.Wsdl.CodeDOM

''' <summary>
''' Registers the web services whose WSDL the handler serves, under the name it takes from the URL.
''' </summary>
Public Class GlobalApplication
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        WsdlGenerationSettings.RegisteredWebServices("BogusWebService") = GetType(BogusWebService)
    End Sub

End Class
