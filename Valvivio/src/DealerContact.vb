' Dealer contact built from a DataRow, adding nothing to ApplicationContact.
Imports System.Data

Public Class DealerContact
    Inherits ApplicationContact

#Region " Constructors "

    Protected Friend Sub New(ByVal row As DataRow)
        MyBase.New(row)
    End Sub

#End Region

End Class
