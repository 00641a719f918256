' Pages a DataTable of credential search results into Credential objects, maps per-site and
' per-person custom identifier settings onto an application-settings DataRow, and holds a
' failed-login record and a cached feature flag. In CredentialSearchResults, setting Data or
' PageSize rebuilds the page-number list and then repopulates the filtered collection, while
' setting Page only repopulates. Rows are ordered by OrderNumber and sliced by page. Their owners
' are refreshed in PersonPool in one batch before each row's Credential is looked up on its owner.
' CustomUniqueIdentifier writes each property change into the shared settings row, under column
' names chosen by the Site or Person type, and then raises PropertyChanged.
Imports System.ComponentModel

Public Class CredentialSearchResults
    ''' <summary>
    ''' A page size of zero or less turns paging off: ResetPageNumberOptions then offers the single
    ''' page 1 and PopulateFilteredCredentials takes every row. The field is declared Object, so the
    ''' numeric comparisons against it are late-bound.
    ''' </summary>
    Private _pageSizeTarget As Object = 10
    Property Data As DataTable
        Get
            Return _data
        End Get
        Set(value As DataTable)
            _data = value
            ' The page options are rebuilt before repopulating because the Page getter, which
            ' NumSkipped reads, clamps against PageNumberOptions.Count.
            ResetPageNumberOptions()
            PopulateFilteredCredentials()
        End Set
    End Property
    Private _data As DataTable
    Property Page As Integer
        Get
            Dim result As Integer = _page
            ' The getter both clamps and resets state. With 25 rows and PageSize 10 there are 3
            ' options, so a stored page of 5 is rewritten to 1. A stored 0 or negative page is
            ' reported as 1 but left unchanged.
            If _page > PageNumberOptions.Count Then
                _page = 1
            End If

            If _page > 0 Then
                result = _page
            Else
                result = 1
            End If
            Return result
        End Get
        Set(ByVal value As Integer)
            ' Any value is stored as given; the range check happens later in the getter.
            _page = value
            PopulateFilteredCredentials()
        End Set
    End Property
    Private _page As Object = 1

    Property PageSize As Integer
        Get
            Return _pageSizeTarget
        End Get
        Set(ByVal value As Integer)
            _pageSizeTarget = value
            ResetPageNumberOptions()
            PopulateFilteredCredentials()
        End Set
    End Property
    ReadOnly Property PageNumberOptions As List(Of Integer)
        Get
            Return pnumbers
        End Get
    End Property

    Private Sub ResetPageNumberOptions()
        pnumbers.Clear()
        If _pageSizeTarget > 0 Then
            If SearchResultsCount > 0 Then
                ' The VB "/" operator yields a Double, so 25 results at 10 per page gives 2.5,
                ' which rounds up to 3, producing pages 1, 2 and 3.
                Dim max As Double = (Math.Ceiling(SearchResultsCount / PageSize))
                For i As Double = 1 To max
                    pnumbers.Add(i)
                Next
                If pnumbers.Count = 0 Then
                    pnumbers.Add(1)
                End If
            Else
                pnumbers.Add(1)
            End If
        Else
            pnumbers.Add(1)
        End If
    End Sub
    Private ReadOnly Property NumSkipped As Integer
        Get
            Dim result As Integer = 0
            If _data IsNot Nothing Then
                ' When every row fits on one page, nothing is skipped whatever Page says.
                ' Otherwise, for 25 rows at size 10 on page 3, the skip is 10 * (3 - 1) = 20.
                If _data.Rows.Count > _pageSizeTarget Then
                    result = _pageSizeTarget * (Page - 1)
                Else
                    result = 0
                End If
            End If
            Return result
        End Get
    End Property
    Private ReadOnly Property NumTaken As Integer
        Get
            Dim result As Integer = 0
            If _data IsNot Nothing Then
                ' The take is the full page size even on the last page. Take then stops at the
                ' rows left, so page 3 above yields 5 rows.
                If _data.Rows.Count > _pageSizeTarget Then
                    result = _pageSizeTarget
                Else
                    result = _data.Rows.Count
                End If
            End If
            Return result
        End Get
    End Property
    ReadOnly Property Credentials As HelperClasses.MTObservableCollection(Of Credential)
        Get
            ' Every read clears and refills the same collection and calls PersonPool again. Bound
            ' observers therefore see a Clear followed by Adds each time the property is read.
            PopulateFilteredCredentials()
            Return _filteredCredentials
        End Get
    End Property
    Private Sub PopulateFilteredCredentials()
        ' The existing instance is reused so that anyone already holding the collection keeps
        ' seeing the current page.
        If _filteredCredentials IsNot Nothing Then
            _filteredCredentials.Clear()
        Else
            _filteredCredentials = New HelperClasses.MTObservableCollection(Of Credential)
        End If
        If _data IsNot Nothing Then
            Dim filtered As IEnumerable(Of DataRow)

            If _pageSizeTarget > 0 Then
                ' NumSkipped and NumTaken are evaluated once, when the query is built. The sorted
                ' rows are materialised by ToList, and the Skip/Take over that list runs again
                ' each time filtered is enumerated below.
                filtered = _data.Select().OrderBy(Function(r) r("OrderNumber")).ToList.Skip(Me.NumSkipped).Take(Me.NumTaken)
            Else
                filtered = _data.Select().OrderBy(Function(r) r("OrderNumber")).ToList
            End If

            ' Owner ids are gathered first so that PersonPool is refreshed with one call for the
            ' whole page. The list can hold the same id more than once when one person owns
            ' several credentials on the page.
            Dim pids As New List(Of Guid)
            For Each row In filtered
                pids.Add(CType(row("owner_id"), Guid))
            Next

            PersonPool.RefreshPeople(pids)

            For Each row In filtered
                Dim p As Person = PersonPool.GetPerson(CType(row("owner_id"), Guid))
                ' Rows whose owner is not in the pool, or whose credential id is not among that
                ' owner's credentials, are dropped without notice. A page can therefore hold fewer
                ' items than NumTaken.
                If p IsNot Nothing Then
                    Dim credentialId As Guid = CType(row("id"), Guid)
                    Dim c As Credential = p.Credentials.FirstOrDefault(Function(ci) Object.Equals(ci.ID, credentialId))
                    If c IsNot Nothing Then
                        _filteredCredentials.Add(c)
                    End If
                End If
            Next
        End If

    End Sub
    Private _filteredCredentials As HelperClasses.MTObservableCollection(Of Credential)

    ''' <summary>
    ''' Counts every row in Data, not just the rows on the current page.
    ''' </summary>
    ReadOnly Property SearchResultsCount As Integer
        Get
            If _data Is Nothing Then
                Return 0
            End If
            Return _data.Rows.Count
        End Get
    End Property
    Private pnumbers As New List(Of Integer)
