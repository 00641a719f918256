Imports Telerik.Windows.Controls

Partial Class CameraStatusContent
End Class
