Namespace My

    ''' <summary>
    ''' The My members a WPF project has (MyType Custom): My.Computer.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        Private ReadOnly _computer As New Global.Microsoft.VisualBasic.Devices.Computer

        ''' <summary>Returns the Computer object (audio, file system, registry ...).</summary>
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return _computer
            End Get
        End Property

    End Module

End Namespace
