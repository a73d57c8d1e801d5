' Stand-in for the host program's API (not the real host): one event's record.
Namespace Classes

    Public Class EventClass
        Public Name As String = ""
        Public group As String = ""
    End Class

End Namespace
