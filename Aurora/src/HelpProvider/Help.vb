Imports System.Windows
Imports System.Windows.Input

Namespace HelpProvider

    ''' <summary>
    ''' Context help of the client: a window or control is given the topic (page) of the help file
    ''' AuroraClient.chm that F1 opens while it has the focus; ShowHelp opens a topic directly.
    ''' </summary>
    Public NotInheritable Class Help

        Public Const HelpFileName As String = "AuroraClient.chm"

        Public Shared ReadOnly KeywordProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("Keyword", GetType(String), GetType(Help), New PropertyMetadata(Nothing, AddressOf KeywordChanged))

        Private Sub New()
        End Sub

        Public Shared Function GetKeyword(ByVal element As DependencyObject) As String
            Return CStr(element.GetValue(KeywordProperty))
        End Function

        Public Shared Sub SetKeyword(ByVal element As DependencyObject, ByVal keyword As String)
            element.SetValue(KeywordProperty, keyword)
        End Sub

        ''' <summary>Opens the help file at the topic (a page path inside the help file).</summary>
        Public Shared Sub ShowHelp(ByVal topic As String)
            System.Windows.Forms.Help.ShowHelp(Nothing, HelpFileName, System.Windows.Forms.HelpNavigator.Topic, topic)
        End Sub

        Private Shared Sub KeywordChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim element As UIElement = TryCast(d, UIElement)
            If element Is Nothing Then Return
            If e.OldValue Is Nothing Then
                element.CommandBindings.Add(New CommandBinding(ApplicationCommands.Help, AddressOf HelpExecuted))
            End If
        End Sub

        Private Shared Sub HelpExecuted(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
            Dim keyword As String = GetKeyword(DirectCast(sender, DependencyObject))
            If String.IsNullOrEmpty(keyword) Then Return
            ShowHelp(keyword.TrimStart("/"c))
            e.Handled = True
        End Sub

    End Class

End Namespace
