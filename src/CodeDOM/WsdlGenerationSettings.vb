' Process-wide shared settings for WSDL serving: which service types may be described, the base
' URI put in front of each service location, and a list of assemblies.
Imports System.Reflection

Namespace CodeDOM

Public NotInheritable Class WsdlGenerationSettings

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property RegisteredWebServices() As IDictionary(Of String, Type)
        Get
            Return val_RegisteredWebServices
        End Get
    End Property
    ''' <summary>
    ''' Keys are service names matched case-sensitively against the name taken from the URL.
    ''' </summary>
    Private Shared val_RegisteredWebServices As IDictionary(Of String, Type) = New Dictionary(Of String, Type)

    Public Shared Property BaseUri() As String
        Get
            Return val_BaseUri
        End Get
        Set(ByVal value As String)
            val_BaseUri = value
        End Set
    End Property
    ''' <summary>
    ''' Has no trailing slash, because the raw URL appended after it begins with "/".
    ''' </summary>
    Private Shared val_BaseUri As String = "http://localhost:1175"

    Public Shared ReadOnly Property References() As IList(Of Assembly)
        Get
            Return val_References
        End Get
    End Property
    Private Shared val_References As IList(Of Assembly) = New List(Of Assembly)

End Class

End Namespace