End Class

''' <summary>
''' The Type passed to the constructor selects the Site or Person column names. For any other type,
''' the setters still update the field and raise PropertyChanged but write nothing to the row.
''' </summary>
Public MustInherit Class CustomUniqueIdentifier
    Implements INotifyPropertyChanged
    Private _appSettingsRow As DataRow
    Private _type As Type
    Public Property Name As String
        Get
            Return _name
        End Get
        Set
            ' A null or empty value stores DBNull in the row but shows the default resource name,
            ' so Name does not read back as empty after such a set.
            Select Case _type
                Case GetType(Site)
                    If String.IsNullOrEmpty(Value) Then
                        _appSettingsRow("CustomSiteIdentiferName") = DBNull.Value
                        _name = Utils.GetResource("DefaultCustomSiteIdentiferName")
                    Else
                        _appSettingsRow("CustomSiteIdentiferName") = Value
                        _name = Value
                    End If
                Case GetType(Person)
                    If String.IsNullOrEmpty(Value) Then
                        _appSettingsRow("CustomPersonIdentiferName") = DBNull.Value
                        _name = Utils.GetResource("DefaultCustomPersonIdentiferName")
                    Else
                        _appSettingsRow("CustomPersonIdentiferName") = Value
                        _name = Value
                    End If
            End Select

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Name"))

        End Set
    End Property

    Private _name As String
    Private _isEnabled As Boolean
    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(ByVal value As Boolean)
            Select Case _type
                Case GetType(Site)
                    ' The new value is written into the shared settings row before the field is
                    ' updated and the event is raised; saving the row is left to whoever owns it.
                    _appSettingsRow("CustomSiteIdentiferIsEnabled") = value
                Case GetType(Person)
                    _appSettingsRow("CustomPersonIdentiferIsEnabled") = value
            End Select
            _isEnabled = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsEnabled"))
        End Set
    End Property
    Private _isRequired As Boolean
    Public Property IsRequired As Boolean
        Get
            Return _isRequired
        End Get
        Set(ByVal value As Boolean)
            Select Case _type
                Case GetType(Site)
                    _appSettingsRow("CustomSiteIdentiferIsRequired") = value
                Case GetType(Person)
                    _appSettingsRow("CustomPersonIdentiferIsRequired") = value
            End Select
            _isRequired = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsRequired"))
        End Set
    End Property

    Public ReadOnly Property InputMask As String
        Get
            ' When the license check is true, the mask requires three ASCII letters followed by
            ' five digits. Otherwise it returns an empty string.
            If SoftwareRegistration.IsCYVORIALicense Then
                Return "^[a-zA-Z]{3}[0-9]{5}$"
            Else
                Return String.Empty
            End If
        End Get
    End Property
    Private _displayInObjectName As Boolean
    Public Property DisplayInObjectName As Boolean
        Get
            Return _displayInObjectName
        End Get
        Set(ByVal value As Boolean)
            Select Case _type
                Case GetType(Site)
                    _appSettingsRow("DisplayCustomSiteIDInName") = value
                Case GetType(Person)
                    _appSettingsRow("DisplayCustomPersonIDInName") = value
            End Select
            _displayInObjectName = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplayInObjectName"))
        End Set
    End Property


    Sub New(appSettingsRow As DataRow, type As Type)

        _appSettingsRow = appSettingsRow
        _type = type
        ' The fields are loaded only when the row's table has a CMACEnabled column. Without it,
        ' the flags stay False and Name stays Nothing, yet the setters above still write into the
        ' row.
        If _appSettingsRow.Table.Columns.Contains("CMACEnabled") Then

            Select Case _type
                Case GetType(Site)
                    ' DBNull is read as False. Non-null values are assigned through implicit
                    ' conversion from the row's Object value.
                    If IsDBNull(_appSettingsRow("CustomSiteIdentiferIsRequired")) Then
                        _isRequired = False
                    Else
                        _isRequired = _appSettingsRow("CustomSiteIdentiferIsRequired")
                    End If

                    If IsDBNull(_appSettingsRow("CustomSiteIdentiferIsEnabled")) Then
                        _isEnabled = False
                    Else
                        _isEnabled = _appSettingsRow("CustomSiteIdentiferIsEnabled")
                    End If
                    If IsDBNull(_appSettingsRow("DisplayCustomSiteIDInName")) Then
                        _displayInObjectName = False
                    Else
                        _displayInObjectName = _appSettingsRow("DisplayCustomSiteIDInName")
                    End If

                    If IsDBNull(_appSettingsRow("CustomSiteIdentiferName")) Then
                        _name = Utils.GetResource("DefaultCustomSiteIdentiferName")
                    Else
                        _name = _appSettingsRow("CustomSiteIdentiferName")
                    End If


                Case GetType(Person)
                    If IsDBNull(_appSettingsRow("CustomPersonIdentiferIsRequired")) Then
                        _isRequired = False
                    Else
                        _isRequired = _appSettingsRow("CustomPersonIdentiferIsRequired")
                    End If

                    If IsDBNull(_appSettingsRow("CustomPersonIdentiferIsEnabled")) Then
                        _isEnabled = False
                    Else
                        _isEnabled = _appSettingsRow("CustomPersonIdentiferIsEnabled")
                    End If

                    If IsDBNull(_appSettingsRow("DisplayCustomPersonIDInName")) Then
                        _displayInObjectName = False
                    Else
                        _displayInObjectName = _appSettingsRow("DisplayCustomPersonIDInName")
                    End If

                    If IsDBNull(_appSettingsRow("CustomPersonIdentiferName")) Then
                        _name = Utils.GetResource("DefaultCustomPersonIdentiferName")
                    Else
                        _name = _appSettingsRow("CustomPersonIdentiferName")
                    End If
            End Select

        End If

    End Sub
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
End Class

