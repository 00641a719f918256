Imports System.Runtime.CompilerServices

''' <summary>
''' FindAncestorOfType: the nearest element of a type above an element, through the visual tree
''' and then the logical tree (ApplicationUtilities finds its hosting Window this way).
''' </summary>
Public Module FindAncestorExtensions

    <Extension()>
    Public Function FindAncestorOfType(ByVal element As DependencyObject, ByVal ancestorType As Type) As DependencyObject
        Dim current As DependencyObject = element
        While current IsNot Nothing
            Dim parent As DependencyObject = If(TypeOf current Is Visual OrElse TypeOf current Is Media3D.Visual3D, VisualTreeHelper.GetParent(current), Nothing)
            If parent Is Nothing Then parent = LogicalTreeHelper.GetParent(current)
            If parent IsNot Nothing AndAlso ancestorType.IsInstanceOfType(parent) Then Return parent
            current = parent
        End While
        Return Nothing
    End Function

End Module
