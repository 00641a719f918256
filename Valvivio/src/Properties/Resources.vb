''' <summary>
''' The library's strings as x:Static properties (the client's SystemLogReportPage.xaml:
''' {x:Static resources:Resources.Key}, Valvivio.Properties in BaseClassLibrary): each is Utils.GetResource(Key).
''' </summary>
Namespace Properties

    Public NotInheritable Class Resources

        Public Shared ReadOnly Property Name As String
            Get
                Return Utils.GetResource("Name")
            End Get
        End Property

        Public Shared ReadOnly Property RunReport As String
            Get
                Return Utils.GetResource("RunReport")
            End Get
        End Property

        Public Shared ReadOnly Property Search As String
            Get
                Return Utils.GetResource("Search")
            End Get
        End Property

        Public Shared ReadOnly Property Site As String
            Get
                Return Utils.GetResource("Site")
            End Get
        End Property

        Public Shared ReadOnly Property To2 As String
            Get
                Return Utils.GetResource("To")
            End Get
        End Property

        Public Shared ReadOnly Property Type As String
            Get
                Return Utils.GetResource("Type")
            End Get
        End Property

    End Class

End Namespace
