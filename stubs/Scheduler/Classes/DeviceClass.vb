' Stand-in for the host program's API (not the real host): one device's record.
Namespace Classes

    Public Class DeviceClass
        Public hc As String = ""
        Public dc As String = ""
        Public location As String = ""
        Public location2 As String = ""
        Public Name As String = ""
        Public dev_type_string As String = ""
        Public misc As Integer
        Public can_dim As Boolean
        Public values As String = ""
    End Class

End Namespace
