' A sample ASMX service whose web methods take and return business-object interface types, giving
' the WSDL generator signatures to describe.
Imports System.Web.Services
Imports CALNENIX.API.CustomerInfo

''' <summary>
''' The stub builder requires exactly one WebService attribute and copies its Description, Name and
''' Namespace.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class BogusWebService
    Inherits System.Web.Services.WebService

    <WebMethod()> _
    Public Function HelloWorld() As String
        Return "Hello World"
    End Function

    <WebMethod()> _
    Public Sub GetBusinessObject(ByVal obj As ICustomer)

    End Sub

    <WebMethod()> _
    Public Function ProvideBusinessObject() As ICustomerAddresses
        Return Nothing
    End Function

    <WebMethod()> _
    Public Function GetAndReturnBusinessObject(ByVal obj As ICustomers) As ICustomerDirectory
        Return obj
    End Function

End Class
