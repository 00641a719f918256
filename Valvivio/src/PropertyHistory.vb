Imports System.Text

''' <summary>
''' The value a property held before it was changed, kept so that the change can be written to
''' the system transaction log when the owner is saved.
''' </summary>
Public Class PropertyHistory
    Implements IDisposable

    ''' <summary>
    ''' Gives the text of a property's old (retrieveOldValue True) or current value, for values
    ''' whose ToString does not describe them.
    ''' </summary>
    Public Delegate Function PropertyToStringOverride(ByVal propertyName As String, ByVal retrieveOldValue As Boolean) As String

    Public ReadOnly Property PropertyName As String
    Public ReadOnly Property OldValue As Object
    Public ReadOnly Property Owner As Object
    ''' <summary>Logged even when the current value equals the old one.</summary>
    Public ReadOnly Property AlwaysLog As Boolean
    Public ReadOnly Property DisplayName As String
    ''' <summary>False for values that are not shown in the log (passwords, images).</summary>
    Public ReadOnly Property ShowValues As Boolean
    Public ReadOnly Property ToStringOverride As PropertyToStringOverride

    Friend Sub New(propertyName As String, oldValue As Object, owner As Object, alwaysLog As Boolean, displayName As String, showValues As Boolean, toStringOverride As PropertyToStringOverride)
        Me.PropertyName = propertyName
        Me.OldValue = If(TypeOf oldValue Is DBNull, Nothing, oldValue)
        Me.Owner = owner
        Me.AlwaysLog = alwaysLog
        Me.DisplayName = If(String.IsNullOrEmpty(displayName), propertyName, displayName)
        Me.ShowValues = showValues
        Me.ToStringOverride = toStringOverride
    End Sub

    ''' <summary>
    ''' The current value of the property on its owner; Nothing when the owner has no such
    ''' readable property.
    ''' </summary>
    Public ReadOnly Property NewValue As Object
        Get
            Dim info = If(Owner Is Nothing, Nothing, Owner.GetType.GetProperty(PropertyName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.FlattenHierarchy))
            If info Is Nothing OrElse info.GetIndexParameters.Length > 0 Then Return Nothing
            Try
                Dim value = info.GetValue(Owner, Nothing)
                Return If(TypeOf value Is DBNull, Nothing, value)
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Private Function ValueText(oldOne As Boolean) As String
        If ToStringOverride IsNot Nothing Then Return ToStringOverride(PropertyName, oldOne)
        Dim value = If(oldOne, OldValue, NewValue)
        If value Is Nothing Then Return String.Empty
        If TypeOf value Is [Enum] Then Return Utils.GetEnumResource(DirectCast(value, [Enum]))
        Return value.ToString
    End Function

    ''' <summary>
    ''' True when the property's value differs from the one kept here, or when it is always logged.
    ''' </summary>
    Public ReadOnly Property IsChanged As Boolean
        Get
            Return AlwaysLog OrElse ValueText(True) <> ValueText(False)
        End Get
    End Property

    ''' <summary>
    ''' Describes the change: "Name: Old -> New", or "Name changed" for hidden values.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Not ShowValues Then Return String.Format("{0} changed", DisplayName)
        Return String.Format("{0}: {1} -> {2}", DisplayName, ValueText(True), ValueText(False))
    End Function

    ''' <summary>
    ''' Creates the system transaction for a save, delete or assignment of the given items. The
    ''' description holds the given text followed by one line for each changed property.
    ''' </summary>
    Public Shared Function CreateSystemTransaction(type As Enums.SystemTransactionType, itemsInvolved As List(Of Object), Optional history As PropertyHistoryList = Nothing, Optional site As Site = Nothing, Optional msg As String = "", Optional objectName As String = "") As SystemTransaction
        Dim text As New StringBuilder(If(msg, String.Empty))
        If history IsNot Nothing Then
            For Each entry In history.Where(Function(h) h.IsChanged)
                If text.Length > 0 Then text.AppendLine()
                text.Append(entry.ToString)
            Next
        End If
        Return New SystemTransaction(type, text.ToString, itemsInvolved, site, objectName)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _OldValue = Nothing
        _Owner = Nothing
    End Sub

End Class

''' <summary>
''' The changes made to an object since it was last saved; one entry for each property, holding the
''' value the property had before its first change.
''' </summary>
Public Class PropertyHistoryList
    Inherits List(Of PropertyHistory)

    Public Overloads Sub Add(propertyName As String, oldValue As Object, Optional owner As Object = Nothing, Optional alwaysLog As Boolean = False, Optional displayName As String = "", Optional showValues As Boolean = True, Optional toStringOverride As PropertyHistory.PropertyToStringOverride = Nothing)
        If HasPropertyHistory(propertyName) Then Return
        MyBase.Add(New PropertyHistory(propertyName, oldValue, owner, alwaysLog, displayName, showValues, toStringOverride))
    End Sub

    Public Function HasPropertyHistory(propertyName As String) As Boolean
        Return Exists(Function(h) h.PropertyName = propertyName)
    End Function

End Class
