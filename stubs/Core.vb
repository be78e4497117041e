' Stand-in for CALNENIX.API.Core of the business-object API, which is not served anywhere. It holds
' only what the WSDL generator calls: the marker interfaces, a collection's Schema, computed from
' its item type by reflection, and Global.GetCollection.
Imports System.Reflection
Imports CALNENIX.Enumerations

Namespace CALNENIX.API.Core

    Public Interface IBusinessObject
    End Interface

    Public Interface ICode
    End Interface

    Public Interface IValuePropertyInfo
        ReadOnly Property Name() As String
        ReadOnly Property Type() As Type
    End Interface

    Public Interface IBusinessObjectCollection
        ReadOnly Property Schema() As BusinessObjectSchema
    End Interface

    Public NotInheritable Class ValuePropertyInfo
        Implements IValuePropertyInfo

        Private ReadOnly val_property As PropertyInfo

        Public Sub New(ByVal propertyInfo As PropertyInfo)
            Me.val_property = propertyInfo
        End Sub

        Public ReadOnly Property Name() As String Implements IValuePropertyInfo.Name
            Get
                Return Me.val_property.Name
            End Get
        End Property

        Public ReadOnly Property Type() As Type Implements IValuePropertyInfo.Type
            Get
                Return Me.val_property.PropertyType
            End Get
        End Property
    End Class

    ''' <summary>The value properties of a business object: the public properties of its type.</summary>
    Public NotInheritable Class BusinessObjectSchema

        Private ReadOnly val_itemType As Type

        Public Sub New(ByVal itemType As Type)
            Me.val_itemType = itemType
        End Sub

        Public ReadOnly Property ValueProperties() As IEnumerable(Of IValuePropertyInfo)
            Get
                Return Me.val_itemType.GetProperties().Select(Function(p) CType(New ValuePropertyInfo(p), IValuePropertyInfo)).ToList()
            End Get
        End Property
    End Class

    Public NotInheritable Class [Global]

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a new, empty collection of the class named collectionName in the API namespace
        ''' apiNamespace, for example (CustomerInfo, "Customers"). The stand-in keeps no sessions,
        ''' so the user name and password are not checked.
        ''' </summary>
        Public Shared Function GetCollection(ByVal userName As String, ByVal password As String, ByVal apiNamespace As NamespaceEnum, ByVal collectionName As String) As IBusinessObjectCollection
            Dim collectionType As Type = GetType([Global]).Assembly.GetType("CALNENIX.API." & apiNamespace.ToString() & "." & collectionName, True)
            Return CType(Activator.CreateInstance(collectionType), IBusinessObjectCollection)
        End Function
    End Class

End Namespace
