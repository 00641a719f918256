' Produces a key string for a bound object that is usually its type name, refined for some device
' kinds. IOCBs are split by direction and intrusion partitions by number. Nothing gives an empty
' string.
Imports System.Globalization
Imports System.Windows.Data


Public Class SystemTypeNameConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        If (value Is Nothing) Then Return ""
        ' Matching is on the short type name, so any class named IOCB or IntrusionPartition takes
        ' these branches.
        Select Case (value.GetType.Name)
            Case "IOCB"
                Select Case (CType(value, IOCB).Type)
                    Case Enums.IOCBType.Input
                        Return "IOCBInput"
                    Case Enums.IOCBType.Output
                        Return "IOCBOutput"
                    Case Else
                        ' An IOCB that is neither input nor output yields an empty key.
                        Return ""
                End Select
            Case "IntrusionPartition"
                ' The value is read through Device, so an IntrusionPartition must derive from
                ' Device. Numbers 9 to 12 get their own key, and all other numbers share the plain
                ' one.
                Select Case (CType(value, Device).Number)
                    Case 9
                        Return "IntrusionPartition9"
                    Case 10
                        Return "IntrusionPartition10"
                    Case 11
                        Return "IntrusionPartition11"
                    Case 12
                        Return "IntrusionPartition12"
                    Case Else
                        Return "IntrusionPartition"
                End Select
            Case Else
                Return value.GetType.Name
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
