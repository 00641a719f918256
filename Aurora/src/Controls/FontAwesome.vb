Namespace Controls

    ''' <summary>The icon-font characters the status tiles show (shown in a FontAwesome font style).</summary>
    Public NotInheritable Class FontAwesome

        Public Const ClockO As String = ChrW(&HF017)
        Public Const Undo As String = ChrW(&HF0E2)
        Public Const UnlockAlt As String = ChrW(&HF13E)

        Private Sub New()
        End Sub

    End Class

End Namespace