Public Class CustomSiteUniqueIdentifier
    Inherits CustomUniqueIdentifier

    Sub New(appSettingsRow As DataRow)
        ' Fixes the type to Site so that the base class uses the CustomSite columns.
        MyBase.New(appSettingsRow, GetType(Site))
    End Sub
End Class

Public Class CustomPersonUniqueIdentifier
    Inherits CustomUniqueIdentifier

    Sub New(appSettingsRow As DataRow)
        ' Fixes the type to Person so that the base class uses the CustomPerson columns.
        MyBase.New(appSettingsRow, GetType(Person))
    End Sub
End Class


''' <summary>
''' Holds one failed-login record. The nullable count and lockout time can stay Nothing when a value
''' is absent.
''' </summary>
Public Class FailedLoginAttempts
    Public Sub New()
    End Sub
    Private _UserName As String
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = Value
        End Set
    End Property
    Private _Workstation As String
    Public Property Workstation() As String
        Get
            Return _Workstation
        End Get
        Set(ByVal value As String)
            _Workstation = Value
        End Set
    End Property
    Private _SoftwareName As String
    Public Property SoftwareName() As String
        Get
            Return _SoftwareName
        End Get
        Set(ByVal value As String)
            _SoftwareName = Value
        End Set
    End Property
    Private _NumberOfAttempts As Integer?
    Public Property NumberOfAttempts() As Integer?
        Get
            Return _NumberOfAttempts
        End Get
        Set(ByVal value As Integer?)
            _NumberOfAttempts = Value
        End Set
    End Property
    Private _LastLockedOut As DateTime?
    Public Property LastLockedOut() As DateTime?
        Get
            Return _LastLockedOut
        End Get
        Set(ByVal value As DateTime?)
            _LastLockedOut = Value
        End Set
    End Property
End Class

Public Class Features
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' A shared cache across all instances: the first read of EPlexCardOrPIN queries
    ''' DAL.Features.IsFeatureEnabled, and later reads return that stored answer for the rest of the
    ''' process.
    ''' </summary>
    Private Shared _eplexCardOrPin As Boolean?
    Public Shared ReadOnly Property EPlexCardOrPIN() As Boolean
        Get
            If Not _eplexCardOrPin.HasValue Then
                _eplexCardOrPin = Valvivio.DAL.Features.IsFeatureEnabled("EPlexCardOrPIN")
            End If
            Return _eplexCardOrPin
        End Get
    End Property
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' The event is raised inside a delegate passed to MTDispatchHelper.BeginInvoke rather than
        ' directly, so the thread and timing of the handlers follow that helper.
        MTDispatchHelper.BeginInvoke(Sub()
                                         RaiseEvent PropertyChanged(Me, e)
                                     End Sub)
    End Sub
End Class
