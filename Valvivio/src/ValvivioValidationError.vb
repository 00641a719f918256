''' <summary>
''' Records one validation failure: the object at fault, a display name for its type, the affected
''' property names and the message. The display name comes from Utils.GetResource keyed by the
''' runtime type name, and falls back to the bare type name when that lookup yields an empty string.
''' The second constructor keeps a supplied name unless it is empty or Nothing.
''' </summary>
Public Class ValvivioValidationError
    Public Property Instance As Object
    Public Property InstanceName As String
    Public Property PropertyNames As IEnumerable(Of String)
    Public Property ErrorMessage As String

    Public Sub New(instance As Object, propertyName As IEnumerable(Of String), message As String)
        Me.Instance = instance
        Me.InstanceName = Utils.GetResource(instance.GetType.Name)
        If InstanceName = String.Empty Then InstanceName = instance.GetType.Name
        Me.PropertyNames = propertyName
        Me.ErrorMessage = message
    End Sub

    Public Sub New(instance As Object, propertyName As IEnumerable(Of String), message As String, instanceName As String)
        Me.Instance = instance
        Me.InstanceName = instanceName
        If instanceName = String.Empty Then
            Me.InstanceName = Utils.GetResource(instance.GetType.Name)
            If Me.InstanceName = String.Empty Then
                Me.InstanceName = instance.GetType.Name
            End If
        End If
        Me.PropertyNames = propertyName
        Me.ErrorMessage = message
    End Sub
End Class
