' Stand-in for CALNENIX.Enumerations of the business-object API, which is not served anywhere.
' It holds only the namespace the generator parses out of "CALNENIX.API.CustomerInfo.ICustomers".

Namespace CALNENIX.Enumerations

    Public Enum NamespaceEnum
        CustomerInfo
    End Enum

End Namespace
