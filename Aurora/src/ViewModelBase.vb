' Base for view models that report property changes and collect per-property validation messages
' for data binding. Messages live in one dictionary keyed by property name; AddError, RemoveError
' and ClearPropertyErrors change it, and the two IDataErrorInfo members read it. The indexer first
' calls the derived class's Validate, so what it returns depends on what Validate leaves in that
' dictionary. Equality operators defer to Equals.
Imports System.Text
Imports System.ComponentModel

Friend MustInherit Class ViewModelBase

    Implements INotifyPropertyChanged, IDataErrorInfo

    Private _id As Guid

    Public Property ID() As Guid
        Get
            Return Me._id
        End Get
        Set(ByVal value As Guid)
            Me._id = value
        End Set
    End Property

    Public MustOverride Function Validate(ByVal propertyName As String) As Boolean

    ''' <summary>
    ''' Builds one block per property that has messages: the name on its own line, then each message
    ''' indented five spaces on its own line. Returns an empty string when no property has messages.
    ''' </summary>
    Public ReadOnly Property [Error]() As String Implements IDataErrorInfo.Error
        Get
            Dim builder As New StringBuilder()
            For Each propertyName As String In _errors.Keys
                Dim errors As List(Of String) = _errors(propertyName)
                builder.Append(propertyName)
                builder.Append(Environment.NewLine)
                For Each error_Renamed As String In errors
                    builder.Append("     ")
                    builder.Append(error_Renamed)
                    builder.Append(Environment.NewLine)
                Next error_Renamed
            Next propertyName
            Return builder.ToString()
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal propertyName As String) As String Implements IDataErrorInfo.Item
        Get
            ' Runs before the lookup so that the messages returned reflect the derived class's
            ' current checks for this property.
            Validate(propertyName)
            ' Get the error collection for the specified property
            ' (or null if property does not exist).
            Dim propertyErrors As List(Of String) = (If(_errors IsNot Nothing AndAlso _errors.ContainsKey(propertyName), _errors(propertyName), Nothing))
            ' Concatenate all the error messages into string.
            Return If(propertyErrors IsNot Nothing, String.Join(Environment.NewLine, propertyErrors), Nothing)
        End Get
    End Property

#Region "details of property change"
    ''' <summary>
    ''' A single shared instance, so raising a change for AssignedTimeZone reuses it rather than
    ''' allocating new args each time.
    ''' </summary>
    Protected Shared AssignedTimeZonePropertyChangedEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AssignedTimeZone")
#End Region

    Public Sub New()
    End Sub


    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ' Key = propertyname (tmp)
    ' Value = collection of error descriptions for that property
    Private _errors As New Dictionary(Of String, List(Of String))()

    ' Method to add an error for a particular property.
    Public Sub AddError(ByVal propertyName As String, ByVal [error] As String, ByVal isWarning As Boolean)

        ' Initialize the property's error collection if necessary.
        If Not _errors.ContainsKey(propertyName) Then _errors(propertyName) = New List(Of String)()
        ' Duplicate messages are ignored. For example, adding warning W, then error E1, then error
        ' E2 gives [E2, E1, W].
        If Not _errors(propertyName).Contains([error]) Then
            If isWarning Then
                ' Warnings are always last. 
                _errors(propertyName).Add([error])
            Else
                ' Non-warnings are always first. 
                _errors(propertyName).Insert(0, [error])
            End If
        End If
    End Sub

    ' Method to remove a single error from a property's error collection.
    Public Sub RemoveError(ByVal propertyName As String, ByVal [error] As String)

        If _errors.ContainsKey(propertyName) AndAlso _errors(propertyName).Contains([error]) Then
            _errors(propertyName).Remove([error])
            ' Drops an emptied list so Item returns Nothing and Error skips the property, the same
            ' as when no message was ever added.
            If _errors(propertyName).Count = 0 Then _errors.Remove(propertyName)
        End If
    End Sub

    ' Method to clear all errors for a property.
    Public Sub ClearPropertyErrors(ByVal propertyName As String)
        If _errors.ContainsKey(propertyName) Then _errors.Remove(propertyName)
    End Sub

    'no security work here (we dont want to corrupt the editing object)
    Public Sub RaisePropertyChangedEvent(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' The caller chooses both the sender and the args, so a derived class can pass a shared
        ' instance such as AssignedTimeZonePropertyChangedEventArgs.
        RaiseEvent PropertyChanged(sender, e)
    End Sub

    Public Shared Operator <>(ByVal left As ViewModelBase, ByVal right As ViewModelBase) As Boolean
        ' Always the negation of Equals, so it stays consistent with the = operator when a derived
        ' class overrides Equals.
        Return Not left.Equals(right)
    End Operator

    Public Shared Operator <>(ByVal left As ViewModelBase, ByVal right As Object) As Boolean
        ' If either operand is not a ViewModelBase, the two are treated as unequal. For example,
        ' comparing with a string gives True here and False from =.
        If TypeOf left Is ViewModelBase And TypeOf right Is ViewModelBase Then
            Return Not left.Equals(right)
        Else
            Return True
        End If
    End Operator

    Public Shared Operator <>(ByVal left As Object, ByVal right As ViewModelBase) As Boolean
        If TypeOf left Is ViewModelBase And TypeOf right Is ViewModelBase Then
            Return Not left.Equals(right)
        Else
            Return True
        End If
    End Operator


    Public Shared Operator =(ByVal left As ViewModelBase, ByVal right As ViewModelBase) As Boolean
        ' Uses whatever Equals the left operand's runtime type provides. If that type does not
        ' override Equals, this compares references.
        Return left.Equals(right)
    End Operator

    Public Shared Operator =(ByVal left As Object, ByVal right As ViewModelBase) As Boolean
        ' Returns False whenever either operand is not a ViewModelBase, so comparing against any
        ' other type never counts as equal.
        If TypeOf left Is ViewModelBase And TypeOf right Is ViewModelBase Then
            Return left.Equals(right)
        Else
            Return False
        End If
    End Operator

    Public Shared Operator =(ByVal left As ViewModelBase, ByVal right As Object) As Boolean
        If TypeOf left Is ViewModelBase And TypeOf right Is ViewModelBase Then
            Return left.Equals(right)
        Else
            Return False
        End If
    End Operator


End Class
