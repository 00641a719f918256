''' <summary>
''' Holds a pair of Group endpoints for a range, which may be optional or required, and reports
''' problems through the base class's per-property error store. Each endpoint setter stores the
''' value, raises change notifications for both endpoints, then validates the edited side. Setting
''' IsRequired revalidates both sides. Validate first clears the errors of both properties, so the
''' stored errors reflect only the latest check. Order is judged by Group.Number, and equal numbers
''' pass.
''' </summary>
Friend Class AuroraGroupRange
    Inherits ViewModelBase

    Protected Shared BeginningGroupPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("BeginningGroup")
    Protected Shared EndingGroupPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs("EndingGroup")

    Public Property BeginningGroup As Group
        Get
            Return _beginningGroup
        End Get
        Set(value As Group)
            _beginningGroup = value
            ' Both notifications go out because the validity of either endpoint depends on the
            ' other, so a view must re-read the errors of both fields.
            RaisePropertyChangedEvent(Me, BeginningGroupPropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, EndingGroupPropertyChangedEventArgs)
            Validate("BeginningGroup")
        End Set
    End Property
    Private _beginningGroup As Group


    Public Property EndingGroup As Group
        Get
            Return _endingGroup
        End Get
        Set(value As Group)
            _endingGroup = value
            RaisePropertyChangedEvent(Me, EndingGroupPropertyChangedEventArgs)
            RaisePropertyChangedEvent(Me, BeginningGroupPropertyChangedEventArgs)
            Validate("EndingGroup")
        End Set
    End Property
    Private _endingGroup As Group

    Public Property IsRequired As Boolean
        Get
            Return _isRequired
        End Get
        Set(value As Boolean)
            _isRequired = value
            Validate("BeginningGroup")
            Validate("EndingGroup")
        End Set
    End Property
    Private _isRequired As Boolean

    Public Sub New(beginningGroup As Group, endingGroup As Group, Optional isRequired As Boolean = False)

        ' The fields are assigned directly, so construction raises no endpoint notifications;
        ' validation happens once, through the IsRequired setter below.
        _beginningGroup = beginningGroup
        _endingGroup = endingGroup

        ' Going through the setter runs Validate for both sides, so a required range built with
        ' Nothing endpoints starts with an error on each side.
        Me.IsRequired = isRequired

    End Sub

    Public Sub New(Optional isRequired As Boolean = False)
        Me.New(Nothing, Nothing, isRequired)
    End Sub

    Public Overrides Function Validate(propertyName As String) As Boolean

        Dim isValid = True

        ' Both keys are cleared because a check for one side can post its error on the other side,
        ' and a stale error there would otherwise survive.
        ClearPropertyErrors("BeginningGroup")
        ClearPropertyErrors("EndingGroup")

        ' When the range is required, each missing endpoint gets its own error, and the method
        ' returns before the order check runs.
        If _isRequired Then

            If Me.BeginningGroup Is Nothing Then
                isValid = False
                AddError("BeginningGroup", "Please provide a starting group for this group range", False)
            End If

            If Me.EndingGroup Is Nothing Then
                isValid = False
                AddError("EndingGroup", "Please provide an ending group for this group range", False)
            End If

            If Not isValid Then
                Return isValid
            End If
        End If

        ' When not required, both sides Nothing is valid. One side without the other is an error
        ' on the missing side.
        If propertyName = "BeginningGroup" Then
            ' If only one endpoint is set, the error goes to the missing side, whichever property
            ' was edited.
            If Me.BeginningGroup Is Nothing AndAlso Me.EndingGroup IsNot Nothing Then
                isValid = False
                AddError(propertyName, "Please provide a starting group for this group range", False)
            ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup Is Nothing Then
                isValid = False
                AddError("EndingGroup", "Please provide an ending group for this group range", False)
            ElseIf Me.BeginningGroup IsNot Nothing AndAlso EndingGroup IsNot Nothing AndAlso Me.BeginningGroup.Number > Me.EndingGroup.Number Then
                isValid = False
                AddError(propertyName, "Please select a starting group that is less than the ending group for this group range", False)
            End If
        ElseIf propertyName = "EndingGroup" Then
            ' This mirrors the BeginningGroup branch, except that an order error is attached to
            ' EndingGroup with its own wording.
            If Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup Is Nothing Then
                isValid = False
                AddError(propertyName, "Please provide an ending group for this group range", False)
            ElseIf Me.BeginningGroup Is Nothing AndAlso Me.EndingGroup IsNot Nothing Then
                isValid = False
                AddError("BeginningGroup", "Please provide a starting group for this group range", False)
            ElseIf Me.BeginningGroup IsNot Nothing AndAlso Me.EndingGroup IsNot Nothing AndAlso Me.BeginningGroup.Number > Me.EndingGroup.Number Then
                isValid = False
                AddError(propertyName, "Please select an ending group that is greater than the starting group for this group range", False)
            End If
        End If

        ' A property name other than the two endpoints runs only the required checks, so with
        ' IsRequired False it returns True.
        Return isValid

    End Function

End Class
