' Maps a bound Reader to the Door it is assigned to, searching only the doors of the reader's
' parent ACU.
Imports System.Globalization
Imports System.Windows.Data


''' <summary>
''' Gets Door which contains the specified reader
''' </summary>
''' <remarks>
''' Returns Nothing if reader not found in any door
''' </remarks>
Public Class DoorReaderAssignmentConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Dim reader As Reader = TryCast(value, Reader)
        If reader IsNot Nothing Then
            ' The reader's Parent must be an ACU; the CType cast accepts nothing else.
            Dim acu As ACU = CType(reader.Parent, ACU)
            Dim door As Door = Nothing
            ' The first door whose AssignedReaders contains this reader wins, so a reader listed
            ' on two doors reports the earlier one in acu.Doors.
            For Each x As Door In acu.Doors
                If x.AssignedReaders.Contains(reader) Then
                    door = x
                    Exit For
                End If
            Next
            Return door
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
