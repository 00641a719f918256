' Chooses the editor template for a filter property. SelectTemplate casts the item to an
' ItemPropertyDefinition and returns the DataTemplate of the first rule in EditorTemplateRules
' whose PropertyName matches. When no rule matches, it falls back to the base selector.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls.Data.DataFilter

Namespace CustomFilterEditors
    Public Class EditorTemplateRule
        Public Property PropertyName As String
        Public Property DataTemplate As DataTemplate
    End Class

    Public Class EditorTemplateSelector
        Inherits DataTemplateSelector

        Private _editorTemplateRules As List(Of EditorTemplateRule)

        Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
            Dim propertyDefinition As ItemPropertyDefinition = CType(item, ItemPropertyDefinition)

            For Each rule As EditorTemplateRule In EditorTemplateRules
                ' The comparison is ordinal and case-sensitive. With duplicate names the earlier
                ' rule wins, and each rule needs a PropertyName because Equals is called on it.
                If rule.PropertyName.Equals(propertyDefinition.PropertyName) Then Return rule.DataTemplate
            Next

            Return MyBase.SelectTemplate(item, container)
        End Function

        Public ReadOnly Property EditorTemplateRules As List(Of EditorTemplateRule)
            Get
                ' The list is created on first access, so the read-only property can still have
                ' rules added to it, for example from XAML.
                If _editorTemplateRules Is Nothing Then _editorTemplateRules = New List(Of EditorTemplateRule)()
                Return _editorTemplateRules
            End Get
        End Property
    End Class
End Namespace
