''' <summary>
''' Pairs a field name with a type string; ToString yields the name, falling back to the default
''' text when the name is blank.
''' </summary>
Public Class CardTemplateDynamicField
    Public Property Name As String
    Public Property Type As String

    Public Sub New(name As String, type As String)
        Me.Name = name
        Me.Type = type
    End Sub

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrWhiteSpace(Me.Name), MyBase.ToString(), Me.Name)
    End Function
End Class
