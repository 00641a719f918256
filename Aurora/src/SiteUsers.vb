''' <summary>
''' Columns, localized captions and red inactive status are all set in InitializeComponent.
''' </summary>
Public Class SiteUsers 
    Public Sub New()
        MyBase.New()

        'This call is required by the report designer.
        InitializeComponent()

    End Sub

End Class
