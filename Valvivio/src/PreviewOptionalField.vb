''' <summary>
''' Wraps an optional field, optionally tied to a site, as an item of a preview list, and gives it
''' value equality so the list below can refuse duplicates. Two items are equal when their fields
''' are equal and their sites are equal, and two missing sites count as equal.
''' </summary>
Public Class PreviewOptionalField
	Implements IEquatable(Of PreviewOptionalField)

	Private _optionalField As OptionalField
	Private _site As Site

	Public Sub New(optionalField As OptionalField)
		If optionalField Is Nothing Then Throw New ArgumentNullException
		_optionalField = optionalField
	End Sub

	Public Sub New(optionalField As OptionalField, site As Site)
		If optionalField Is Nothing Or site Is Nothing Then Throw New ArgumentNullException

		_optionalField = optionalField
		_site = site
	End Sub

	Public Sub New(personOptionalField As PersonOptionalField)
		_optionalField = personOptionalField.OptionalField
		_site = personOptionalField.Site
	End Sub

	Public ReadOnly Property OptionalField() As OptionalField
		Get
			Return _optionalField
		End Get
	End Property

	Public ReadOnly Property Site As Site
		Get
			Return _site
		End Get
	End Property

	Public Overloads Function Equals(other As PreviewOptionalField) As Boolean Implements IEquatable(Of PreviewOptionalField).Equals
		If other Is Nothing Then Return False
		' Object.Equals copes with Nothing on either side, so two site-less entries match, but a
		' site-less entry never matches one that has a site.
		If Not _optionalField.Equals(other.OptionalField) OrElse
			Not Object.Equals(_site, other.Site) Then
			Return False
		End If

		Return True
	End Function
End Class

Public Class PreviewOptionalFieldList
	Inherits HelperClasses.MTObservableCollection(Of PreviewOptionalField)

	Protected Overrides Sub InsertItem(index As Integer, item As PreviewOptionalField)
		' Contains judges duplicates by the Equals above, so adding the same field twice with no
		' site throws, while the same field for two different sites is allowed.
		If Items.Contains(item) Then
			Throw New InvalidOperationException("This optional field already exists")
		End If
		MyBase.InsertItem(index, item)
	End Sub
End Class
