' Keeps a contiguous range of groups, from a beginning group to an ending group by Number, for an
' owning door or feature object, and stores it as the full list of site groups in that range. Each
' constructor loads a GroupList from its owner, finds the site through the owner's parent chain
' and sets the range ends to the lowest and highest numbered groups in that list. The two setters
' record history, notify both ends and check the pair through the IDataErrorInfo indexer, which
' Validate, Count and Error all reuse. Save turns the two ends back into list membership. Refresh,
' RejectChanges and AcceptChanges keep the ends, the list and the modified flag in step.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Text

Public Class GroupRange
    Implements INotifyPropertyChanged
    Implements IDataErrorInfo

#Region " Event Handlers "
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Shared argument objects are reused for every notification, so raising an event allocates
    ''' nothing; their names match the property names the indexer accepts.
    ''' </summary>
    Protected Shared BeginningGroupPropertyChangedEventArgs As New _
        PropertyChangedEventArgs("BeginningGroup")

    Protected Shared EndingGroupPropertyChangedEventArgs As New _
        PropertyChangedEventArgs("EndingGroup")

    Protected Shared IsRequiredPropertyChangedEventArgs As New _
        PropertyChangedEventArgs("IsRequired")
#End Region

#Region " Data Members "
    Private _beginningGroup As Group
    Private _endingGroup As Group
    ''' <summary>
    ''' _groups holds the stored membership; the ends are derived from it on construction, Refresh
    ''' and RejectChanges, and written back into it by Save.
    ''' </summary>
    Private _groups As GroupList
    Private _isRequired As Boolean
    ''' <summary>
    ''' _site supplies the candidate groups for both Count and Save.
    ''' </summary>
    Private _site As Site
    ''' <summary>
    ''' Gates Validate and Save; it is set by the setters, Clear, ModifiedRangeWasDeleted and list
    ''' changes, and cleared only by AcceptChanges and RejectChanges.
    ''' </summary>
    Private _wasModified As Boolean = False

#End Region

#Region " Other Properties "

#Region " PropertyHistory "
    Dim _pHistory As PropertyHistoryList = New PropertyHistoryList
    Protected Friend Property _propertyHistory() As PropertyHistoryList
        Get
            Return _pHistory
        End Get
        Set(ByVal Value As PropertyHistoryList)
            _pHistory = Value
        End Set
    End Property
#End Region
#End Region

#Region " Public Properties "

#Region " Beginning Group "
    Dim _Name As String

    ''' <summary>
    ''' Name is used only as the prefix of history labels, so a Name of "Entry" gives "Entry
    ''' Beginning Group".
    ''' </summary>
    Friend Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property
    Public Property BeginningGroup() As Group
        Get
            Return _beginningGroup
        End Get
        Set(ByVal value As Group)
            ' Nothing is rejected here; emptying the range goes through Clear instead.
            If value Is Nothing Then
                Throw New ArgumentNullException(Nothing, GetResource("SelectGroup"))
            End If
            Dim tmpOldVal As String = Nothing

            ' The previous value is recorded as "(#number) name", or as Nothing when no group was
            ' set, before the field is overwritten.
            If (Not _beginningGroup Is Nothing) Then
                tmpOldVal = String.Format("(#{0}) {1}", Me.BeginningGroup.Number, Me.BeginningGroup.Name)
            End If
            Me._propertyHistory.Add("BeginningGroup", tmpOldVal, Me, False, String.Format("{0} {1}", Me.Name, "Beginning Group"), True)
            _beginningGroup = value

            ' Both ends are notified because each end's error message depends on the other; moving
            ' the start past the end also changes the end's message.
            OnPropertyChanged(BeginningGroupPropertyChangedEventArgs)
            OnPropertyChanged(EndingGroupPropertyChangedEventArgs)

            ' The check runs after the assignment, so on failure the new value, its history entry
            ' and the notifications remain and only _wasModified stays unset. The start is
            ' rejected only once both ends are set, so a start can be picked before an end.
            Dim Message As String = Me("BeginningGroup")
            If Not String.IsNullOrEmpty(Message) AndAlso (Me._beginningGroup IsNot Nothing And Me._endingGroup IsNot Nothing) Then
                Throw New ValidationException(Message)
            End If
            Me._wasModified = True
        End Set
    End Property
#End Region

#Region " Count "
    ''' <summary>
    ''' Counts site groups whose Number lies between the ends inclusive, taken from the site rather
    ''' than _groups, so it reflects the range before Save. For start #3 and end #5 with site groups
    ''' 1 to 10 it returns 3; it returns 0 while either end is missing or has an error.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Dim tmp As New StringBuilder
            If String.IsNullOrEmpty(Me("BeginningGroup")) AndAlso
                String.IsNullOrEmpty(Me("EndingGroup")) AndAlso
                Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup IsNot Nothing Then
                Return Me._site.Groups.Where(
                    Function(group)
                        Return group.Number >= Me.BeginningGroup.Number And group.Number <= Me.EndingGroup.Number
                    End Function
                    ).Count
            Else
                Return 0
            End If
        End Get
    End Property
#End Region

#Region " Ending Group "

    Public Property EndingGroup() As Group
        Get
            Return _endingGroup
        End Get
        Set(ByVal value As Group)
            If value Is Nothing Then
                Throw New ArgumentNullException(Nothing, GetResource("SelectGroup"))
            End If
            Dim tmpOldVal As String = Nothing
            If Not Me.EndingGroup Is Nothing Then
                tmpOldVal = String.Format("(#{0}) {1}", Me.EndingGroup.Number, Me.EndingGroup.Name)
            End If
            Me._propertyHistory.Add("EndingGroup", tmpOldVal, Me, False, String.Format("{0} {1}", Me.Name, "Ending Group"), True)
            _endingGroup = value

            OnPropertyChanged(EndingGroupPropertyChangedEventArgs)
            OnPropertyChanged(BeginningGroupPropertyChangedEventArgs)

            ' Unlike the start setter, this throws without requiring both ends; once an end is
            ' set, only a start above the end or an end above 255 can produce a message.
            Dim Message As String = Me("EndingGroup")
            If Not String.IsNullOrEmpty(Message) Then
                Throw New ValidationException(Message)
            End If
            Me._wasModified = True
        End Set
    End Property
#End Region

#Region " IsRequired "
    ''' <summary>
    ''' Changing IsRequired marks the range modified but raises no change notification.
    ''' </summary>
    Public Property IsRequired() As Boolean
        Get
            Return _isRequired
        End Get
        Set(ByVal value As Boolean)
            _isRequired = value
            Me._wasModified = True
        End Set
    End Property
