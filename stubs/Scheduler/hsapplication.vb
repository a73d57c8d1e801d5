' Stand-in for the host program's API (not the real host). It is made on the host's config folder,
' where INI files are read and written for real. Devices, events and users come from host.ini there:
' [Devices] A1=location|location2|name|type|misc|can_dim|values, [Events] name=group and
' [Users] name=password|level. Each device keeps its status, value, string and last change in memory.
Imports IniParser
Imports IniParser.Model

Public Class hsapplication

    Private Const HostIniFile As String = "host.ini"

    Private Class Device
        Inherits Classes.DeviceClass
        Public Status As Integer
        Public Value As Integer
        Public Text As String = ""
        Public LastChange As Date = Date.Now
    End Class

    Private ReadOnly folder As String
    Private ReadOnly started As Date = Date.Now
    Private ReadOnly parser As New FileIniDataParser
    Private ReadOnly encoding As New Text.UTF8Encoding(False)
    Private ReadOnly devices As New List(Of Device)
    Private ReadOnly events As New List(Of Classes.EventClass)
    Private ReadOnly users As KeyDataCollection
    Private loggedInUser As String = ""

    Sub New(ByVal configFolder As String)
        folder = configFolder
        Dim data As IniData = Read(HostIniFile)
        For Each k As KeyData In If(data("Devices"), New KeyDataCollection)
            Dim f() As String = k.Value.Split("|"c)
            devices.Add(New Device With {.hc = k.KeyName.Substring(0, 1), .dc = k.KeyName.Substring(1), .location = f(0), .location2 = f(1),
                .Name = f(2), .dev_type_string = f(3), .misc = CInt(f(4)), .can_dim = CBool(f(5)), .values = f(6), .Status = 3})
        Next
        For Each k As KeyData In If(data("Events"), New KeyDataCollection)
            events.Add(New Classes.EventClass With {.Name = k.KeyName, .group = k.Value})
        Next
        users = If(data("Users"), New KeyDataCollection)
    End Sub

    Private Function FilePath(ByVal file As String) As String
        Return IO.Path.Combine(folder, If(file = "", HostIniFile, file))
    End Function

    Private Function Read(ByVal file As String) As IniData
        If Not IO.File.Exists(FilePath(file)) Then Return New IniData
        Return parser.ReadFile(FilePath(file), encoding)
    End Function

    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal file As String) As String
        Dim data As IniData = Read(file)
        If data.Sections.ContainsSection(section) AndAlso data(section).ContainsKey(key) Then Return data(section)(key)
        Return defaultValue
    End Function

    Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByVal value As String, ByVal file As String)
        Dim data As IniData = Read(file)
        data(section)(key) = value
        parser.WriteFile(FilePath(file), data, encoding)
    End Sub

    Public Function GetDeviceRef(ByVal code As String) As Integer
        Return devices.FindIndex(Function(d) String.Equals(d.hc & d.dc, code, StringComparison.OrdinalIgnoreCase)) + 1
    End Function

    Public Function GetDeviceByRef(ByVal ref As Integer) As Classes.DeviceClass
        Return devices(ref - 1)
    End Function

    ' An unknown device answers as a blank one, and what is done to it is lost.
    Private Function Find(ByVal code As String) As Device
        Dim ref As Integer = GetDeviceRef(code)
        Return If(ref > 0, devices(ref - 1), New Device)
    End Function

    Public Sub ExecX10(ByVal code As String, ByVal command As String, ByVal dimLevel As Integer, ByVal data2 As Integer, ByVal wait As Boolean)
        Dim d As Device = Find(code)
        Select Case command.ToUpper
            Case "ON"
                d.Status = 2
            Case "OFF"
                d.Status = 3
            Case "DIM"
                d.Status = 4
                d.Value = dimLevel
            Case Else
                Return
        End Select
        d.LastChange = Date.Now
    End Sub

    Public Function DeviceStatus(ByVal code As String) As Integer
        Return Find(code).Status
    End Function

    Public Function DeviceValue(ByVal code As String) As Integer
        Return Find(code).Value
    End Function

    Public Function DeviceString(ByVal code As String) As String
        Return Find(code).Text
    End Function

    Public Sub SetDeviceValue(ByVal code As String, ByVal value As Integer)
        Find(code).Value = value
    End Sub

    Public Sub SetDeviceString(ByVal code As String, ByVal text As String, ByVal update As Boolean)
        Find(code).Text = text
    End Sub

    Public Function DeviceTime(ByVal code As String) As Integer
        Return CInt(Math.Floor((Date.Now - Find(code).LastChange).TotalMinutes))
    End Function

    Public Function DeviceLastChange(ByVal code As String) As Date
        Return Find(code).LastChange
    End Function

    Public Function CAPIGetControl(ByVal ref As Integer) As Collection
        Dim controls As New Collection
        For Each command As String In devices(ref - 1).values.Split(","c)
            If command.Trim <> "" Then
                controls.Add(New CAPIControl With {.ControlType = CAPIControl.CAPIControlType.ControlPair, .ControlValue = command.Trim})
            End If
        Next
        Return controls
    End Function

    Public Sub CAPIHandleStatus(ByVal ref As Integer, ByVal command As String, ByVal dimLevel As Integer)
        ExecX10(devices(ref - 1).hc & devices(ref - 1).dc, command, dimLevel, 0, False)
    End Sub

    Public Function GetDeviceEnumerator() As clsDeviceEnumeration
        Return New clsDeviceEnumeration(devices)
    End Function

    Public Function GetEventEnumerator() As clsEventEnumeration
        Return New clsEventEnumeration(events)
    End Function

    Public Function SystemUpTime() As String
        Return (Date.Now - started).ToString("d\.hh\:mm\:ss")
    End Function

    Public Function TriggerEvent(ByVal name As String) As Integer
        Return If(events.Exists(Function(e) String.Equals(e.Name, name, StringComparison.OrdinalIgnoreCase)), 1, 0)
    End Function

    Public Function WEBValidateUser(ByVal name As String, ByVal password As String) As Boolean
        For Each u As KeyData In users
            If String.Equals(u.KeyName, name, StringComparison.OrdinalIgnoreCase) AndAlso u.Value.Split("|"c)(0) = password Then
                loggedInUser = u.KeyName
                Return True
            End If
        Next
        Return False
    End Function

    Public Function WEBLoggedInUser() As String
        Return loggedInUser
    End Function

    Public Function GetUsers() As String
        Return String.Join(",", users.Select(Function(u) u.KeyName & "|" & u.Value.Split("|"c)(1)))
    End Function

End Class
