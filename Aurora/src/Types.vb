''' <summary>
''' Each shared read-only property returns one fixed Type object (Boolean, Integer, String,
''' System.DateTime, Valvivio.PersonType), so callers can fetch these types from one place without
''' creating an instance. The brackets let the Boolean and String properties use keyword names. The
''' class holds no state, and calls can come in any order.
''' </summary>
Public Class Types
    Public Shared ReadOnly Property [Boolean]() As Type
        Get
            Return GetType(Boolean)
        End Get
    End Property

    Public Shared ReadOnly Property Int32() As Type
        Get
            Return GetType(Integer)
        End Get
    End Property

    Public Shared ReadOnly Property PersonType() As Type
        Get
            ' Refers to the Valvivio.PersonType type itself, not to this property.
            Return GetType(Valvivio.PersonType)
        End Get
    End Property

    Public Shared ReadOnly Property [String]() As Type
        Get
            Return GetType(String)
        End Get
    End Property

    Public Shared ReadOnly Property DateTime() As Type
        Get
            Return GetType(System.DateTime)
        End Get
    End Property
End Class