#End Region

#End Region


#Region " IDataErrorInfo "

    ''' <summary>
    ''' Returns the first applicable message for the named property, or an empty string for any
    ''' other name. Checks within each case are ordered and only the first match is reported: for
    ''' start #300 and end #200 the start gets the ordering message, not the out-of-range one.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            Dim tmp As New Text.StringBuilder
            If (tmp.Length = 0) Then
                Select Case propertyName
                    Case "BeginningGroup"
                        ' A missing start is an error when the range is required, or when an end
                        ' has been chosen without a start.
                        If Me.IsRequired AndAlso Me.BeginningGroup Is Nothing Then
                            tmp.Append(GetResource("ProvideGroupRangeStartGroup"))
                        ElseIf Me.BeginningGroup Is Nothing AndAlso Me.EndingGroup IsNot Nothing Then
                            tmp.Append(GetResource("ProvideGroupRangeStartGroup"))
                        ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup IsNot Nothing AndAlso Me.BeginningGroup.Number > Me.EndingGroup.Number Then
                            tmp.Append(GetResource("SelectGroupRangeStartLessThanEnd"))
                        ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.BeginningGroup.Number > 255 Then
                            tmp.Append(GetResource("GroupOutOfRange"))
                        End If
                    Case "EndingGroup"
                        If Me.IsRequired AndAlso Me.EndingGroup Is Nothing Then
                            tmp.Append(GetResource("ProvideGroupRangeEndGroup"))
                        ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup Is Nothing Then
                            tmp.Append(GetResource("ProvideGroupRangeEndGroup"))
                        ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup IsNot Nothing AndAlso Me.BeginningGroup.Number > Me.EndingGroup.Number Then
                            tmp.Append(GetResource("SelectGroupRangeEndGreaterThanStart"))
                        ElseIf Me.EndingGroup IsNot Nothing AndAlso Me.EndingGroup.Number > 255 Then
                            tmp.Append(GetResource("GroupOutOfRange"))
                        End If
                    ' Fails only when both ends are missing; a half-filled range is reported under
                    ' the end properties instead.
                    Case "IsRequired"
                        If Me._isRequired AndAlso Me.BeginningGroup Is Nothing AndAlso Me.EndingGroup Is Nothing Then
                            tmp.Append(GetResource("RequiredGroupRange"))
                        End If
                End Select
        End If

        Return tmp.ToString
        End Get
    End Property

    ''' <summary>
    ''' Asks the indexer for each public property in the order reflection returns them and stops at
    ''' the first non-empty message; names with no case, such as Count, yield an empty string and
    ''' are passed over.
    ''' </summary>
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Dim pInfos As Reflection.PropertyInfo() = Me.GetType().GetProperties
            Dim str As String = String.Empty
            Dim i As Int32 = 0
            Do While String.IsNullOrEmpty(str) AndAlso i < pInfos.Length
                str = Me(pInfos(i).Name)
                i += 1
            Loop
            Return str
        End Get
    End Property
#End Region

#Region " Was Changed "

    ''' <summary>
    ''' Declared without a type, so it returns the Boolean boxed as Object.
    ''' </summary>
    Public ReadOnly Property WasModified()
        Get
            Return _wasModified
        End Get
    End Property

