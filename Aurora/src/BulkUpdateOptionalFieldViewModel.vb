''' <summary>
''' One optional field in the bulk update pages: whether it is ticked for the update and the value
''' to write to every selected person (a common field, or a site field when Site is set).
''' </summary>
Public Class BulkUpdateOptionalFieldViewModel
    Implements ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private _selected As Boolean
    Private _value As String
    Private _existingValues As List(Of Object)

    Public Sub New(ByVal optionalField As OptionalField)
        Me.OptionalField = optionalField
    End Sub

    Public Sub New(ByVal optionalField As OptionalField, ByVal site As Site)
        Me.New(optionalField)
        Me.Site = site
    End Sub

    Public ReadOnly Property OptionalField As OptionalField

    Public ReadOnly Property Site As Site

    Public Property Selected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            _selected = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Selected)))
        End Set
    End Property

    Public Property Value As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(NameOf(Value)))
        End Set
    End Property

    ''' <summary>
    ''' The values people already hold for the field (at its site for a site field), which the value
    ''' box offers as suggestions. Read once, on first use.
    ''' </summary>
    Public ReadOnly Property ExistingValues As List(Of Object)
        Get
            If _existingValues Is Nothing Then
                _existingValues = If(Site Is Nothing, PersonOptionalField.GetExistingValues(OptionalField), PersonOptionalField.GetExistingValues(OptionalField, Site))
            End If
            Return _existingValues
        End Get
    End Property

End Class
