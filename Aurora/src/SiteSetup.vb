Public Class SiteSetup

    ''' <summary>
    ''' All 31 sub-report sources start without a document; none is set here.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
