''' <summary>
''' Builds each new instance by running InitializeComponent during construction.
''' </summary>
Public Class SiteBankFloors

	Public Sub New()
		InitializeComponent()
	End Sub

End Class
