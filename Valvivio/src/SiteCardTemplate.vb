''' <summary>
''' A site-owned card template that either wraps an existing row or creates a new row linked to the
''' site, named like "North - &lt;CardTemplate text&gt; # 3" for a two-map site, 3.375 by 2.125.
''' </summary>
Public Class SiteCardTemplate
    Inherits Valvivio.Template

    Protected Friend Sub New(ByVal row As System.Data.DataRow, ByVal parent As Valvivio.Site)
        MyBase.New(row, parent)
    End Sub

    Protected Friend Sub New(ByVal parent As Valvivio.Site)
        MyBase.New(DAL.Template.Create(), parent)
        _row("Site_ID") = parent.ID
        Name = String.Format("{0} - {1} # {2}", parent.Name, Valvivio.Utils.GetResource("CardTemplate"), parent.Maps.Count + 1)
        Height = 2.125
        Width = 3.375
    End Sub


End Class
