' An image control that also carries an image extension value.
Imports System.Windows.Controls

Public Class TemplateImage
    Inherits Image
  Public Property Extension As Enums.ImageExtension
End Class
