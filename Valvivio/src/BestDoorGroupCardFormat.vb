''' <summary>
''' Declares an empty class with no members, fields or behavior.
''' </summary>
Public Class BestDoorGroupCardFormat

   End Class
