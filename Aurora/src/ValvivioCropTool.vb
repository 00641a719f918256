Imports Telerik.Windows.Media.Imaging.Tools

''' <summary>
''' The crop tool ImageEditorUI runs on a new photo, with the aspect ratio of the photo frame
''' (4:3 for a landscape image, 3:4 for a portrait one).
''' </summary>
Public Class ValvivioCropTool
    Inherits CropTool
End Class
