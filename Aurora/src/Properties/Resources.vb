''' <summary>
''' The client's strings as x:Static properties (SystemLogReportPage.xaml: {x:Static resources1:Resources.Key},
''' Valvivio.Properties in Aurora): each looks its key up as {RT:Localization Key} does.
''' </summary>
Namespace Properties

    Public NotInheritable Class Resources

        Public Shared ReadOnly Property Action As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("Action")
            End Get
        End Property

        Public Shared ReadOnly Property ActionDetails As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("ActionDetails")
            End Get
        End Property

        Public Shared ReadOnly Property CClear As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("CClear")
            End Get
        End Property

        Public Shared ReadOnly Property ClearSearchCriteria As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("ClearSearchCriteria")
            End Get
        End Property

        Public Shared ReadOnly Property DateRange As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("DateRange")
            End Get
        End Property

        Public Shared ReadOnly Property IncludeReportSettings As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("IncludeReportSettings")
            End Get
        End Property

        Public Shared ReadOnly Property IncludeSystemLogsAcrossAllSites As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("IncludeSystemLogsAcrossAllSites")
            End Get
        End Property

        Public Shared ReadOnly Property MaxDisplayedEntries As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("MaxDisplayedEntries")
            End Get
        End Property

        Public Shared ReadOnly Property RunSelectedReport As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("RunSelectedReport")
            End Get
        End Property

        Public Shared ReadOnly Property SearchCriteria As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("SearchCriteria")
            End Get
        End Property

        Public Shared ReadOnly Property SearchForSystemLog As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("SearchForSystemLog")
            End Get
        End Property

        Public Shared ReadOnly Property ShowActionDetailsInParentheses As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("ShowActionDetailsInParentheses")
            End Get
        End Property

        Public Shared ReadOnly Property UpdatedBy As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("UpdatedBy")
            End Get
        End Property

        Public Shared ReadOnly Property Workstation As String
            Get
                Return ResourceTools.ResourceFunctions.GetResource("Workstation")
            End Get
        End Property

    End Class

End Namespace
