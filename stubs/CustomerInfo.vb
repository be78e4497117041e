' Stand-in for CALNENIX.API.CustomerInfo of the business-object API, which is not served anywhere.
' Each collection is a class named as its interface less the "I", whose AddNew adds and returns a
' new item. The interfaces come first, so that a scan of this assembly's types meets them first.
Imports CALNENIX.API.Core

Namespace CALNENIX.API.CustomerInfo

    Public Interface ICustomerStatus
        Inherits ICode
    End Interface

    Public Interface ICustomer
        Inherits IBusinessObject
        Property CustomerNumber() As Integer
        Property Name() As String
        Property CreditLimit() As Decimal
        Property Status() As ICustomerStatus
        Property AddedBy() As String
        Property Balance() As Double
    End Interface

    Public Interface ICustomerAddress
        Inherits IBusinessObject
        Property Street() As String
        Property City() As String
    End Interface

    Public Interface ICustomerContact
        Inherits IBusinessObject
        Property Name() As String
        Property Phone() As String
    End Interface

    Public Interface ICustomers
        Inherits IBusinessObjectCollection
        Function AddNew() As ICustomer
    End Interface

    Public Interface ICustomerAddresses
        Inherits IBusinessObjectCollection
        Function AddNew() As ICustomerAddress
    End Interface

    Public Interface ICustomerDirectory
        Inherits IBusinessObjectCollection
        Function AddNew() As ICustomerContact
    End Interface

    Public Class Customer
        Implements ICustomer
        Public Property CustomerNumber() As Integer Implements ICustomer.CustomerNumber
        Public Property Name() As String Implements ICustomer.Name
        Public Property CreditLimit() As Decimal Implements ICustomer.CreditLimit
        Public Property Status() As ICustomerStatus Implements ICustomer.Status
        Public Property AddedBy() As String Implements ICustomer.AddedBy
        Public Property Balance() As Double Implements ICustomer.Balance
    End Class

    Public Class CustomerAddress
        Implements ICustomerAddress
        Public Property Street() As String Implements ICustomerAddress.Street
        Public Property City() As String Implements ICustomerAddress.City
    End Class

    Public Class CustomerContact
        Implements ICustomerContact
        Public Property Name() As String Implements ICustomerContact.Name
        Public Property Phone() As String Implements ICustomerContact.Phone
    End Class

    Public Class Customers
        Implements ICustomers
        Private ReadOnly val_items As New List(Of ICustomer)

        Public Function AddNew() As ICustomer Implements ICustomers.AddNew
            Dim item As New Customer
            Me.val_items.Add(item)
            Return item
        End Function

        Public ReadOnly Property Schema() As BusinessObjectSchema Implements IBusinessObjectCollection.Schema
            Get
                Return New BusinessObjectSchema(GetType(ICustomer))
            End Get
        End Property
    End Class

    Public Class CustomerAddresses
        Implements ICustomerAddresses
        Private ReadOnly val_items As New List(Of ICustomerAddress)

        Public Function AddNew() As ICustomerAddress Implements ICustomerAddresses.AddNew
            Dim item As New CustomerAddress
            Me.val_items.Add(item)
            Return item
        End Function

        Public ReadOnly Property Schema() As BusinessObjectSchema Implements IBusinessObjectCollection.Schema
            Get
                Return New BusinessObjectSchema(GetType(ICustomerAddress))
            End Get
        End Property
    End Class

    Public Class CustomerDirectory
        Implements ICustomerDirectory
        Private ReadOnly val_items As New List(Of ICustomerContact)

        Public Function AddNew() As ICustomerContact Implements ICustomerDirectory.AddNew
            Dim item As New CustomerContact
            Me.val_items.Add(item)
            Return item
        End Function

        Public ReadOnly Property Schema() As BusinessObjectSchema Implements IBusinessObjectCollection.Schema
            Get
                Return New BusinessObjectSchema(GetType(ICustomerContact))
            End Get
        End Property
    End Class

End Namespace
