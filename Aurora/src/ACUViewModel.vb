Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Windows
Imports Valvivio.Commands

Friend Class ACUViewModel
    Inherits PanelViewModel

    ''' <summary>
    ''' Subscribing to the model's IORules collection lets rules added to or removed from the ACU be
    ''' mirrored into the IORules view models.
    ''' </summary>
    Public Sub New(acu As ACU, parent As SiteViewModel)
        MyBase.New(acu)
        NewIORule = New RelayCommand(AddressOf AddNewIORule)
        DeleteIORule = New RelayCommand(AddressOf DeleteSelectedIORule)
        _acu = acu
        _parent = parent
        If _acu.IORules IsNot Nothing Then
            AddHandler _acu.IORules.CollectionChanged, AddressOf IORulesCollectionChanged
        End If
    End Sub

    Public Sub New()

    End Sub

    Private _acu As ACU
    Public Property ACU As ACU
        Get
            Return _acu
        End Get
        Set(value As ACU)
            _acu = value
        End Set
    End Property

    Private _ioRules As ObservableCollection(Of IORuleViewModel)
    Public ReadOnly Property IORules As ObservableCollection(Of IORuleViewModel)
        Get
            If _ioRules Is Nothing AndAlso _acu IsNot Nothing AndAlso _acu.IORules IsNot Nothing Then
                ' This list is built once, on first read. It only includes rules that have an
                ' output site contained in the signed-in principal's Sites. Later changes arrive
                ' only through IORulesCollectionChanged.
                _ioRules = New ObservableCollection(Of IORuleViewModel)(From rule In _acu.IORules Where rule.OutputSite IsNot Nothing AndAlso TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(rule.OutputSite) Select New IORuleViewModel(rule, Me))
            End If
            Return _ioRules
        End Get
    End Property

    Private _parent As SiteViewModel
    Public ReadOnly Property Parent As Object
        Get
            Return _parent
        End Get
    End Property

    Public Property NewIORule As RelayCommand
    Public Property DeleteIORule As RelayCommand
    ''' <summary>
    ''' Searches the ACUs IORules for the IORule in the supplied parameter,
    ''' and if found, deletes it from the ACU.
    ''' </summary>
    ''' <param name="selectedRule">The ruleVM containing the rule to delete from the ACU</param>
    Friend Sub DeleteSelectedIORule(selectedRule As IORuleViewModel)

        If _acu IsNot Nothing Then
            ' The model is changed first. If the model collection raises Remove, the handler has
            ' already dropped the matching view model by ID, and the following Remove finds
            ' nothing left to remove.
            _acu.IORules.Remove(selectedRule.IORule)
            IORules.Remove(selectedRule)
        End If
    End Sub
    ''' <summary>
    ''' Creates a new IORule and adds it to the ACU's IORules.
    ''' The resulting change to the ACU's IORules collection raises the IORulesCollectionChanged event,
    ''' which adds the corresponding IORuleVM to IORules.
    ''' </summary>
    Private Sub AddNewIORule()
        If _acu IsNot Nothing Then
            Dim ioRule As IORule
            ' ArgumentOutOfRangeException derives from ArgumentException, so its Catch must stay
            ' first. Both show the message under the localized "IORule" title, and other exception
            ' types propagate.
            Try
                ' The created rule is not added here. It reaches IORules only through the
                ' collection-changed handler.
                ioRule = _acu.IORules.Create()
            Catch ex As ArgumentOutOfRangeException
                System.Windows.MessageBox.Show(ex.Message, CStr(ResourceTools.LocalizationExtension.GetResource("IORule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ArgumentException
                System.Windows.MessageBox.Show(ex.Message, CStr(ResourceTools.LocalizationExtension.GetResource("IORule", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Event handler that handles the ACU's IORulesCollectionChanged event.
    ''' Creates an IORuleVM for each new IORule and adds it to IORules, or removes the IORuleVM of each removed IORule.
    ''' </summary>
    ''' <param name="sender">The object that raised this event</param>
    ''' <param name="e">The collection change event arguments</param>
    Private Sub IORulesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' Only Add and Remove are mirrored, so Replace, Move and Reset leave IORules unchanged.
        ' Added rules are appended without the principal's site check that is applied when the
        ' list is first built.
        If _ioRules Is Nothing Then
            Return
        End If
        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then
            For Each newItem In e.NewItems
                _ioRules.Add(New IORuleViewModel(DirectCast(newItem, IORule), Me))
            Next
        ElseIf e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each removedItem In e.OldItems
                Dim removedRule As IORule = DirectCast(removedItem, IORule)
                ' Rules are matched by ID rather than by reference. A removed rule that has no
                ' view model, for example one that was filtered out by site, is skipped.
                Dim ruleVM As IORuleViewModel = _ioRules.FirstOrDefault(Function(ioRuleVM) ioRuleVM.IORule.ID = removedRule.ID)
                If ruleVM IsNot Nothing Then
                    _ioRules.Remove(ruleVM)
                End If
            Next
        End If
    End Sub

    Public Overrides Function Validate(PropertyName As String) As Boolean
        Return True
    End Function
End Class
