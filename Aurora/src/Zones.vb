''' <summary>
''' Zone Listings and numbers.
''' </summary>
Public Class Zones
#Region "Constructors"

    ''' <summary>
    ''' Seeds both collections with the same entries the Fill methods write: two-letter codes map to
    ''' display names, and the numbers are 100, 200 and 300.
    ''' </summary>
    Sub New()
        With _zoneListing
            .Add("--", "Blank")
            .Add("NT", "Night")
            .Add("DY", "Day")
            .Add("EX", "Exit")
            .Add("FI", "Fire")
            .Add("PN", "Panic")
            .Add("EM", "Emergency")
            .Add("SV", "Supervisory")
            .Add("A1", "Auxiliary 1")
            .Add("A2", "Auxiliary 2")
            .Add("FV", "Fire Verify")
            .Add("AR", "Arming")
        End With
        With _zoneNumbers
            .Add(100)
            .Add(200)
            .Add(300)
        End With
    End Sub

#End Region

#Region "Methods"
    Public Sub FillZoneNumbers()
        ' Clearing first means repeated fills leave exactly three numbers instead of appending
        ' duplicates.
        _zoneNumbers.Clear()
        With _zoneNumbers
            .Add(100)
            .Add(200)
            .Add(300)
        End With
    End Sub
    Public Sub FillZoneListing()
        ' The clear is required because Dictionary.Add throws ArgumentException on an existing
        ' key, so a refill without it would fail on "--".
        _zoneListing.Clear()
        With _zoneListing
            .Add("--", "Blank")
            .Add("NT", "Night")
            .Add("DY", "Day")
            .Add("EX", "Exit")
            .Add("FI", "Fire")
            .Add("PN", "Panic")
            .Add("EM", "Emergency")
            .Add("SV", "Supervisory")
            .Add("A1", "Auxiliary 1")
            .Add("A2", "Auxiliary 2")
            .Add("FV", "Fire Verify")
            .Add("AR", "Arming")
        End With
    End Sub

#End Region
#Region "Properties"

    Private _zoneListing As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Public Property ZoneListing() As Dictionary(Of String, String)
        Get
            ' Every read refills the dictionary, which drops any entries a caller added.
            FillZoneListing()
            Return _zoneListing
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            ' The setter only swaps the backing reference, and the next Get clears and refills
            ' this new instance.
            _zoneListing = value
        End Set
    End Property


    Private _zoneNumbers As List(Of Integer) = New List(Of Integer)
    Public Property ZoneNumbers() As List(Of Integer)
        Get
            ' In the same way, every read resets the list to 100, 200 and 300.
            FillZoneNumbers()
            Return _zoneNumbers
        End Get
        Set(ByVal value As List(Of Integer))
            _zoneNumbers = value
        End Set
    End Property

#End Region

End Class
