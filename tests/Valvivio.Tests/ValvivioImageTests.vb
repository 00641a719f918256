Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>ValvivioImage: fitting a picture into given height and width limits.</summary>
Public Class ValvivioImageTests

    <Fact>
    Public Sub AWidePictureIsShrunkToTheWidthLimit()
        Dim fileName = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        Try
            Using source As New Bitmap(300, 50)
                source.SetResolution(96, 96)
                source.Save(fileName, ImageFormat.Png)
            End Using

            Using result = ValvivioImage.ResizeBitmapToFitDimensions(fileName, ImageFormat.Png, 400, 100)
                Using fitted As New Bitmap(result)
                    Assert.InRange(fitted.Width, 90, 100)
                    Assert.True(fitted.Height <= 400)
                End Using
            End Using
        Finally
            File.Delete(fileName)
        End Try
    End Sub

End Class
