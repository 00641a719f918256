Imports Valvivio.ResourceTools

Namespace Localization

    ''' <summary>
    ''' The texts of the time-zone exception screen, as static properties its XAML reads with
    ''' x:Static; each is read from the application's resources under its own name.
    ''' </summary>
    Public NotInheritable Class Localization

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property AddOffTime As String
            Get
                Return GetResource("AddOffTime")
            End Get
        End Property

        Public Shared ReadOnly Property ClearOffTime As String
            Get
                Return GetResource("ClearOffTime")
            End Get
        End Property

        Public Shared ReadOnly Property Day As String
            Get
                Return GetResource("Day")
            End Get
        End Property

        Public Shared ReadOnly Property EndTime As String
            Get
                Return GetResource("EndTime")
            End Get
        End Property

        Public Shared ReadOnly Property Holiday1OffTime As String
            Get
                Return GetResource("Holiday1OffTime")
            End Get
        End Property

        Public Shared ReadOnly Property Holiday2OffTime As String
            Get
                Return GetResource("Holiday2OffTime")
            End Get
        End Property

        Public Shared ReadOnly Property Holiday3OffTime As String
            Get
                Return GetResource("Holiday3OffTime")
            End Get
        End Property

        Public Shared ReadOnly Property OffTimeAll As String
            Get
                Return GetResource("OffTimeAll")
            End Get
        End Property

        Public Shared ReadOnly Property OffTimeMonToFri As String
            Get
                Return GetResource("OffTimeMonToFri")
            End Get
        End Property

        Public Shared ReadOnly Property OffTimeMonToSun As String
            Get
                Return GetResource("OffTimeMonToSun")
            End Get
        End Property

        Public Shared ReadOnly Property RemoveOffTime As String
            Get
                Return GetResource("RemoveOffTime")
            End Get
        End Property

    End Class

End Namespace