#End Region

#Region " Methods "

#Region " New Instance "
    ''' <summary>
    ''' Each constructor loads the list for its owner, listens for list changes and walks a fixed
    ''' number of Parent steps to reach the site; the owner type, the GroupList overload and the
    ''' number of steps are what differ.
    ''' </summary>
    Protected Friend Sub New(ByVal antiPassback As AntiPassback)
        _groups = New GroupList(antiPassback)
        AddHandler _groups.CollectionChanged, AddressOf CollectionWasChanged
        _site = antiPassback.Parent.Parent

        If _groups.Count >= 2 Then

            ' The ends become the lowest and highest numbered groups, so numbers {7, 2, 5} give
            ' start #2 and end #7; with duplicate numbers FirstOrDefault takes the first. An empty
            ' list leaves both ends Nothing, and no history or modified flag is recorded here.
            Dim min = _groups.Min(Function(group) group.Number)
            Dim max = _groups.Max(Function(group) group.Number)
            _beginningGroup = _groups.FirstOrDefault(Function(grp) grp.Number = min)
            _endingGroup = _groups.FirstOrDefault(Function(grp) grp.Number = max)
        ElseIf _groups.Count = 1 Then
            _beginningGroup = _groups(0)
            _endingGroup = _groups(0)
        End If
    End Sub

    ''' <summary>
    ''' Dual custody owner of the given type, three Parent steps below the site.
    ''' </summary>
    Protected Friend Sub New(ByVal dualCustody As DualCustody, ByVal type As Int32)
        _groups = New GroupList(dualCustody, type)
        AddHandler _groups.CollectionChanged, AddressOf CollectionWasChanged
        _site = dualCustody.Parent.Parent.Parent

        If _groups.Count >= 2 Then

            Dim min = _groups.Min(Function(group) group.Number)
            Dim max = _groups.Max(Function(group) group.Number)
            _beginningGroup = _groups.FirstOrDefault(Function(grp) grp.Number = min)
            _endingGroup = _groups.FirstOrDefault(Function(grp) grp.Number = max)
        ElseIf _groups.Count = 1 Then
            _beginningGroup = _groups(0)
            _endingGroup = _groups(0)
        End If
    End Sub

    ''' <summary>
    ''' Same derivation for a Present3 owner of the given type, three Parent steps below the site.
    ''' </summary>
    Protected Friend Sub New(ByVal present3 As Present3, ByVal type As Int32)
        _groups = New GroupList(present3, type)
        AddHandler _groups.CollectionChanged, AddressOf CollectionWasChanged
        _site = present3.Parent.Parent.Parent

        If _groups.Count >= 2 Then

            Dim min = _groups.Min(Function(group) group.Number)
            Dim max = _groups.Max(Function(group) group.Number)
            _beginningGroup = _groups.FirstOrDefault(Function(grp) grp.Number = min)
            _endingGroup = _groups.FirstOrDefault(Function(grp) grp.Number = max)
        ElseIf _groups.Count = 1 Then
            _beginningGroup = _groups(0)
            _endingGroup = _groups(0)
        End If
    End Sub

    Protected Friend Sub New(ByVal door As EPlexDoor)
        _groups = New GroupList(door)
        AddHandler _groups.CollectionChanged, AddressOf CollectionWasChanged
        _site = door.Parent.Parent

        If _groups.Count >= 2 Then

            Dim min = _groups.Min(Function(group) group.Number)
            Dim max = _groups.Max(Function(group) group.Number)
            _beginningGroup = _groups.FirstOrDefault(Function(grp) grp.Number = min)
            _endingGroup = _groups.FirstOrDefault(Function(grp) grp.Number = max)
        ElseIf _groups.Count = 1 Then
            _beginningGroup = _groups(0)
            _endingGroup = _groups(0)
        End If
    End Sub

    ''' <summary>
    ''' Here the site is reached with an explicit cast of the grandparent.
    ''' </summary>
    Protected Friend Sub New(ByVal d As Door)
        _groups = New GroupList(d)
        AddHandler _groups.CollectionChanged, AddressOf CollectionWasChanged
        _site = CType(d.Parent.Parent, Site)

        If _groups.Count >= 2 Then

            Dim min = _groups.Min(Function(g) g.Number)
            Dim max = _groups.Max(Function(g) g.Number)
            _beginningGroup = _groups.FirstOrDefault(Function(grp) grp.Number = min)
            _endingGroup = _groups.FirstOrDefault(Function(grp) grp.Number = max)
        ElseIf _groups.Count = 1 Then
            _beginningGroup = _groups(0)
            _endingGroup = _groups(0)
        End If
    End Sub
