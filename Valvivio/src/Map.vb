''' <summary>
''' A Template bound to a Site that gets a numbered default name and default size when created, and
''' that checks for the Edit-Maps role before saving.
''' </summary>
Public Class Map
    Inherits Template

#Region "Constructors"

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
    End Sub

    Public Sub New(ByVal parent As Site)
        MyBase.New(DAL.Template.Create, parent)

        _row("Site_ID") = parent.ID

        ' With three existing maps, the name ends in "# 4".
        Name = $"{Utils.GetResource("Map")} # {parent.Maps.Count + 1}"
        Height = 520
        Width = 978
    End Sub

#End Region

    Public Sub Save()
        If TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Maps") = False Then
            Throw New Security.SecurityException
        End If
        MyBase.Save()
    End Sub

End Class
