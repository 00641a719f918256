''' <summary>
''' Holds TimePeriod items in its base collection and can cap how many it holds. Both Add overloads
''' check the cap before adding and throw ArgumentException when the list is full, while Remove
''' matches items by Equals rather than by reference.
''' </summary>
Public Class ScheduleTimePeriodList
    Inherits HelperClasses.MTObservableCollection(Of TimePeriod)

#Region "Properties"
    ''' <summary>
    ''' Any negative value means no cap, and the parameterless and list constructors leave it at -1.
    ''' </summary>
    Private _maxTimePeriods As Integer = -1
    Public ReadOnly Property MaxTimePeriods As Integer
        Get
            Return _maxTimePeriods
        End Get
    End Property

#End Region

#Region "Constructor"

    Protected Friend Sub New()
    End Sub

    ''' <summary>
    ''' A cap of 0 makes every later Add throw.
    ''' </summary>
    Protected Friend Sub New(maxNumberOfTimePeriods As Integer)
        Me.New
        Me._maxTimePeriods = maxNumberOfTimePeriods
    End Sub

    Protected Friend Sub New(ByVal listOfTimePeriods As List(Of TimePeriod))
        MyBase.New(listOfTimePeriods)
    End Sub
#End Region

#Region "Functions"
    Public Overloads Sub Add()
        ' With a cap of 3, Count 2 adds and Count 3 throws.
        If Me._maxTimePeriods < 0 OrElse Me.Count < Me._maxTimePeriods Then
            MyBase.Add(New TimePeriod)
        Else
            Throw New ArgumentException("Could not add new item: at the maximum number of time periods.")
        End If
    End Sub

    Public Overloads Sub Add(ByVal item As TimePeriod)
        If Me._maxTimePeriods < 0 OrElse Me.Count < Me._maxTimePeriods Then
            MyBase.Add(item)
        Else
            Throw New ArgumentException("Could not add new item: at the maximum number of time periods.")
        End If
    End Sub

    Public Overloads Function Remove(item As Object)
        Return MyBase.Remove(CType(MyBase.Items, List(Of TimePeriod)).Find(Function(foundItem) foundItem.Equals(item)))
    End Function
#End Region
End Class