#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Records the old value of each end that is set, then clears both, marks the range modified
    ''' and notifies. When both ends are already Nothing, nothing happens, not even the modified
    ''' flag.
    ''' </summary>
    Public Sub Clear()
        If (Not Me._beginningGroup Is Nothing) OrElse (Not Me._endingGroup Is Nothing) Then
            If Not Me.BeginningGroup Is Nothing Then
                _propertyHistory.Add("BeginningGroup",
                                     String.Format("(#{0}) {1}", Me.BeginningGroup.Number, Me.BeginningGroup.Name),
                                     Me, False,
                                     String.Format("{0} {1}", Me.Name, "Beginning Group"),
                                     True)
            End If
            If Not Me.EndingGroup Is Nothing Then
                _propertyHistory.Add("EndingGroup",
                                     String.Format("(#{0}) {1}", Me.EndingGroup.Number, Me.EndingGroup.Name),
                                     Me, False,
                                     String.Format("{0} {1}", Me.Name, "Ending Group"),
                                     True)
            End If
            Me._beginningGroup = Nothing
            Me._endingGroup = Nothing
            Me._wasModified = True
            OnPropertyChanged(BeginningGroupPropertyChangedEventArgs)
            OnPropertyChanged(EndingGroupPropertyChangedEventArgs)
        End If
    End Sub

#Region " Save "

    ''' <summary>
    ''' Does nothing unless the range was modified; a failed Validate throws with the collected
    ''' errors before the transaction is used.
    ''' </summary>
    Public Sub Save(transaction As DbTransaction)
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Me.WasModified Then
            If Not Me.Validate(validationErrors) Then
                Throw New ValvivioValidationException(validationErrors)
            End If


            If _beginningGroup IsNot Nothing AndAlso _endingGroup IsNot Nothing Then
                ' Membership is rebuilt from the site's groups, so every group numbered between
                ' the ends is saved even if it was not in the list before; start #3 and end #5
                ' store groups 3, 4 and 5.
                Dim groupRange = From group In Me._site.Groups
                                 Where group.Number >= _beginningGroup.Number And group.Number <= _endingGroup.Number
                                 Select group

                ' Pending list edits are discarded and the list emptied first, so only the range
                ' computed here reaches _groups.Save; a range with a missing end saves an empty
                ' list.
                _groups.RejectChanges()
                _groups.Clear()
                For Each group In groupRange
                    ' The Contains check stops a group from being added twice if the site lists it
                    ' more than once.
                    If _groups.Contains(group) = False Then
                        _groups.Add(group)
                    End If
                Next
            Else
                _groups.RejectChanges()
                _groups.Clear()
            End If
            ' Save does not reset _wasModified; AcceptChanges does that together with the list.
            _groups.Save(transaction)

        End If
    End Sub

#End Region

#Region " Delete "

    ''' <summary>
    ''' Empties both ends and deletes the list without notifying or marking the range modified; the
    ''' call is skipped when no list exists.
    ''' </summary>
    Protected Friend Sub Delete()
        If Me._groups IsNot Nothing Then
            _beginningGroup = Nothing
            _endingGroup = Nothing
            Me._groups.Delete()
        End If
    End Sub

#End Region

#Region " AcceptChanges "

    ''' <summary>
    ''' Commits the list's tracked changes and clears the modified flag, so Save does nothing until
    ''' something changes again.
    ''' </summary>
    Friend Sub AcceptChanges()
        Me._groups.AcceptChanges()
        Me._wasModified = False
    End Sub

#End Region

#Region " Refresh "

    ''' <summary>
    ''' Reloads the list and, unless kept edits are pending, re-derives the ends from it the same
    ''' way the constructors do.
    ''' </summary>
    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' The old ends are captured as numbers, with 0 for a missing end, to decide later whether
        ' to notify, and as references to restore when changes are kept.
        Dim beginningGroupValue As Object = If(_beginningGroup Is Nothing, 0, _beginningGroup.Number)
        Dim endingGroupValue As Object = If(_endingGroup Is Nothing, 0, _endingGroup.Number)
        Dim beginningGroup As Group = _beginningGroup
        Dim endingGroup As Group = _endingGroup
        Me._groups.Refresh(keepChanges)

        Dim beginningGroupNumber As Int32 = 0
        Dim endingGroupNumber As Int32 = 0

        ' The ends follow the reloaded list when changes are not kept or the list reports no
        ' modification; an empty list clears both ends.
        If Not keepChanges Or Not Me._groups.WasModified() Then
            If _groups.Count >= 2 Then

                beginningGroupNumber = Me._groups.Min(Function(group) group.Number)
                endingGroupNumber = Me._groups.Max(Function(group) group.Number)
                _beginningGroup = _groups.FirstOrDefault(Function(grp) grp.Number = beginningGroupNumber)
                _endingGroup = _groups.FirstOrDefault(Function(grp) grp.Number = endingGroupNumber)
            ElseIf _groups.Count = 1 Then
                _beginningGroup = _groups(0)
                _endingGroup = _groups(0)
                beginningGroupNumber = _groups(0).Number
                endingGroupNumber = _groups(0).Number

            ElseIf _groups.Count = 0 Then
                _beginningGroup = Nothing
                _endingGroup = Nothing
            End If
        ElseIf keepChanges And Me._groups.WasModified() Then
            Me._beginningGroup = beginningGroup
            Me._endingGroup = endingGroup
            If Not _propertyHistory.HasPropertyHistory("BeginningGroup") Then
                If Not _beginningGroup Is Nothing Then
                    _propertyHistory.Add("BeginningGroup",
                                         String.Format("(#{0}) {1}", _beginningGroup.Number, _beginningGroup.Name),
                                         Me, False,
                                         String.Format("{0} {1}", Me.Name, "Beginning Group"),
                                         True)
                End If
            End If
            If Not _propertyHistory.HasPropertyHistory("EndingGroup") Then
                If Not _endingGroup Is Nothing Then
                    _propertyHistory.Add("EndingGroup",
                                         String.Format("(#{0}) {1}", _endingGroup.Number, _endingGroup.Name),
                                         Me, False,
                                         String.Format("{0} {1}", Me.Name, "Ending Group"),
                                         True)
                End If
            End If
            End If

        ' Notifies only when an end number differs from before, such as end #9 reloading as end
        ' #5. In the kept-changes branch the new numbers stay 0, so any previously set end
        ' triggers notification.
        If beginningGroupValue <> beginningGroupNumber Or endingGroupValue <> endingGroupNumber Then
            RaisePropertyChangedEvents()
        End If

    End Sub

#End Region

#Region " Validate "

    ''' <summary>
    ''' Adds errors only when the range was modified; an unmodified range passes without checks. The
    ''' result is False whenever the list holds any entry, including ones the caller added before.
    ''' </summary>
    Public Function Validate(validationErrors As List(Of ValvivioValidationError)) As Boolean
        Dim requiredMessage As String = Me("IsRequired")
        If Me.WasModified Then
            ' A required range with no ends reports only the IsRequired error; otherwise start and
            ' end are checked separately and both may be added.
            If Not String.IsNullOrEmpty(requiredMessage) Then
                validationErrors.Add(New ValvivioValidationError(Me, New String() {"IsRequired"}, requiredMessage))
            Else
                Dim beginningGroupMessage As String = Me("BeginningGroup")
                Dim endingGroupMessage As String = Me("EndingGroup")

                If Not String.IsNullOrEmpty(beginningGroupMessage) Then
                    validationErrors.Add(New ValvivioValidationError(Me, New String() {"BeginningGroup"}, beginningGroupMessage))
                End If
                    If Not String.IsNullOrEmpty(endingGroupMessage) Then
                        validationErrors.Add(New ValvivioValidationError(Me, New String() {"EndingGroup"}, endingGroupMessage))
                    End If
                End If

            End If

        Return validationErrors.Count = 0
    End Function

#End Region

#Region " Reject Changes "

    ''' <summary>
    ''' Drops pending list edits, re-derives the ends from the restored list, clears the modified
    ''' flag and always notifies, unlike Refresh, which notifies only on a change.
    ''' </summary>
    Public Sub RejectChanges()
        Me._groups.RejectChanges()

        Me._beginningGroup = Nothing
        Me._endingGroup = Nothing

        If _groups.Count >= 2 Then

            Dim min = _groups.Min(Function(group) group.Number)
            Dim max = _groups.Max(Function(group) group.Number)
            _beginningGroup = _groups.FirstOrDefault(Function(grp) grp.Number = min)
            _endingGroup = _groups.FirstOrDefault(Function(grp) grp.Number = max)
        ElseIf _groups.Count = 1 Then
            _beginningGroup = _groups(0)
            _endingGroup = _groups(0)
        End If

        Me._wasModified = False
        OnPropertyChanged(BeginningGroupPropertyChangedEventArgs)
        OnPropertyChanged(EndingGroupPropertyChangedEventArgs)
    End Sub

#End Region

#Region " Other Methods "

#Region " Raise PropertyChanged Events "
    ''' <summary>
    ''' Notifies both ends; Refresh calls this when an end number changed.
    ''' </summary>
    Friend Sub RaisePropertyChangedEvents()
        OnPropertyChanged(BeginningGroupPropertyChangedEventArgs)
        OnPropertyChanged(EndingGroupPropertyChangedEventArgs)
    End Sub
