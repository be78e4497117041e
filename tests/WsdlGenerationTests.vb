Imports System.CodeDom
Imports System.Runtime.InteropServices
Imports System.Web.Services
Imports System.Xml.Linq
Imports CALNENIX.API.Core
Imports CALNENIX.API.Wsdl.CodeDOM
Imports Xunit

''' <summary>
''' The WebService attribute is present so that generation goes ahead; compare
''' ServiceWithoutAttribute below, which is refused for lacking it.
''' </summary>
<WebService(Namespace:="http://tempuri.org/")>
Public Class ByRefService
    Inherits WebService

    ''' <summary>
    ''' One ByRef and one Out parameter test how parameters are split between the request message
    ''' and the response message.
    ''' </summary>
    <WebMethod()>
    Public Sub Swap(ByRef text As String, <Out()> ByRef count As Integer)
    End Sub
End Class

''' <summary>
''' The class is identical to a valid service except that it lacks the WebService attribute, so the
''' test's ArgumentException can come from nothing else.
''' </summary>
Public Class ServiceWithoutAttribute
    Inherits WebService

    <WebMethod()>
    Public Function Ping() As String
        Return "pong"
    End Function
End Class

''' <summary>
''' The interface declares no AddNew, so FetchBusinessObjectInterfaceType has no item type to read
''' and throws NotSupportedException.
''' </summary>
Public Interface ICollectionWithoutAddNew
    Inherits IBusinessObjectCollection
End Interface

