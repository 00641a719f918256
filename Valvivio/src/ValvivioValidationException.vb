''' <summary>
''' Thrown by a save whose object failed validation. The message lists each error on its own line.
''' </summary>
Public Class ValvivioValidationException
    Inherits System.Exception

    Public ReadOnly Property InvalidPropertyErrors As List(Of ValvivioValidationError)

    Public Sub New(ByVal validationErrors As List(Of ValvivioValidationError))
        MyBase.New(String.Join(Environment.NewLine, From e In If(validationErrors, New List(Of ValvivioValidationError)) Select String.Format("{0}: {1}", e.InstanceName, e.ErrorMessage)))
        InvalidPropertyErrors = If(validationErrors, New List(Of ValvivioValidationError))
    End Sub

End Class
