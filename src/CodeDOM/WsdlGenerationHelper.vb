Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Reflection
Imports System.Web.Services.Description
Imports System.Xml

Namespace CodeDOM

Friend NotInheritable Class WsdlGenerationHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Compiles the stub of the service and returns the WSDL that describes it at location. The
    ''' WSDL carries no XML declaration, since the handler picks the response encoding.
    ''' </summary>
    Public Shared Function GenerateWsdlForService(ByVal webServiceDefinition As Type, ByVal location As String) As String

        Dim stub As New WSDLGeneratedClassStub(webServiceDefinition)

        Dim parameters As New CompilerParameters(New String() {"System.dll", "System.Xml.dll", "System.Web.Services.dll"})
        parameters.GenerateInMemory = True
        For Each reference As Assembly In WsdlGenerationSettings.References
            parameters.ReferencedAssemblies.Add(reference.Location)
        Next

        ' Mono has no VB compiler behind VBCodeProvider, so the unit is compiled as C#.
        Dim results As CompilerResults
        Using provider As New Microsoft.CSharp.CSharpCodeProvider()
            results = provider.CompileAssemblyFromDom(parameters, stub.WebServiceStub)
        End Using
        If results.Errors.HasErrors Then
            Throw New ApplicationException("The stub of " & webServiceDefinition.FullName & " does not compile: " & results.Errors(0).ToString())
        End If

        Dim reflector As New ServiceDescriptionReflector()
        reflector.Reflect(results.CompiledAssembly.GetType(stub.DefinedTypes.Name & "." & stub.WebServiceClassDeclaration.Name, True), location)

        Dim wsdl As New StringWriter()
        Using writer As XmlWriter = XmlWriter.Create(wsdl, New XmlWriterSettings() With {.OmitXmlDeclaration = True, .Indent = True})
            reflector.ServiceDescriptions(0).Write(writer)
        End Using
        Return wsdl.ToString()
    End Function

End Class

End Namespace
