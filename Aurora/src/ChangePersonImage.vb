''' <summary>
''' Holds a person and a selected image for a dialog; neither setter raises change notifications, so
''' a bound view only sees values present when it reads them.
''' </summary>
Class ChangePersonImage
    Inherits DialogViewModel

    Private _person As Person
    Public Property Person As Person
        Get
            Return _person
        End Get
        Set(value As Person)
            _person = value
        End Set
    End Property

    Private _selectedImage As ValvivioImage
    Public Property SelectedImage As ValvivioImage
        Get
            Return _selectedImage
        End Get
        Set(value As ValvivioImage)
            _selectedImage = value
        End Set
    End Property

End Class
