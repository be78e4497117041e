Imports System.CodeDom
Imports System.Reflection
Imports CALNENIX.API.Core
Imports System.Linq
Imports System.Web.Services

Namespace CodeDOM

''' <summary>
''' Builds a CodeDOM compile unit mirroring one web service type. It holds the shared prerequisite
''' classes, a stub class deriving from WebService, one method stub per web method, and stubs for
''' every business object collection those methods use. All of the work happens in the constructor.
''' </summary>
Friend NotInheritable Class WSDLGeneratedClassStub

    Public Sub New(ByVal webServiceDefinition As Type)

        Me.val_WebServiceDefinition = webServiceDefinition
        ' The compile unit is new for each instance, so this always creates the namespace that
        ' every generated type goes into.
        Me.val_DefinedTypes = CodeGenerationUtility.CreateOrGetInteroperabilityNamespace(WebServiceStub)

        'Add the definitions for BusinessObject and BusinessObjectCollection
        'This allows us to refer to types defined in the WSDL even if the IDE complains
        CodeGenerationUtility.DefinePrerequisiteClasses(DefinedTypes)


        'Declare the class
        Me.DeclareStubClass(Me.WebServiceDefinition)

        'Each time we come across a business object which needs to be refered to, we define it
        'at that location.

        'Loop through the public instance methods exposed by the class.
        Dim m As MethodInfo
        ' Only public instance methods are considered, inherited ones included. Methods without
        ' WebMethodAttribute, inherited attributes counted, are skipped.
        For Each m In webServiceDefinition.GetMethods(BindingFlags.Public Or BindingFlags.Instance)

            'If it's a web method, convert it to WSDL, otherwise ignore it
            If m.GetCustomAttributes(GetType(WebMethodAttribute), True).Length > 0 Then
                Me.WebServiceClassDeclaration.Members.Add(Me.GenerateMethod(m))
            End If

        Next

    End Sub


    Public ReadOnly Property WebServiceDefinition() As Type
        Get
            Return Me.val_WebServiceDefinition
        End Get
    End Property
    Private val_WebServiceDefinition As Type

    Public ReadOnly Property WebServiceStub() As CodeCompileUnit
        Get
            Return Me.val_WebServiceStub
        End Get
    End Property
    Private val_WebServiceStub As New CodeCompileUnit

    Public ReadOnly Property DefinedTypes() As CodeNamespace
        Get
            Return Me.val_DefinedTypes
        End Get
    End Property
    Private val_DefinedTypes As CodeNamespace

    Public ReadOnly Property WebServiceClassDeclaration() As CodeTypeDeclaration
        Get
            Return Me.val_WebServiceClassDeclaration
        End Get
    End Property
    Private val_WebServiceClassDeclaration As CodeTypeDeclaration

    Public ReadOnly Property DeclaredBusinessObjectCollections() As IDictionary(Of String, String)
        Get
            Return Me.val_DeclaredBusinessObjectCollections
        End Get
    End Property
    ''' <summary>
    ''' Used as a set of collection full names already declared; the values are always Nothing. It
    ''' stops a collection reached from several methods or parameters from getting duplicate stubs.
    ''' </summary>
    Private val_DeclaredBusinessObjectCollections As IDictionary(Of String, String) = New Dictionary(Of String, String)

    Private Sub DeclareStubClass(ByVal webServiceDefinition As Type)


        Me.val_WebServiceClassDeclaration = New CodeTypeDeclaration(webServiceDefinition.Name)
        CodeGenerationUtility.DefineClassXmlAttributes(WebServiceClassDeclaration)

        Me.val_WebServiceClassDeclaration.BaseTypes.Add(New CodeTypeReference("System.Web.Services.WebService"))
        Me.DefinedTypes.Types.Add(WebServiceClassDeclaration)

        Dim attributes() As WebServiceAttribute
        attributes = CType(webServiceDefinition.GetCustomAttributes(GetType(WebServiceAttribute), True), WebServiceAttribute())
        ' Zero or several WebServiceAttribute instances make the whole generation fail, and the
        ' handler returns the message.
        If attributes.Length <> 1 Then
            Throw New ArgumentException("The Web Service must have only one WebServiceAttribute declared.")
        End If

        'We create a web service attribute from the reflected type, and apply it to the stub of this
        'web service being created from WSDL.
        Me.WebServiceClassDeclaration.CustomAttributes.Add(New CodeAttributeDeclaration( _
         "System.Web.Services.WebServiceAttribute", _
         New CodeAttributeArgument() _
         { _
          New CodeAttributeArgument("Description", New CodePrimitiveExpression(attributes(0).Description)), _
          New CodeAttributeArgument("Name", New CodePrimitiveExpression(attributes(0).Name)), _
          New CodeAttributeArgument("Namespace", New CodePrimitiveExpression(attributes(0).Namespace)) _
         } _
        ))

        ' Ditto for web service binding
        Dim bindingAttributes() As WebServiceBindingAttribute
        bindingAttributes = CType(webServiceDefinition.GetCustomAttributes(GetType(WebServiceBindingAttribute), True), WebServiceBindingAttribute())
        ' The binding attribute is optional. Only the first one is copied when several are
        ' present.
        If bindingAttributes.Length > 0 Then
            Me.WebServiceClassDeclaration.CustomAttributes.Add(New CodeAttributeDeclaration( _
             "System.Web.Services.WebServiceBindingAttribute", _
             New CodeAttributeArgument() _
             { _
              New CodeAttributeArgument("Name", New CodePrimitiveExpression(bindingAttributes(0).Name)), _
              New CodeAttributeArgument("Namespace", New CodePrimitiveExpression(bindingAttributes(0).Namespace)), _
              New CodeAttributeArgument("Location", New CodePrimitiveExpression(bindingAttributes(0).Location)), _
              New CodeAttributeArgument("ConformsTo", New CodeTypeReferenceExpression("System.Web.Services.WsiProfiles." & bindingAttributes(0).ConformsTo.ToString())) _
             } _
            ))
        End If
    End Sub


    Private Function GenerateMethod(ByVal methodInfo As MethodInfo) As CodeMemberMethod

        Dim wsdlMethod As New CodeMemberMethod

        wsdlMethod.Name = methodInfo.Name
        wsdlMethod.Attributes = MemberAttributes.Public


        'Add attribute to decorate this web method.
        wsdlMethod.CustomAttributes.Add(New CodeAttributeDeclaration("System.Web.Services.WebMethodAttribute"))

        ' Resolving the return type may declare collection stubs as a side effect, before any
        ' parameter is visited.
        Dim returnTypeFullName As String = Me.EnsureThatTypeIsDefinedAndGetItsStubType(methodInfo.ReturnType)


        wsdlMethod.ReturnType = New CodeTypeReference(returnTypeFullName)
        For Each paramInfo As ParameterInfo In methodInfo.GetParameters
            Dim direction As FieldDirection = FieldDirection.In
            Dim paramType As String = paramInfo.ParameterType.FullName
            ' ByRef parameter types end in "&" in reflection names. IsOut separates Out from Ref.
            If paramType.EndsWith("&") Then
                paramType = paramType.Substring(0, paramType.Length - 1)
                If paramInfo.IsOut Then
                    direction = FieldDirection.Out
                Else
                    direction = FieldDirection.Ref
                End If
            End If

            'Find out param type (check if it's a business object)
            Dim expr As New CodeParameterDeclarationExpression(Me.EnsureThatTypeIsDefinedAndGetItsStubType(paramInfo.ParameterType), paramInfo.Name)
            expr.Direction = direction
            wsdlMethod.Parameters.Add(expr)
            ' The stub is compiled as C#, which wants an Out parameter assigned before returning.
            If direction = FieldDirection.Out Then
                wsdlMethod.Statements.Add(New CodeAssignStatement(New CodeArgumentReferenceExpression(paramInfo.Name), New CodeDefaultValueExpression(expr.Type)))
            End If
        Next

        ' The body only assigns defaults, because the stub describes the signature and nothing else.
        If methodInfo.ReturnType.FullName <> "System.Void" Then
            wsdlMethod.Statements.Add(New CodeMethodReturnStatement(New CodeDefaultValueExpression(New CodeTypeReference(returnTypeFullName))))
        End If

        Return wsdlMethod

    End Function

    ''' <summary>
    ''' Returns the name to use in the stub. Ordinary types keep their full name. Business objects
    ''' and their collections get the short name, declaring the collection stub first if needed. A
    ''' parameter of type ICustomers gives "Customers".
    ''' </summary>
    Private Function EnsureThatTypeIsDefinedAndGetItsStubType(ByVal type As Type) As String

        'Returns the fullname of the newly-declared stub.

        Dim fn As String = type.FullName
        If fn.EndsWith("&") Then
            fn = fn.Substring(0, fn.Length - 1)
            ' Reloads the element type from the same assembly so the interface checks below see it
            ' rather than the ByRef type.
            type = type.Assembly.GetType(fn)
        End If

        'Check if the type is an IBusinessObjectCollection or IBusinessObject, and if so, make sure it's declared.

        If type.GetInterface("CALNENIX.API.Core.IBusinessObjectCollection") IsNot Nothing Then
            fn = CodeGenerationUtility.GetNameFromFullName(fn)
            If Not DeclaredBusinessObjectCollections.ContainsKey(type.FullName) Then
                Me.DeclareBusinessObjectCollection(type)
            End If
        End If
        If type.GetInterface("CALNENIX.API.Core.IBusinessObject") IsNot Nothing Then
            fn = CodeGenerationUtility.GetNameFromFullName(fn)
            'If we encounter a business object, we make sure its collection is defined
            'If it's not yet defined, we declare it and record the fact
            Dim bc As Type = FindCollectionOfBusinessObjects(type)
            If Not DeclaredBusinessObjectCollections.ContainsKey(bc.FullName) Then
                DeclareBusinessObjectCollection(bc)
            End If
        End If
        Return fn
    End Function

    ''' <summary>
    ''' Scans only the exported types of the item's own assembly, and the first collection whose
    ''' AddNew returns this type wins. Every collection checked before a match must have AddNew, or
    ''' FetchBusinessObjectInterfaceType throws.
    ''' </summary>
    Private Function FindCollectionOfBusinessObjects(ByVal businessObjectType As Type) As Type
        Dim boc As Type
        For Each boc In businessObjectType.Assembly.GetExportedTypes()
            If boc.GetInterface("CALNENIX.API.Core.IBusinessObjectCollection") Is Nothing Then
                Continue For
            End If

            Dim bo As Type = CodeGenerationUtility.FetchBusinessObjectInterfaceType(boc)
            If bo.FullName = businessObjectType.FullName Then Return boc
        Next

        Throw New ApplicationException("Couldn't find a business object collection containing " & businessObjectType.FullName)
    End Function

    Private Sub DeclareBusinessObjectCollection(ByVal collectionType As Type)

        Dim fn As String = collectionType.FullName
        Dim lastperiod As Integer = fn.LastIndexOf(".")

        Dim bocName As String = fn.Substring(lastperiod + 1)
        'Also strip the I if it is there (interfaces are names with "I" preceding them)
        If bocName.StartsWith("I") AndAlso Char.IsUpper(bocName(1)) Then bocName = bocName.Substring(1)

        Dim bocNamespace As String
        ' The segment between the last two periods is taken as the namespace.
        ' "A.B.Sales.ISalesLineBOColl" gives "Sales", which must be a NamespaceEnum member name or
        ' Enum.Parse throws.
        Dim namespaceLength As Integer = fn.LastIndexOf(".", lastperiod - 1)
        bocNamespace = fn.Substring(namespaceLength + 1, lastperiod - namespaceLength - 1)
        Dim knightNamespace As CALNENIX.Enumerations.NamespaceEnum = CType([Enum].Parse(GetType(CALNENIX.Enumerations.NamespaceEnum), bocNamespace), CALNENIX.Enumerations.NamespaceEnum)
        'Define a stub for the business object collection and its child type.
        Dim boc As Object = [Global].GetCollection("STARTUP", "STARTUP", knightNamespace, bocName)

        ' A live instance is needed because GenerateBusinessObjectStub reads its Schema.
        CodeGenerationUtility.GenerateBusinessObjectStub(CType(boc, IBusinessObjectCollection), Me.DefinedTypes)

        ' Recorded only after the stub is generated, so a failure leaves the collection unmarked.
        Me.DeclaredBusinessObjectCollections(collectionType.FullName) = Nothing
    End Sub

End Class

End Namespace
