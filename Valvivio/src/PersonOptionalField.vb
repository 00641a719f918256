' Represents one person's value for an optional field, stored in a DataRow that is either common
' (Site_ID is null) or tied to a site. The Person, Site and OptionalField are looked up lazily
' from the row IDs, using the thread principal and ApplicationSettings, and then cached. The Value
' setter checks length and converts the text to the field's ValueType, throwing on failure, while
' the Item indexer runs the same checks and returns a message instead. Save and Delete route to
' DAL.PersonOptionalFields or DAL.PersonOptionalFieldsSite depending on the row's kind. The kind
' also decides which shared ModifiedPersonOptionalFieldRemoved event the object subscribes to, and
' it must unsubscribe from that same event. _currentRowVersion tracks the last database version
' seen, so refreshes can report outside changes.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports Valvivio.HelperClasses

<DataContract()>
Public Class PersonOptionalField
    Inherits Base
    Implements INotifyPropertyChanged, IEquatable(Of PersonOptionalField)
    Private _optionalField As OptionalField
    Private _person As Person
    Private _site As Site
    ''' <summary>
    ''' Remembers which DAL event was subscribed, so AcceptChanges and Dispose remove the same
    ''' handler.
    ''' </summary>
    Private _isCommonField As Boolean

    ''' <summary>
    ''' -1 for objects created in memory; otherwise the row version last seen. It is compared with
    ''' OriginalRowVersion in CheckForChanges.
    ''' </summary>
    Private _currentRowVersion As Int64 'Variable used to track the changes in the DB
    ''' <summary>
    ''' One shared argument instance, reused for every Value notification.
    ''' </summary>
    Protected Shared ReadOnly ValueEventArgs As New PropertyChangedEventArgs("Value")
    ''' <summary>
    ''' Lets Validator.ValidateProperty apply the attributes declared on Value, such as the
    ''' 100-character limit.
    ''' </summary>
    Private ValueValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Value"}

    Protected Friend ReadOnly Property directTable As DataTable
        Get
            ' Nothing when there is no row or when the person lives in the common table; otherwise
            ' the row's own table.
            If _row Is Nothing OrElse _person.IsInCommonTable Then Return Nothing

            Return _row.Table
        End Get
    End Property

    Friend ReadOnly Property PropertyHistory As PropertyHistoryList
        Get
            Return _propertyHistory
        End Get
    End Property


    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            ' True for any state other than Unchanged, so Added, Modified and Deleted rows all
            ' count as modified.
            Return Not _row.RowState = DataRowState.Unchanged
        End Get
    End Property

    <DataMember(Name:="OptionalField")>
    Public Property OptionalField As OptionalField
        Get
            If _optionalField Is Nothing Then
                ' A Deleted DataRow throws when its current values are read, so the ID comes from
                ' the Original version.
                Dim OptionalFieldID As Guid =
                        If(_row.RowState = DataRowState.Deleted,
                            _row("OptionalField_ID", DataRowVersion.Original),
                            _row("OptionalField_ID"))


                ' Common and site-specific fields come from separate lists. The result is Nothing
                ' when no entry matches the ID.
                If Site Is Nothing Then
                    _optionalField = (From f In ApplicationSettings.CommonOptionalFields
                                      Where f.Equals(OptionalFieldID)).FirstOrDefault
                Else
                    _optionalField = (From f In ApplicationSettings.SiteOptionalFields
                                      Where f.Equals(OptionalFieldID)).FirstOrDefault
                End If

            End If
            Return _optionalField
        End Get
        Private Set(ByVal value As OptionalField)

        End Set
    End Property

    Public ReadOnly Property Person As Person
        Get
            ' Looked up once in the principal's People, then cached. It stays Nothing if the
            ' principal does not list the person.
            If _person Is Nothing Then
                ' The current thread principal must be a ValvivioPrincipal, because the person is
                ' looked up in its People.
                _person = (From p In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People
                           Where Object.Equals(p.ID, If(_row.RowState = DataRowState.Deleted,
                           _row("Person_ID", DataRowVersion.Original),
                            _row("Person_ID")))).FirstOrDefault
            End If

            Return _person
        End Get
    End Property

    <DataMember(Name:="Site", EmitDefaultValue:=False)>
    Public Property Site As Site
        Get
            ' Nothing for common rows, whose Site_ID is DBNull. Otherwise the site is looked up
            ' once in the principal's Sites and cached.
            If _row.RowState = DataRowState.Deleted Then
                If Not IsDBNull(_row("Site_ID", DataRowVersion.Original)) Then
                    If _site Is Nothing Then
                        _site = (From s In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                                 Where Object.Equals(s.ID, _row("Site_ID", DataRowVersion.Original))).FirstOrDefault
                    End If
                End If
            Else
                If Not IsDBNull(_row("Site_ID")) Then
                    If _site Is Nothing Then
                        _site = (From s In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                                 Where Object.Equals(s.ID, _row("Site_ID"))).FirstOrDefault
                    End If
                End If
            End If
            Return _site
        End Get
        Private Set(ByVal value As Site)

        End Set
    End Property

    <StringLength(100, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthValue")>
    <DataMember(Name:="Value")>
    Public Property Value As String
        Get
            ' A DBNull column is returned as Nothing rather than as DBNull.
            Return If(IsDBNull(_row("Value")), Nothing, _row("Value"))
        End Get
        Set(ByVal value As String)
            ' Attribute validation runs before anything else. For example, a 101-character string
            ' throws a ValidationException and the row is left unchanged.
            Validator.ValidateProperty(value, ValueValidationContext)

            ' Nothing or an empty string skips the type check and is stored as given.
            If Not String.IsNullOrEmpty(value) Then
                'There is a value specified by the user, so check if the option should be validated
                'Find the Item corresponding to the OptionalField of current class
                'this will be used to check it the value needs of the entered field needs ot be converted
                'For example a optional field can be of type Date, but any class in SDK retunrs the value as String

                Dim newValue As Object = Nothing
                ' Reads the _optionalField field, not the property, so it relies on a constructor
                ' having set it.
                Dim tp As Type = _optionalField.ValueType

                ' value is always a String, so for a String field this whole block is skipped. For
                ' example, with a Double field, "3.5" parses and passes, while "abc" throws the
                ' caption. With a Boolean field, no Case matches, newValue stays Nothing and the
                ' invalid-type exception below is thrown.
                If tp <> value.GetType Then

                    Select Case tp
                        Case GetType(String)
                            newValue = value
                        Case GetType(Double)
                            'Check if the value can be converted to a Double
                            If Not Double.TryParse(value, newValue) Then
                                Dim siteOptionalFieldCaption As String
                                If Me.Site IsNot Nothing Then
                                    siteOptionalFieldCaption = String.Format("({0}) {1}: {2} ", Me.Site.Name, Me.OptionalField.Name, Utils.GetResource("ProvideNumberValue"))
                                Else
                                    siteOptionalFieldCaption = String.Format("{0}: {1}", Me.OptionalField.Name, Utils.GetResource("ProvideNumberValue"))

                                End If
                                'Can't convert the value into a Double so throw a ValidationException
                                Throw New ValidationException(siteOptionalFieldCaption)
                            End If
                        Case GetType(Date)
                            'Check if the value can be converted to a datetime
                            If Not Date.TryParse(value, newValue) Then
                                Dim siteOptionalFieldCaption As String
                                If Me.Site IsNot Nothing Then
                                    siteOptionalFieldCaption = String.Format("({0}) {1}: {2} ", Me.Site.Name, Me.OptionalField.Name, Utils.GetResource("ProvideDateValue"))
                                Else
                                    siteOptionalFieldCaption = String.Format("{0}: {1}", Me.OptionalField.Name, Utils.GetResource("ProvideDateValue"))

                                End If
                                'Can't convert the value into a Date so throw a ValidationException
                                Throw New ValidationException(siteOptionalFieldCaption)
                            End If
                    End Select

                    'check if the New value is not the same type as the optional field
                    'in this case for example we proceeded to a boolean conversion not supported by the c# implementation of bool.TryParse(value, newValue)
                    If newValue Is Nothing OrElse _optionalField.ValueType <> newValue.GetType Then
                        ' The message ends with the expected type's name, for example Boolean.
                        Throw New ValidationException(Utils.GetResource("OptionalFieldValueTypeInvalid") & tp.Name)
                    End If

                End If
            End If

            'add current details to the history
            _propertyHistory.Add("Value", Me.Value, Me, False, Me.OptionalField.ToString(), True, Nothing)

            'Set the value 
            _row("Value") = value
            ' The history entry was added before the assignment, so it captured the old value. The
            ' notification is dispatched asynchronously through MTDispatchHelper.
            OnPropertyChanged(ValueEventArgs)
        End Set
    End Property

#Region " Error Handling "
    ''' <summary>
    ''' Any error from the base indexer wins. Only when it is empty is Value rechecked with the
    ''' setter's rules, and the failure is returned as text rather than thrown.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Dim result As String = MyBase.Item(propertyName)

            If String.IsNullOrEmpty(result) Then
                Select Case propertyName
                    Case "Value"
                        If Not String.IsNullOrEmpty(Me.Value) Then
                            Dim newValue As Object = Nothing
                            Dim tp As Type = _optionalField.ValueType

                            ' Mirrors the setter. When the field is site-specific, messages are
                            ' prefixed with the site name in parentheses.
                            If tp <> Me.Value.GetType Then
                                Select Case tp
                                    Case GetType(String)
                                        newValue = Me.Value
                                    Case GetType(Double)
                                        'Check if the value can be converted to a Double
                                        If Not Double.TryParse(Me.Value, newValue) Then
                                            If Me.Site IsNot Nothing Then
                                                result = String.Format("({0}) {1}: {2} ", Me.Site.Name, Me.OptionalField.Name, Utils.GetResource("ProvideNumberValue"))
                                            Else
                                                result = String.Format("{0}: {1}", Me.OptionalField.Name, Utils.GetResource("ProvideNumberValue"))

                                            End If
                                        End If
                                    Case GetType(Date)
                                        'Check if the value can be converted to a datetime
                                        If Not Date.TryParse(Me.Value, newValue) Then
                                            If Me.Site IsNot Nothing Then
                                                result = String.Format("({0}) {1}: {2} ", Me.Site.Name, Me.OptionalField.Name, Utils.GetResource("ProvideDateValue"))
                                            Else
                                                result = String.Format("{0}: {1}", Me.OptionalField.Name, Utils.GetResource("ProvideDateValue"))

                                            End If
                                        End If
                                End Select

                                'check if the New value is not the same type as the optional field
                                'in this case for example we proceeded to a boolean conversion not supported by the c# implementation of bool.TryParse(value, newValue)
                                If newValue Is Nothing OrElse _optionalField.ValueType <> newValue.GetType Then
                                    If Me.Site IsNot Nothing Then
                                        result = String.Format("({0}) {1}: {2} {3} ", Me.Site.Name, Me.OptionalField.Name, Utils.GetResource("OptionalFieldValueTypeInvalid"), tp.Name)
                                    Else
                                        result = String.Format("{0}: {1} {2}", Me.OptionalField.Name, Utils.GetResource("OptionalFieldValueTypeInvalid"), tp.Name)

                                    End If

                                End If

                            End If
                        End If
                End Select
            End If

            ' An empty or Nothing result means the property has no error.
            Return result
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Builds the object from an existing row. The row's Site_ID decides which DAL event to watch
    ''' and which optional-field list to search.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal person As Person)
        MyBase.New(row, person)

        _person = person

        If IsDBNull(_row("Site_ID")) Then
            AddHandler DAL.PersonOptionalFields.ModifiedPersonOptionalFieldRemoved, AddressOf ModifiedRowDeleted
            _isCommonField = True
        Else
            AddHandler DAL.PersonOptionalFieldsSite.ModifiedPersonOptionalFieldRemoved, AddressOf ModifiedRowDeleted
            _isCommonField = False
        End If

        ' Me.Site reads _row, which MyBase.New has already set, and caches _site when the
        ' principal lists the site.
        If Me.Site Is Nothing Then
            _optionalField = (From f In ApplicationSettings.CommonOptionalFields
                        Where f.Equals(CType(_row("OptionalField_ID"), Guid))).FirstOrDefault
        Else
            _optionalField = (From f In ApplicationSettings.SiteOptionalFields
                        Where f.Equals(CType(_row("OptionalField_ID"), Guid))).FirstOrDefault
        End If

        ' Starts tracking from the version the row was loaded with.
        _currentRowVersion = OriginalRowVersion
    End Sub

    Protected Friend Sub New(ByVal person As Person, ByVal optField As OptionalField, ByVal table As DataTable)
        ' Creates a new common row. Site_ID is set to DBNull, which marks it as common for Site,
        ' Save and Delete.
        MyBase.New(DAL.PersonOptionalFields.Create(person, table))

        _person = person
        _row("Person_ID") = person.ID
        _optionalField = optField
        _row("OptionalField_ID") = optField.ID
        _row("Site_ID") = DBNull.Value

        AddHandler DAL.PersonOptionalFields.ModifiedPersonOptionalFieldRemoved, AddressOf ModifiedRowDeleted
        _isCommonField = True

        ' -1 marks the object as never saved.
        _currentRowVersion = -1

    End Sub

    Protected Friend Sub New(ByVal person As Person, ByVal optField As OptionalField, ByVal site As Site, ByVal table As DataTable)
        ' Creates a new site-specific row. Both _site and Site_ID are set, so Save and Delete use
        ' the site table.
        MyBase.New(DAL.PersonOptionalFieldsSite.Create(person, table))
        _person = person
        _row("Person_ID") = person.ID
        _optionalField = optField
        _row("OptionalField_ID") = optField.ID
        _site = site
        _row("Site_ID") = _site.ID

        AddHandler DAL.PersonOptionalFieldsSite.ModifiedPersonOptionalFieldRemoved, AddressOf ModifiedRowDeleted
        _isCommonField = False

        _currentRowVersion = -1

    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        ' The table is chosen by whether _site is set. The site constructor assigns it, and the
        ' Site getter caches it when found.
        If _site Is Nothing Then

            DAL.PersonOptionalFields.Save(_row, transaction)
        Else

            DAL.PersonOptionalFieldsSite.Save(_row, transaction)
        End If
    End Sub

    Friend Overloads Sub AcceptChanges()
        ' Only an accepted deletion detaches the object from its row, so only then is the event
        ' handler removed.
        If _row.RowState = DataRowState.Deleted Then
            If _isCommonField Then
                RemoveHandler DAL.PersonOptionalFields.ModifiedPersonOptionalFieldRemoved,
                    AddressOf ModifiedRowDeleted
            Else
                RemoveHandler DAL.PersonOptionalFieldsSite.ModifiedPersonOptionalFieldRemoved,
                    AddressOf ModifiedRowDeleted
            End If

        End If

        ' Moves the tracking baseline, commits the row and discards the history. An accepted
        ' change is not reported again by CheckForChanges.
        _currentRowVersion = OriginalRowVersion
        _row.AcceptChanges()
        _propertyHistory.Clear()
    End Sub

    Public Overrides Sub RejectChanges()
        ' Detached and Unchanged rows have nothing to undo. Otherwise the row is restored,
        ' listeners are told Value may differ, and the history and baseline are reset.
        If Not (_row.RowState = DataRowState.Detached Or _row.RowState = DataRowState.Unchanged) Then
            _row.RejectChanges()
            RaisePropertyChangedEvents()
            _propertyHistory.Clear()
            _currentRowVersion = OriginalRowVersion
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal previousMaxRowVersion As Long)
        ' New objects are skipped. For example, with a baseline of 10 and a database version of
        ' 12, listeners are notified and the baseline becomes 12. The next refresh at 12 raises
        ' nothing.
        If Not IsNew AndAlso OriginalRowVersion > _currentRowVersion Then
            ' This.OriginalRowVersion refreshes the RowVersion column value with the current DB RowVersion
            RaisePropertyChangedEvents()
            _currentRowVersion = OriginalRowVersion
        End If

    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        OnPropertyChanged(ValueEventArgs)

    End Sub

    Protected Friend Overrides Sub Delete()
        ' Routes by the Site property: a common row goes to PersonOptionalFields, and a site row
        ' to PersonOptionalFieldsSite.
        If Me.Site Is Nothing Then
            DAL.PersonOptionalFields.Delete(_row)
        Else
            DAL.PersonOptionalFieldsSite.Delete(_row)
        End If
    End Sub

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        MyBase.Validate(validationErrors)

        Dim validationError As String

        ' Reuses the indexer, so Validate and data binding report the same message.
        validationError = Me.Item("Value")
        If Not String.IsNullOrEmpty(validationError) Then
            validationErrors.Add(New ValvivioValidationError(Me, {NameOf(Value)}, validationError))
        End If

        ' Counts every entry in the list, so errors added before this call also make the result
        ' False.
        Return (validationErrors.Count = 0)
    End Function

    Public Shared Function GetExistingValues(ByVal optionalField As OptionalField) As List(Of Object)
        ' Both overloads query DAL.PersonOptionalFields; the second also filters by the site's ID.
        Return DAL.PersonOptionalFields.GetExistingValues(optionalField.ID)
    End Function

    Public Shared Function GetExistingValues(ByVal optionalField As OptionalField, ByVal site As Site) As List(Of Object)
        Return DAL.PersonOptionalFields.GetExistingValues(optionalField.ID, site.ID)
    End Function

    Public Shared Function GetExistingValuesByPerson(ByVal ID As Guid) As DataRowCollection
        Return DAL.PersonOptionalFields.GetExistingValuesByPerson(ID)
    End Function

    Private Sub ModifiedRowDeleted(r As DataRow)
        ' Every subscribed instance receives each raised row, so only the one with a matching ID
        ' acts. It removes its old row from its table and adopts the new one.
        If Object.Equals(r("ID"), ID) Then
            'The update affects this object
            _row.Table.Rows.Remove(_row)
            _row = r
        End If
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' BeginInvoke raises the event without waiting, so handlers run after this method returns.
        MTDispatchHelper.BeginInvoke(Sub() RaiseEvent PropertyChanged(Me, e))
    End Sub

    ''' <summary>
    ''' Compares two PersonOptionalField objects based on their Identifier.
    ''' </summary>
    ''' <param name="other">The PersonOptionalField object to compare with this one.</param>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal other As PersonOptionalField) As Boolean Implements IEquatable(Of PersonOptionalField).Equals
        ' Equality depends only on ID, which matches GetHashCode.
        If other Is Nothing Then Return False
        Return (ID = other.ID)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode
    End Function

    ' IDisposable
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' References are dropped, and the handler is removed from the same shared event chosen at
        ' construction. Otherwise the static event would keep this object reachable.
        If Not Me.disposedValue Then
            If disposing Then
                If _optionalField IsNot Nothing Then
                    _optionalField = Nothing
                End If

                If _person IsNot Nothing Then
                    _person = Nothing
                End If

                If _site IsNot Nothing Then
                    _site = Nothing
                End If

                If _row IsNot Nothing Then
                    _row = Nothing
                End If

                If _isCommonField Then
                    RemoveHandler DAL.PersonOptionalFields.ModifiedPersonOptionalFieldRemoved, AddressOf ModifiedRowDeleted
                Else
                    RemoveHandler DAL.PersonOptionalFieldsSite.ModifiedPersonOptionalFieldRemoved, AddressOf ModifiedRowDeleted
                End If

            End If
        End If
        MyBase.Dispose(disposing)
        ' Set after the base dispose, so that a second call skips the cleanup above.
        Me.disposedValue = True
    End Sub
End Class
