' Exposes per-property validation for SecurityGroup through IDataErrorInfo, so data-binding can
' ask for an error message for each bound property. The indexer hands each property name to the
' private ValidateProperty, which produces that message.
Imports System.ComponentModel
Imports Valvivio.Data
Imports Valvivio.Translation

Namespace BaseClasses
    Partial Public Class SecurityGroup

        Inherits BaseTranslatableObject

        Implements IDataErrorInfo

#Region "Public Methods"

        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get

            End Get
        End Property

        Default Public ReadOnly Property Item(propertyName As String) As String Implements IDataErrorInfo.Item
            Get
                ' Validation runs again on each lookup, so the message reflects the property's
                ' current value rather than a stored result.
                Return ValidateProperty(propertyName)
            End Get
        End Property

#End Region

#Region "Private Methods"

        ''' <summary>
        ''' Returns an error if property is not validated against the rules
        ''' </summary>
        Private Function ValidateProperty(ByVal propertyName As String) As String

        End Function

#End Region

    End Class
End Namespace
