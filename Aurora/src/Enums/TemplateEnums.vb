Namespace Enums

    ''' <summary>The unit card and barcode sizes are shown and entered in.</summary>
    Public Enum MeasurementUnit
        Inches
        Millimeters
        Centimeters
    End Enum

    ''' <summary>Which layer of a map or card template the editor works on.</summary>
    Public Enum EditorLayer
        Background
        Device
        Text
    End Enum

    ''' <summary>How a card is turned: wider than high (Landscape) or higher than wide.</summary>
    Public Enum TemplateOrientation
        Landscape
        Portriat
    End Enum

End Namespace
