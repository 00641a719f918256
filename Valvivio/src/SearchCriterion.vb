''' <summary>
''' SearchCriterion holds one field/value pair, and SearchCriteria is an observable list of them
''' that AddOrUpdate keeps at one entry per field name.
''' </summary>
Public Class SearchCriterion
	Public Property SearchField As String

	Public Property SearchValue As String
End Class

Public Class SearchCriteria
	Inherits HelperClasses.MTObservableCollection(Of SearchCriterion)

	Public Sub New()
		MyBase.New
	End Sub

	Public Sub New(collection As IEnumerable(Of SearchCriterion))
		MyBase.New(collection)
	End Sub

	Public Sub New(list As List(Of SearchCriterion))
		MyBase.New(list)
	End Sub

	Protected Overrides Sub InsertItem(index As Integer, item As SearchCriterion)
		' SearchCriterion has no Equals of its own, so this stops only the same instance being
		' inserted twice, not two criteria with the same field.
		If Items.Contains(item) Then
			Throw New InvalidOperationException("This search criterion already exists")
		End If
		MyBase.InsertItem(index, item)
	End Sub

	Public Sub AddOrUpdate(field As String, value As String)
		Dim criterion As SearchCriterion = Me.FirstOrDefault(Function(x) String.Equals(x.SearchField, field))

		' A blank or whitespace value deletes the field's criterion, e.g. AddOrUpdate("Name", "
		' "); field names match case-sensitively.
		If String.IsNullOrWhiteSpace(value) Then
			If criterion IsNot Nothing Then
				Me.Remove(criterion)
			End If
		Else
			If criterion Is Nothing Then
				criterion = New SearchCriterion() With
					{
					.SearchField = field
				}
				' Observers are notified of the new criterion before its SearchValue is set.
				Me.Add(criterion)
			End If

			criterion.SearchValue = value
		End If
	End Sub
End Class
