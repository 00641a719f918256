''' <summary>
''' A per-site setup page: it is opened for a site (Initialize), asked whether it may be left
''' (ConfirmExit: True lets the operator leave, after saving or dropping changes), saved and
''' refreshed, and hands its site selector on to its PageManager.
''' </summary>
Public Interface IAuroraSetupControl

    ReadOnly Property PageManager As AuroraSetupPageManager

    Sub Initialize(ByVal site As Site)

    Function ConfirmExit() As Boolean

    Function Save() As Boolean

    Sub Refresh()

End Interface
