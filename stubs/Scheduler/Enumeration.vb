' Stand-in for the host program's API (not the real host): walks a list of the host's once.
Public Class Enumeration(Of T)

    Private ReadOnly items As IReadOnlyList(Of T)
    Private ReadOnly startCount As Integer
    Private index As Integer

    Sub New(ByVal list As IReadOnlyList(Of T))
        items = list
        startCount = list.Count
    End Sub

    Public ReadOnly Property Finished As Boolean
        Get
            Return index >= items.Count
        End Get
    End Property

    Public Function GetNext() As T
        index += 1
        Return items(index - 1)
    End Function

    Public Function CountChanged() As Boolean
        Return items.Count <> startCount
    End Function

End Class

Public Class clsDeviceEnumeration
    Inherits Enumeration(Of Classes.DeviceClass)

    Sub New(ByVal list As IReadOnlyList(Of Classes.DeviceClass))
        MyBase.New(list)
    End Sub
End Class

Public Class clsEventEnumeration
    Inherits Enumeration(Of Classes.EventClass)

    Sub New(ByVal list As IReadOnlyList(Of Classes.EventClass))
        MyBase.New(list)
    End Sub
End Class