#End Region

#Region " Modified Group Range was Deleted "

    ''' <summary>
    ''' Marks the range modified and passes on to the list's AddModifiedListToDatabase; the list
    ''' call is skipped when no list exists.
    ''' </summary>
    Friend Sub ModifiedRangeWasDeleted()
        Me._wasModified = True
        If Me._groups IsNot Nothing Then
            Me._groups.AddModifiedListToDatabase()
        End If
    End Sub

#End Region

#End Region

#Region " Private Methods "

#Region " Collection Was Changed "
    ''' <summary>
    ''' Raises the flag only when the list reports itself modified, and never clears it.
    ''' </summary>
    Private Sub CollectionWasChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        If Me._groups.WasModified() Then
            Me._wasModified = True
        End If
    End Sub
#End Region

#End Region

#End Region

#End Region

#Region " Protected Methods "

#Region " OnPropertyChanged "

    ''' <summary>
    ''' The event is raised inside the delegate handed to MTDispatchHelper.BeginInvoke rather than
    ''' directly, so when listeners run is up to that helper.
    ''' </summary>
    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        MTDispatchHelper.BeginInvoke(Sub()
                                         RaiseEvent PropertyChanged(Me, e)
                                     End Sub)
    End Sub

#End Region

#End Region

End Class
