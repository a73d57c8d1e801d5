' Stand-in for the host program's API (not the real host): a control that a device offers.
Public Class CAPIControl

    Public Enum CAPIControlType
        ControlPair
    End Enum

    Public ControlType As CAPIControlType
    Public ControlValue As String

End Class
