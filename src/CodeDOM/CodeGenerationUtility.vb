Imports System.CodeDom
Imports System.Reflection
Imports CALNENIX.API.Core
Imports System.ComponentModel
Imports System.Xml

Namespace CodeDOM

Friend NotInheritable Class CodeGenerationUtility

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds a public property backed by a field named "val_" plus the name with its first letter
    ''' lowered. For example, "PrimaryKeys" gets the field "val_primaryKeys". propertyType is a
    ''' plain type name string, so array names such as "ValidationIssue[]" pass through unchanged.
    ''' </summary>
    Public Shared Sub DefineProperty(ByVal typeDeclaration As CodeTypeDeclaration, ByVal propertyName As String, ByVal propertyType As String)

        If typeDeclaration Is Nothing Then
            Throw New ArgumentNullException("typeDeclaration")
        End If
        If propertyName Is Nothing Then
            Throw New ArgumentNullException("propertyName")
        End If
        If propertyType Is Nothing Then
            Throw New ArgumentNullException("propertyType")
        End If
        ' Checked before Substring(0, 1), which would throw on an empty name.
        If propertyName.Length <= 0 Then
            Throw New ArgumentException("The string supplied with the propertyName argument must not be empty.")
        End If

        Dim fieldName As String = "val_" & propertyName.Substring(0, 1).ToLower() & propertyName.Substring(1)

        Dim fieldDeclaration As New CodeMemberField(propertyType, fieldName)


        Dim propertyCMP As New CodeMemberProperty

        propertyCMP.Name = propertyName
        propertyCMP.Type = New CodeTypeReference(propertyType)
        propertyCMP.Attributes = MemberAttributes.Public


        'This gets the property name to return the value of the declared field, or value
        propertyCMP.GetStatements.Add(New CodeMethodReturnStatement(New CodeFieldReferenceExpression(New CodeThisReferenceExpression(), fieldName)))
        'This sets the property name to set the value of the declared field, or value
        propertyCMP.SetStatements.Add(New CodeAssignStatement(New CodeFieldReferenceExpression(New CodeThisReferenceExpression(), fieldName), New CodePropertySetValueReferenceExpression))
        typeDeclaration.Members.Add(fieldDeclaration)
        typeDeclaration.Members.Add(propertyCMP)

    End Sub

    Public Shared Sub DefineClassXmlAttributes(ByVal classDeclaration As CodeTypeDeclaration)

    End Sub

    ''' <summary>
    ''' Must run before any business object stub is added, because those stubs name BusinessObject
    ''' and BusinessObjectCollection as base types. Types are added to the namespace in the order
    ''' written here.
    ''' </summary>
    Public Shared Sub DefinePrerequisiteClasses(ByVal wsdlTypes As CodeNamespace)
        'Declare the classes shared by all business objects so that they are inserted into the WSDL
        'ahead of the business objects (GLAccountsBO for example) and their collections,
        'which are needed to provide a return value for service methods.
        With wsdlTypes.Imports
            .Add(New CodeNamespaceImport("System"))
            .Add(New CodeNamespaceImport("System.Text"))
            .Add(New CodeNamespaceImport("System.IO"))
            .Add(New CodeNamespaceImport("System.Xml"))
        End With


        Dim validationIssueResponse As CodeTypeDeclaration = New CodeTypeDeclaration("ValidationIssueResponse")
        DefineClassXmlAttributes(validationIssueResponse)
        DefineProperty(validationIssueResponse, "Value", "System.String")
        DefineProperty(validationIssueResponse, "Reference", "System.String")
        DefineProperty(validationIssueResponse, "Description", "System.String")
        wsdlTypes.Types.Add(validationIssueResponse)

        Dim validationIssue As CodeTypeDeclaration = New CodeTypeDeclaration("ValidationIssue")
        DefineClassXmlAttributes(validationIssue)
        DefineProperty(validationIssue, "Key", "System.String")
        DefineProperty(validationIssue, "Message", "System.String")
        DefineProperty(validationIssue, "Severity", "System.String")
        DefineProperty(validationIssue, "Caption", "System.String")
        DefineProperty(validationIssue, "ResponseRequired", "System.Boolean")
        DefineProperty(validationIssue, "Responses", "ValidationIssueResponse[]")
        DefineProperty(validationIssue, "Response", "ValidationIssueResponse")
        DefineProperty(validationIssue, "Responded", "System.Boolean")
        DefineProperty(validationIssue, "Reference", "System.String")
        wsdlTypes.Types.Add(validationIssue)

        Dim codeEntry As CodeTypeDeclaration = New CodeTypeDeclaration("CodeEntry")
        DefineClassXmlAttributes(codeEntry)
        DefineProperty(codeEntry, "Code", "System.String")
        DefineProperty(codeEntry, "Description", "System.String")
        wsdlTypes.Types.Add(codeEntry)

        Dim code As CodeTypeDeclaration = New CodeTypeDeclaration("Code")
        DefineClassXmlAttributes(code)
        DefineProperty(code, "Value", "System.String")
        DefineProperty(code, "CodeEntries", "CodeEntry[]")
        wsdlTypes.Types.Add(code)

        '===========================================================================================
        'Define the BusinessObject class inserted at the top of the WSDL 
        Dim boDeclaration As New CodeTypeDeclaration("BusinessObject")

        DefineClassXmlAttributes(boDeclaration)

        'Defines the 'Guid' property which all business objects have.
        DefineProperty(boDeclaration, "Guid", "System.String")

        'Declare the BusinessObject class in the WSDL
        wsdlTypes.Types.Add(boDeclaration)

        '===========================================================================================
        'Define the BusinessObjectCollection class inserted at the top of the WSDL
        Dim boColDeclaration As New CodeTypeDeclaration("BusinessObjectCollection")

        DefineClassXmlAttributes(boColDeclaration)

        'The BusinessObjectCollection class also defines some properties shared by all business objects:
        'Specifically, ValidationIssues and PrimaryKeys

        'Create the ValidationIssues array
        DefineProperty(boColDeclaration, "ValidationIssues", "ValidationIssue[]")

        'Create the PrimaryKeys array
        DefineProperty(boColDeclaration, "PrimaryKeys", "System.String[]")

        'Declare the BusinessObjectCollection class in the WSDL
        wsdlTypes.Types.Add(boColDeclaration)
    End Sub

    ''' <summary>
    ''' Returns the type name to declare for a value property, or Nothing when it cannot be
    ''' described. On Nothing the caller drops the property.
    ''' </summary>
    Public Shared Function DetectItemType(ByVal apiPropertyInfo As IValuePropertyInfo) As String

        ' Matched by full interface name, case-sensitively. An ICode type maps to the Code stub
        ' before the simple-type list is looked at.
        If apiPropertyInfo.Type.GetInterface("CALNENIX.API.Core.ICode", False) IsNot Nothing Then
            'If it is a code, the property is declared with the Code stub as its type.
            Return "Code"
        Else

            'We need to discover the type of the property
            Select Case apiPropertyInfo.Type.FullName

                'Any value that will be returned to a consumer or serialized must be a type the WSDL can describe.

                'Standard simple types that we accept: Boolean, int32(ID), Decimal, ect....
                Case "System.String", "System.Int32", "System.Int64", "System.Boolean", "System.Decimal", "System.DateTime"
                    Return apiPropertyInfo.Type.FullName
                ' The match is on the exact full name, so enums, nullable values, Double and every
                ' other type also land here.
                Case Else
                    'All other types (IE: Classes / Objects) are stripped from the return type in the WSDL
                    Return Nothing
            End Select

        End If
    End Function

    ''' <summary>
    ''' The item type is the return type of the public instance AddNew method. A collection without
    ''' AddNew fails here rather than producing an empty stub.
    ''' </summary>
    Public Shared Function FetchBusinessObjectInterfaceType(ByVal businessObjectCollectionType As Type) As Type
        Dim addNewMethod As MethodInfo = businessObjectCollectionType.GetMethod("AddNew", System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)

        If addNewMethod Is Nothing Then
            Throw New NotSupportedException("The business object collection " & businessObjectCollectionType.FullName & " does not support the AddNew method, which is required to fetch the type of the child collection item.")
        End If

        Return addNewMethod.ReturnType
    End Function

    Public Shared Function FetchBusinessObjectName(ByVal businessObjectCollectionType As Type) As String
        Dim result As String = FetchBusinessObjectInterfaceType(businessObjectCollectionType).Name

        'Also strip the I if it is there (interfaces are named beginning with I, e.g., ISalesLineBOColl)
        If result.StartsWith("I") Then result = result.Substring(1)

        Return result
    End Function

    Public Shared Function GetBusinessObjectCollectionName(ByVal businessObjectCollection As IBusinessObjectCollection)
        Return GetNameFromFullName(businessObjectCollection.GetType().FullName)
    End Function

    ''' <summary>
    ''' Keeps the text after the last period and drops an interface "I" prefix.
    ''' "CALNENIX.API.Core.ICustomers" gives "Customers", while "Invoices" stays as it is because its
    ''' second letter is lowercase. With no period the whole string is used.
    ''' </summary>
    Public Shared Function GetNameFromFullName(ByVal fullBusinessObjectCollectionName As String)

        Dim periodLocation As Integer = fullBusinessObjectCollectionName.LastIndexOf(".")

        ' LastIndexOf returns -1 when there is no period, so start at 0.
        If periodLocation < 0 Then
            periodLocation = 0
        Else
            periodLocation = periodLocation + 1
        End If

        Dim result As String = fullBusinessObjectCollectionName.Substring(periodLocation)

        'Also strip the I if it is there (interfaces are named beginning with I, e.g., ISalesLineBOColl)
        If result.StartsWith("I") And Char.IsUpper(result(1)) Then
            result = result.Substring(1)
        End If

        Return result
    End Function


    ''' <summary>
    ''' Adds two types to wsdlTypes. The first is the item stub, named from AddNew's return type and
    ''' deriving from BusinessObject. The second is the collection stub, named after the runtime
    ''' class and holding an Item array. Nothing here checks whether they already exist, so callers
    ''' must track that.
    ''' </summary>
    Public Shared Sub GenerateBusinessObjectStub(ByVal businessObjectCollection As IBusinessObjectCollection, ByVal wsdlTypes As CodeNamespace)

        Dim boName As String = FetchBusinessObjectName(businessObjectCollection.GetType())

        '-----------------------------------------------------------------------------
        'Declare the type for the child item.

        Dim boDeclaration As New CodeTypeDeclaration(boName)

        DefineClassXmlAttributes(boDeclaration)

        'If we have a business object collection of AccountHeaderBOColl, then
        'when you make a function call on it that returns the Item array, you'll be getting back
        'an array of AccountHeaderBO.

        'AccountHeaderBOColl implements this interface called IAccountHeaderBOColl, which 
        'contains a method called AddNew.  AddNew creates and adds a new account header "itemBO" to
        'the collection, and then returns it to the caller as an IAccountHeaderBO.  The type of
        'IAccountHeaderBO is what we want to interrogate here so that we can perform on
        'IAccountHeaderBO the same set of operations which we are about to perform on the
        'collection.
        '-----------------------------------------------------------------------------
        'This is the type that lives inside the collection class you see in the WSDL
        boDeclaration.BaseTypes.Add("BusinessObject")

        'This bit of WSDL code iterates the schema of the business object.  IOW, it loops
        'through the properties of the class.  By schema, we mean the properties of the
        'object, nothing else.


        'It tries to convert each property in the API into a property which can be exposed in WSDL.
        'If it can't figure out an appropriate type for the property, it throws them out.

        Dim propertyType As String
        Dim item As IValuePropertyInfo
        ' Properties come from the collection's Schema, not from reflection on the item type, so
        ' the stub lists only what the schema exposes.
        For Each item In businessObjectCollection.Schema.ValueProperties

            propertyType = DetectItemType(item)
            ' Properties of unsupported types are skipped silently instead of failing generation.
            If propertyType Is Nothing Then
                Continue For
            End If

            'Here we make an adjustment for properties which are not exposed,
            'mainly the audit-trail fields (AddedBy, AddedOn, ChangedBy, and ChangedOn).
            Select Case item.Name
                Case "AddedBy" : Continue For
                Case "AddedOn" : Continue For
                Case "ChangedBy" : Continue For
                Case "ChangedOn" : Continue For
            End Select

            DefineProperty(boDeclaration, item.Name, propertyType)
        Next

        DefineProperty(boDeclaration, "PropertiesToDefault", "String[]")

        wsdlTypes.Types.Add(boDeclaration)

        '-----------------------------------------------------------------------------
        'Declare the type for the collection: this goes inside the namespace itself.

        boDeclaration = New CodeTypeDeclaration(businessObjectCollection.GetType().Name)

        DefineClassXmlAttributes(boDeclaration)

        boDeclaration.BaseTypes.Add("BusinessObjectCollection")

        'Add the items to the collection
        DefineProperty(boDeclaration, "Item", boName & "[]")

        wsdlTypes.Types.Add(boDeclaration)

    End Sub

    ''' <summary>
    ''' Returns the "CALNENIX.API.Interoperability" namespace already in the unit, or creates and
    ''' adds it once, so repeated calls share one namespace.
    ''' </summary>
    Public Shared Function CreateOrGetInteroperabilityNamespace(ByVal compileUnit As CodeCompileUnit) As CodeNamespace

        Dim result As CodeNamespace = Nothing
        For Each item As CodeNamespace In compileUnit.Namespaces

            If item.Name = "CALNENIX.API.Interoperability" Then
                result = item
                Exit For
            End If

        Next

        If result Is Nothing Then
            result = New CodeNamespace("CALNENIX.API.Interoperability")
            compileUnit.Namespaces.Add(result)
        End If

        Return result

    End Function

End Class

End Namespace