Public Class WsdlGenerationTests

    Private Shared ReadOnly SchemaNs As XNamespace = "http://www.w3.org/2001/XMLSchema"
    Private Shared ReadOnly WsdlNs As XNamespace = "http://schemas.xmlsoap.org/wsdl/"

    ''' <summary>
    ''' Gives the name attribute of each matching descendant. CStr on a missing attribute yields
    ''' Nothing, so anonymous types show up as Nothing in the list rather than being skipped.
    ''' </summary>
    Private Shared Function Names(ByVal parent As XContainer, ByVal element As XName) As List(Of String)
        Return parent.Descendants(element).Select(Function(e) CStr(e.Attribute("name"))).ToList()
    End Function

    <Fact>
    Public Sub WsdlOfBogusWebService()
        Dim text As String = WsdlGenerationHelper.GenerateWsdlForService(GetType(BogusWebService), "http://localhost:1175/BogusWebService.asmx")
        ' No XML declaration: the handler answers in UTF-8, which a declared "utf-16" would contradict.
        Assert.StartsWith("<wsdl:definitions", text)
        Dim wsdl As XDocument = XDocument.Parse(text)

        ' Only the first portType is read. The names are sorted before the comparison, so the
        ' order of the operations in the WSDL does not matter.
        Dim operations As List(Of String) = Names(wsdl.Descendants(WsdlNs + "portType").First(), WsdlNs + "operation")
        Assert.Equal({"GetAndReturnBusinessObject", "GetBusinessObject", "HelloWorld", "ProvideBusinessObject"}, operations.OrderBy(Function(n) n))

        ' Nothing entries, which are the anonymous complex types nested inside elements, are
        ' dropped. Each class in the stub must then appear exactly once by name, so a type reached
        ' through several operations must not be emitted twice.
        Dim types As List(Of String) = Names(wsdl, SchemaNs + "complexType").Where(Function(n) n IsNot Nothing).ToList()
        For Each stub As String In {"Customer", "Customers", "CustomerAddress", "CustomerAddresses", "CustomerContact", "CustomerDirectory", "BusinessObject", "BusinessObjectCollection"}
            Assert.Equal(1, types.Where(Function(n) n = stub).Count())
        Next

        ' Address elements are matched by local name alone, so each of them is checked whatever
        ' its namespace, and each must carry the location passed in.
        Dim addresses = wsdl.Descendants().Where(Function(e) e.Name.LocalName = "address").Select(Function(e) CStr(e.Attribute("location")))
        Assert.NotEmpty(addresses)
        Assert.All(addresses, Sub(a) Assert.Equal("http://localhost:1175/BogusWebService.asmx", a))
    End Sub

    <Fact>
    Public Sub BusinessObjectStubKeepsDescribableValuePropertiesOnly()
        ' The stub's CodeDOM is inspected directly and is never compiled.
        Dim stub As New WSDLGeneratedClassStub(GetType(BogusWebService))
        Dim customer As CodeTypeDeclaration = stub.DefinedTypes.Types.Cast(Of CodeTypeDeclaration)().Single(Function(t) t.Name = "Customer")
        ' Maps each property to its type name. Framework types appear as full names such as
        ' System.Int32, while generated stub types appear by short name.
        Dim properties = customer.Members.OfType(Of CodeMemberProperty)().ToDictionary(Function(p) p.Name, Function(p) p.Type.BaseType)

        Assert.Equal("BusinessObject", customer.BaseTypes(0).BaseType)
        ' Status is declared as ICustomerStatus, which inherits ICode, so it is expected to become
        ' the generated Code type.
        Assert.Equal("Code", properties("Status"))
        Assert.Equal("System.Int32", properties("CustomerNumber"))
        Assert.Equal("System.String", properties("Name"))
        Assert.Equal("System.Decimal", properties("CreditLimit"))
        ' AddedBy has the same String type as the kept Name property, yet both it and Balance are
        ' expected to be absent, so the choice of properties is not made by type alone.
        Assert.False(properties.ContainsKey("Balance"))
        Assert.False(properties.ContainsKey("AddedBy"))
    End Sub

    <Fact>
    Public Sub ByRefParametersGoBothWaysAndOutParametersOnlyBack()
        Dim wsdl As XDocument = XDocument.Parse(WsdlGenerationHelper.GenerateWsdlForService(GetType(ByRefService), "http://localhost:1175/ByRefService.asmx"))
        ' Keyed by top-level schema element names with ordinal comparison. Swap is the request
        ' wrapper and SwapResponse is the response wrapper.
        Dim elements = wsdl.Descendants(SchemaNs + "schema").Elements(SchemaNs + "element").ToDictionary(Function(e) CStr(e.Attribute("name")), Function(e) e, StringComparer.Ordinal)

        ' The ByRef text goes both ways, but the Out count appears only in the response: {"text"}
        ' here and {"text", "count"} below.
        Assert.Equal({"text"}, Names(elements("Swap"), SchemaNs + "element"))
        Assert.Equal({"text", "count"}, Names(elements("SwapResponse"), SchemaNs + "element"))
    End Sub

    <Fact>
    Public Sub GetNameFromFullNameDropsNamespaceAndInterfacePrefix()
        ' The namespace and the leading "I" are removed. "Invoices", which has no "I", keeps its
        ' name, and "ICodes" shows that a bare name with no namespace also works.
        Assert.Equal("Customers", CodeGenerationUtility.GetNameFromFullName("CALNENIX.API.CustomerInfo.ICustomers"))
        Assert.Equal("Invoices", CodeGenerationUtility.GetNameFromFullName("CALNENIX.API.Sales.Invoices"))
        Assert.Equal("Codes", CodeGenerationUtility.GetNameFromFullName("ICodes"))
    End Sub

    <Fact>
    Public Sub ServiceWithoutWebServiceAttributeIsRefused()
        Dim ex = Assert.Throws(Of ArgumentException)(Function() WsdlGenerationHelper.GenerateWsdlForService(GetType(ServiceWithoutAttribute), "http://localhost:1175/ServiceWithoutAttribute.asmx"))
        Assert.Equal("The Web Service must have only one WebServiceAttribute declared.", ex.Message)
    End Sub

    <Fact>
    Public Sub CollectionWithoutAddNewIsRefused()
        Dim ex = Assert.Throws(Of NotSupportedException)(Function() CodeGenerationUtility.FetchBusinessObjectInterfaceType(GetType(ICollectionWithoutAddNew)))
        Assert.Equal("The business object collection CALNENIX.API.Wsdl.Tests.ICollectionWithoutAddNew does not support the AddNew method, which is required to fetch the type of the child collection item.", ex.Message)
    End Sub

End Class
