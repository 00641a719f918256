' Checks and marks WPF binding errors across a whole element tree. GetTree gathers the root, its
' logical children and their visual subtrees into one list. For each node's type, reflection finds
' public static DependencyProperty members, inherited ones included, and GetDependencyProperty
' reads each one's value. BindingOperations then finds which properties are bound.
' ShowValidationErrors uses that to mark chosen bindings invalid, while IsValid sends each bound
' property to RetrieveBindingError, which turns an existing binding error into a readable message.
Imports System
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Reflection

Friend NotInheritable Class ValidationHelperOld

    ''' <summary>
    ''' Private constructor; every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Show the validation errors on an element
    ''' </summary>
    Public Shared Sub ShowValidationErrors(ByVal elementDisplayingObject As FrameworkElement, ByVal propertiesInError As List(Of ValvivioValidationError))

        ' The tree is built once and then scanned in full for each error, so the cost grows as
        ' errors × nodes × static members per node type.
        Dim treeNodes As New List(Of DependencyObject)
        GetTree(elementDisplayingObject, treeNodes)
        For Each e As ValvivioValidationError In propertiesInError
            For Each thing As DependencyObject In treeNodes
                ShowValidationError(thing, e)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Marks a binding invalid only when the element's DataContext equals the error's Instance and
    ''' the binding path appears in the error's PropertyNames. Validation.MarkInvalid keeps the
    ''' error in place until the binding next updates its source.
    ''' </summary>
    Private Shared Sub ShowValidationError(ByVal element As DependencyObject, ByVal validationError As ValvivioValidationError)

        Const staticFlags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
        Dim members As MemberInfo() = element.[GetType]().GetMembers(staticFlags)
        For Each member As MemberInfo In members

            Dim dp As DependencyProperty = Nothing
            dp = GetDependencyProperty(element, member)
            If dp IsNot Nothing Then

                Dim binding As Binding = BindingOperations.GetBinding(element, dp)
                If binding IsNot Nothing Then
                    If TypeOf element Is FrameworkElement Then
                        Dim frameworkElement As FrameworkElement = CType(element, FrameworkElement)
                        ' Path.Path is matched as written, so a nested path such as "A.B" must
                        ' appear in PropertyNames in that exact form.
                        If frameworkElement.DataContext IsNot Nothing AndAlso Object.Equals(frameworkElement.DataContext, validationError.Instance) AndAlso validationError.PropertyNames.Contains(binding.Path.Path) Then
                            Dim be As BindingExpression = frameworkElement.GetBindingExpression(dp)
                            ' ExceptionValidationRule is attached as the rule object; the message
                            ' shown comes from the error's ErrorMessage.
                            Dim ve As ValidationError = New ValidationError(New ExceptionValidationRule(), be, validationError.ErrorMessage, Nothing)
                            Validation.MarkInvalid(be, ve)
                        End If
                    End If
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Signature for the per-binding callback; errorMessages is the caller's list, which the
    ''' callback appends to.
    ''' </summary>
    Private Delegate Sub FoundPossibleInvalidBindingCallbackDelegate(ByVal element As FrameworkElement,
                                                                    ByVal binding As Binding,
                                                                    ByVal dp As DependencyProperty,
                                                                    ByVal errorMessages As List(Of String))

    ''' <summary>
    ''' Returns true if the bindings on the target element are all valid.
    ''' </summary>
    Public Shared Function IsValid(ByVal element As FrameworkElement, ByVal errorMessages As List(Of String)) As Boolean

        ' errorMessages must not be Nothing. Results are appended to it, and the result is True
        ' only if the list is empty afterwards, so a list that already holds one message makes the
        ' result False even when every binding is valid.
        Dim treeNodes As New List(Of DependencyObject)
        GetTree(element, treeNodes)
        CheckValidityOfBindings(treeNodes, AddressOf RetrieveBindingError, errorMessages)
        Return errorMessages.Count = 0

    End Function
    Private Shared Sub CheckValidityOfBindings(ByVal elements As List(Of DependencyObject), ByVal callbackDelegate As FoundPossibleInvalidBindingCallbackDelegate, ByVal validationErrorMessages As List(Of String))

        For Each element As DependencyObject In elements
            Const staticFlags As BindingFlags = BindingFlags.Static Or BindingFlags.Public Or BindingFlags.FlattenHierarchy
            Dim members As MemberInfo() = element.[GetType]().GetMembers(staticFlags)
            For Each member As MemberInfo In members

                Dim dp As DependencyProperty = Nothing
                dp = GetDependencyProperty(element, member)

                If dp IsNot Nothing Then
                    Dim binding As Binding = BindingOperations.GetBinding(element, dp)
                    If binding IsNot Nothing Then
                        If TypeOf element Is FrameworkElement Then
                            ' Elements with no DataContext are skipped, since RetrieveBindingError
                            ' reads the DataContext's type and Name.
                            If (CType(element, FrameworkElement)).DataContext IsNot Nothing Then
                                callbackDelegate(CType(element, FrameworkElement), binding, dp, validationErrorMessages)
                            End If
                        End If
                    End If
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' Only members typed as DependencyProperty are returned; anything else gives Nothing. For
    ''' static fields and properties, the element argument to GetValue is ignored.
    ''' </summary>
    Private Shared Function GetDependencyProperty(ByVal element As DependencyObject, ByVal member As MemberInfo) As DependencyProperty
        Dim dp As DependencyProperty = Nothing
        If member.MemberType = MemberTypes.Field Then
            Dim fi As FieldInfo = CType(member, FieldInfo)
            If GetType(DependencyProperty).IsAssignableFrom(fi.FieldType) Then
                dp = DirectCast(fi.GetValue(element), DependencyProperty)
            End If
        ElseIf member.MemberType = MemberTypes.[Property] Then
            Dim pi As PropertyInfo = CType(member, PropertyInfo)
            If GetType(DependencyProperty).IsAssignableFrom(pi.PropertyType) Then
                dp = DirectCast(pi.GetValue(element, Nothing), DependencyProperty)
            End If
        End If
        Return dp
    End Function

    Private Shared Sub GetVisualTree(ByVal v As Visual, ByVal treeNodes As List(Of DependencyObject))

        ' List.Contains makes each insert a linear scan, but it stops a node reached through both
        ' the logical and visual walks from being added twice.
        If Not treeNodes.Contains(v) Then
            treeNodes.Add(v)
        End If

        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(v) - 1
            GetVisualTree(DirectCast(VisualTreeHelper.GetChild(v, i), Visual), treeNodes)

        Next

    End Sub


    ''' <summary>
    ''' Only FrameworkElements are walked. Each logical child that is a Visual gets its own logical
    ''' walk plus its full visual subtree, and non-Visual logical children such as plain strings are
    ''' skipped. The parent is added after its children, so the root ends up last.
    ''' </summary>
    Private Shared Sub GetTree(ByVal v As DependencyObject, ByVal treeNodes As List(Of DependencyObject))

        Dim startSpaces As String = ""

        If TypeOf v Is FrameworkElement Then
            Dim fe As FrameworkElement = CType(v, FrameworkElement)
            For Each element As Object In LogicalTreeHelper.GetChildren(fe)
                If TypeOf element Is Visual Then
                    GetTree(CType(element, DependencyObject), treeNodes)

                    GetVisualTree(CType(element, Visual), treeNodes)
                End If
            Next

            If Not treeNodes.Contains(fe) Then
                treeNodes.Add(fe)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a "label: error" message for a binding in error. With no source property name, the
    ''' label is the DataContext's Name, if its type has such a property, or else the type name.
    ''' Otherwise the property name is looked up as a localized resource. If that is empty, the
    ''' label falls back to a non-empty DataContext.Name and then to the raw property name. Example:
    ''' property "Port", no resource, DataContext.Name "Gate 1" → "Gate 1: &lt;error text&gt;".
    ''' </summary>
    Private Shared Sub RetrieveBindingError(ByVal element As FrameworkElement, ByVal binding As Binding, ByVal dp As DependencyProperty, ByVal errorMessage As List(Of String))

        Dim be As BindingExpression = element.GetBindingExpression(dp)
        ' A binding with no current error adds nothing.
        If be.HasError Then

            ' SourcePropertyName is a non-public member of BindingExpression, so it is read
            ' through reflection with the Instance and NonPublic flags.
            Dim propertyName As String = DirectCast(GetType(BindingExpression).GetProperty("SourcePropertyName", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic).GetValue(be, Nothing), String)
            Dim TypeOfDataContext As Type
            If propertyName Is Nothing Then
                TypeOfDataContext = element.DataContext.GetType()
                Dim validProperties() As System.Reflection.PropertyInfo = TypeOfDataContext.GetProperties()
                If Array.Find(validProperties, Function(pInfo) pInfo.Name = "Name") IsNot Nothing Then
                    ' DataContext.Name is late-bound, so it resolves at run time against whatever
                    ' object the DataContext holds.
                    errorMessage.Add(String.Format("{0}: {1}", element.DataContext.Name, be.ValidationError.ErrorContent.ToString()))
                Else
                    errorMessage.Add(String.Format("{0}: {1}", TypeOfDataContext.Name, be.ValidationError.ErrorContent.ToString()))
                End If
            Else
                Dim strScreenName As Object = Valvivio.ResourceTools.LocalizationExtension.GetResource(propertyName, Nothing)
                ' The resource comes back as Object, and CStr turns a Nothing result into Nothing,
                ' which IsNullOrEmpty treats as empty.
                If String.IsNullOrEmpty(CStr(strScreenName)) Then
                    TypeOfDataContext = element.DataContext.GetType()
                    Dim validProperties() As System.Reflection.PropertyInfo = TypeOfDataContext.GetProperties()
                    If Array.Find(validProperties, Function(pInfo) pInfo.Name = "Name") IsNot Nothing AndAlso Not String.IsNullOrEmpty(element.DataContext.Name) Then
                        strScreenName = element.DataContext.Name
                    Else
                        strScreenName = propertyName
                    End If
                End If
                errorMessage.Add(String.Format("{0}: {1}", strScreenName, be.ValidationError.ErrorContent.ToString()))

            End If

        End If
    End Sub
End Class
