Imports System.Web

Public Class tenHsServerClass

    ''' <summary>
    ''' Host application object handed in by the constructor; every method in the class reads and
    ''' changes devices, events, INI settings and users only through it.
    ''' </summary>
    Dim hs As Scheduler.hsapplication

    Sub New(ByVal Homeseer As Scheduler.hsapplication)
        hs = Homeseer
    End Sub
    ''' <summary>
    ''' Runs one request picked by reqFunction, compared case-insensitively, and returns the reply
    ''' text. Most functions take several device codes in reqDeviceCode separated by periods, and
    ''' reply with one "code:data;" record per code. The security mode is checked before any
    ''' function runs. If reqRC is "N", the function still runs but the reply is blanked.
    ''' </summary>
    Function Process(ByVal reqFunction As String, ByVal reqDeviceCode As String, ByVal reqDeviceAction As String, ByVal reqNotDevelopment As String, ByVal reqSection As String, ByVal reqName As String, ByVal reqUserid As String, ByVal reqPassword As String, ByVal reqRC As String) As String

        Dim ans As String = ""

        Dim x10Changed As Boolean = False
        Dim c As New Scheduler.CAPIControl
        Dim CAPIControls As Collection

        Dim DCA As String = ""
        Dim DCAs() As String
        Dim IniFileName As String = "tenHsServer.ini"
        ' A missing or empty Mode key is written back as FullAccess and used for this request, so
        ' a new INI file starts with no access checks.
        Dim Security As String = hs.GetINISetting("Security", "Mode", "", IniFileName)
        If Security = "" Then
            hs.SaveINISetting("Security", "Mode", "FullAccess", IniFileName)
            Security = "FullAccess"
        End If

        ' FullAccess skips authentication. Guest, Normal and Admin pass the mode itself as the
        ' needed level, and any non-empty text from CheckAccessLevel is an error that ends the
        ' request before reqFunction is looked at.
        Select Case Security
            Case "FullAccess"
                ' do nothing
            Case "Guest", "Normal", "Admin"
                ans = CheckAccessLevel(Security, reqUserid, reqPassword)
                If ans <> "" Then
                    Return ans
                End If
            ' An unrecognised mode writes help lines into a Documentation section of the INI file
            ' and rejects the request, so no function runs until Mode is corrected.
            Case Else
                hs.SaveINISetting("Documentation", "Line01", ". You must have a [Security] section", IniFileName)
                hs.SaveINISetting("Documentation", "Line02", ". Within [Security] should be a key: Mode=", IniFileName)
                hs.SaveINISetting("Documentation", "Line03", ". Valid Mode Parameters are:", IniFileName)
                hs.SaveINISetting("Documentation", "Line04", ".    Mode=FullAccess", IniFileName)
                hs.SaveINISetting("Documentation", "Line05", ".    Mode=Guest", IniFileName)
                hs.SaveINISetting("Documentation", "Line06", ".    Mode=Normal", IniFileName)
                hs.SaveINISetting("Documentation", "Line07", ".    Mode=Admin", IniFileName)
                Return "Invalid Mode parameter within [Security] section within tenHsServer.ini file: " & Security
        End Select

        Select Case reqFunction.ToUpper
            Case "EXECX10"
                Dim section As Long
                Dim name As Long
                ' Section and name are optional numbers; text that CLng cannot convert, such as
                ' "abc", falls back to 0 instead of failing the request.
                Try
                    section = CLng(reqSection)
                Catch ex As Exception
                    section = 0
                End Try
                Try
                    name = CLng(reqName)
                Catch ex As Exception
                    name = 0
                End Try
                hs.ExecX10(reqDeviceCode, reqDeviceAction, section, name, False)
                ' output current device status
                ans = "DeviceStatus=" & hs.DeviceStatus(reqDeviceCode)
            Case "DEVICESTATUS"
                ' For example, "A1.B2" splits into A1 and B2 and yields
                ' "A1:<status>;B2:<status>;", with each status formatted as a whole number.
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    Dim status As Integer = hs.DeviceStatus(DCA)
                    ans &= DCA & ":" & Format(status, "0") & ";"
                Next
            Case "TOGGLEDEVICE"
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    Dim s As String = "?"
                    ' Statuses 2, 4 and 5 count as on and get an Off command, and any other status
                    ' gets On. The reported value is the status expected after the command, not a
                    ' fresh reading. For example, a device at status 3 is sent On and reported as
                    ' "A1:2;".
                    Select Case hs.DeviceStatus(DCA)
                        Case 2, 4, 5
                            hs.ExecX10(DCA, "Off", 0, 0, False)
                            s = "3"
                        Case Else
                            hs.ExecX10(DCA, "On", 0, 0, False)
                            s = "2"
                    End Select
                    ans &= DCA & ":" & s & ";"
                Next
            Case "DEVICESTRING"
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    ' The device string is URL-encoded so that colons or semicolons inside it
                    ' cannot break the record separators.
                    ans &= DCA & ":" & HttpUtility.UrlEncode(hs.DeviceString(DCA)) & ";"
                Next
            Case "DEVICEVALUE"
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    Dim status As Integer = hs.DeviceValue(DCA)
                    ans &= DCA & ":" & Format(status, "0") & ";"
                Next
            Case "GETDEVICE"
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    ' A reference above zero means the code names a known device; anything else
                    ' gets a placeholder record with the same number of fields.
                    Dim DevRef As Integer = hs.GetDeviceRef(DCA)
                    If DevRef > 0 Then
                        Dim dc As Scheduler.Classes.DeviceClass
                        dc = hs.GetDeviceByRef(DevRef)
                        ' Fields in order: code, location, name, type string, misc, location2,
                        ' can_dim, status, value, escaped device string, device time, an empty
                        ' field, and last change.
                        ans &= DCA & ":" & dc.location & ":" & dc.Name & ":" & dc.dev_type_string & ":" & Format(dc.misc, "0") & ":"
                        ans &= dc.location2 & ":" & dc.can_dim.ToString & ":" & hs.DeviceStatus(DCA) & ":" & hs.DeviceValue(DCA) & ":"
                        Dim str As String = hs.DeviceString(DCA)
                        ' A missing device string becomes empty before escaping, so the field is
                        ' always present.
                        If str Is Nothing Then str = ""
                        ans &= Microsoft.JScript.GlobalObject.escape(str)
                        ans &= ":" & hs.DeviceTime(DCA).ToString & ":"
                        ' This line starts with a colon while the previous one ends with one,
                        ' which leaves an empty field. Colons in the last-change text become
                        ' periods so they are not read as separators.
                        ans &= ":" & hs.DeviceLastChange(DCA).ToString.Replace(":", ".") & ";"
                    Else
                        ans &= DCA & ":Device Not Found: : : : : : : : : : : ;"
                    End If
                Next
            Case "DEVICEON"
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    Dim DevRef As Integer = hs.GetDeviceRef(DCA)
                    ans &= DCA & ":"
                    If DevRef > 0 Then
                        ' Finds the first ControlPair whose value reads "ON" in any case. The
                        ' Collection is 1-based. After Exit For, c still holds the matched
                        ' control, and the status call below relies on that. x10Changed is reset
                        ' for each device so an earlier match cannot carry over.
                        CAPIControls = hs.CAPIGetControl(DevRef)
                        x10Changed = False
                        For i As Integer = 1 To CAPIControls.Count
                            c = CAPIControls.Item(i)
                            If c.ControlType = Scheduler.CAPIControl.CAPIControlType.ControlPair Then
                                If c.ControlValue.ToString.ToUpper = "ON" Then
                                    x10Changed = True
                                    Exit For
                                End If
                            End If
                        Next
                        If x10Changed Then
                            ' Sends the matched control's value and then reads the status back, so
                            ' the reply shows the device's state after the command.
                            hs.CAPIHandleStatus(DevRef, c.ControlValue, 0)
                            ans &= hs.DeviceStatus(DCA) & ";"
                        Else
                            ans &= "Device does not support ON command;"
                        End If
                    Else
                        ans &= "Device Not Found;"
                    End If
                Next
            Case "DEVICEOFF"
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    Dim DevRef As Integer = hs.GetDeviceRef(DCA)
                    ans &= DCA & ":"
                    If DevRef > 0 Then
                        ' Same search as DEVICEON, but it matches a control whose value reads
                        ' "OFF".
                        CAPIControls = hs.CAPIGetControl(DevRef)
                        x10Changed = False
                        For i As Integer = 1 To CAPIControls.Count
                            c = CAPIControls.Item(i)
                            If c.ControlType = Scheduler.CAPIControl.CAPIControlType.ControlPair Then
                                If c.ControlValue.ToString.ToUpper = "OFF" Then
                                    x10Changed = True
                                    Exit For
                                End If
                            End If
                        Next
                        If x10Changed Then
                            hs.CAPIHandleStatus(DevRef, c.ControlValue, 0)
                            ans &= hs.DeviceStatus(DCA) & ";"
                        Else
                            ans &= "Device does not support OFF command;"
                        End If
                    Else
                        ans &= "Device Not Found;"
                    End If
                Next
            Case "GETDEVICES"
                ' Builds one "housecode+devicecode:type:location:name:location2;" record per
                ' device. If the count changes during a pass, the inner loop stops. The outer loop
                ' runs again while CountChanged is true, clearing DCA each time, so only the last
                ' pass's text is returned.
                Dim DevEnum As Scheduler.clsDeviceEnumeration = hs.GetDeviceEnumerator
                Dim dv As Scheduler.Classes.DeviceClass
                Do
                    DCA = ""
                    While Not DevEnum.Finished
                        If DevEnum.CountChanged() = True Then Exit While
                        dv = DevEnum.GetNext
                        DCA &= dv.hc.Trim & dv.dc.Trim & ":"
                        DCA &= dv.dev_type_string & ":"
                        DCA &= dv.location & ":"
                        DCA &= dv.Name & ":"
                        DCA &= dv.location2 & ";"
                    End While
                Loop While DevEnum.CountChanged
                ans = DCA
            Case "GETVALUES"
                DCAs = reqDeviceCode.Split(".")
                ans = ""
                For Each DCA In DCAs
                    Dim DevRef As Integer = hs.GetDeviceRef(DCA)
                    If DevRef > 0 Then
                        Dim dc As Scheduler.Classes.DeviceClass
                        dc = hs.GetDeviceByRef(DevRef)
                        ' Returns the device's values field unchanged after the code.
                        ans &= DCA & ":" & dc.values & ";"
                    Else
                        ans &= DCA & ":Device Not Found;"
                    End If
                Next
            Case "GETEVENTS"
                Dim EventEnum As Scheduler.clsEventEnumeration = hs.GetEventEnumerator
                Dim ev As Scheduler.Classes.EventClass
                Do
                    DCA = ""
                    While Not EventEnum.Finished
                        If EventEnum.CountChanged() = True Then Exit While
                        ev = EventEnum.GetNext
                        ' An empty reqDeviceCode lists every event. Otherwise only events whose
                        ' group equals it, ignoring case, are listed by name.
                        If reqDeviceCode.Length < 1 Or ev.group.ToUpper = reqDeviceCode.ToUpper Then
                            DCA &= ev.Name + ";"
                        End If
                    End While
                Loop While EventEnum.CountChanged
                ans = DCA
            Case "GETINI"
                ' reqName is the INI file, reqSection the section and reqDeviceCode the key. An
                ' empty name passes the check and is handed on as it is.
                If Not IsPlainFileName(reqName) Then
                    ans = "Invalid INI file name: " & reqName
                Else
                    ans = hs.GetINISetting(reqSection, reqDeviceCode, "", reqName)
                End If
            Case "SETINI"
                If Not IsPlainFileName(reqName) Then
                    ans = "Invalid INI file name: " & reqName
                Else
                    ' Writing to this server's own INI file needs Admin unless the mode is
                    ' FullAccess. Trailing spaces and dots are trimmed and case is ignored, so
                    ' "TENHSSERVER.INI. " still matches. In FullAccess the write goes ahead with
                    ' no extra check.
                    If Security <> "FullAccess" AndAlso String.Equals(reqName.TrimEnd(" "c, "."c), IniFileName, StringComparison.OrdinalIgnoreCase) Then
                        ans = CheckAccessLevel("Admin", reqUserid, reqPassword)
                    End If
                    ' ans is still empty here unless the Admin check failed, because the mode
                    ' check above left it empty.
                    If ans = "" Then
                        hs.SaveINISetting(reqSection, reqDeviceCode, reqDeviceAction, reqName)
                        ' A single space reports success.
                        ans = " "
                    End If
                End If
            Case "UPTIME"
                ans = hs.SystemUpTime
            Case "RUNEVENT"
                ans = hs.TriggerEvent(reqDeviceCode).ToString
            Case "SETDEVICEVALUE"
                ' reqDeviceAction must be numeric text, since CInt has no fallback here as the
                ' EXECX10 parsing has. The reply reads the value back.
                hs.SetDeviceValue(reqDeviceCode, CInt(reqDeviceAction))
                ans = hs.DeviceValue(reqDeviceCode)
            Case "SETDEVICESTRING"
                ' Unescapes the text, which mirrors the escape used for device strings in
                ' GETDEVICE.
                hs.SetDeviceString(reqDeviceCode, Microsoft.JScript.GlobalObject.unescape(reqDeviceAction), True)
                ans = hs.DeviceString(reqDeviceCode)
            Case "CHECK"
                ans = "tenHsServer OK.  Don't forget you always need the t= parameter."
            Case "LOGGEDINUSER"
                ans = hs.WEBLoggedInUser
            Case "VALIDATEUSER"
                ans = hs.WEBValidateUser(reqDeviceCode, reqDeviceAction)
            Case "GETUSERS"
                ans = ""
                Dim UsersArray() As String
                Dim OneUserArray() As String
                ' The user list is "name|level" entries separated by commas, and each entry is
                ' returned as "name:level;".
                UsersArray = hs.GetUsers().Split(",")
                For Each us As String In UsersArray
                    OneUserArray = us.Split("|")
                    ans &= OneUserArray(0) & ":" & OneUserArray(1) & ";"
                Next
            Case Else
                ans = "f=   unknown function: " & reqFunction
        End Select


        ' The request has already been carried out; only its reply is suppressed.
        If reqRC.ToUpper = "N" Then
            ans = ""
        End If
        Return ans

    End Function

    ''' <summary>
    ''' Returns an empty string when Userid and Password are accepted and the user's level meets
    ''' NeededLevel; otherwise it returns an error message. Credentials are checked first, and a
    ''' failure reports whether either value was blank or both were rejected.
    ''' </summary>
    Friend Function CheckAccessLevel(ByVal NeededLevel As String, ByVal Userid As String, ByVal Password As String) As String

        If Not hs.WEBValidateUser(Userid, Password) Then
            If Userid = "" Or Password = "" Then
                Return "Missing Userid or Password"
            Else
                Return "HS rejected    Userid:" & Userid & "    Password:" & Password
            End If
        End If

        Dim UsersArray() As String
        Dim OneUserArray() As String
        Dim Line As String
        Dim UserLevel As Integer = 0

        ' Entry names are trimmed and compared to Userid ignoring case, and the last matching
        ' entry sets the level. A user with no entry keeps level 0 and fails every mode.
        UsersArray = hs.GetUsers().Split(",")
        For Each Line In UsersArray
            OneUserArray = Line.Split("|")
            If OneUserArray(0).ToUpper.Trim = Userid.ToUpper Then
                UserLevel = CInt(OneUserArray(1))
            End If
        Next
        ' Masking with 11 keeps only the bits worth 1, 2 and 8. For example, 6 becomes 2 and
        ' passes Admin, while 10 stays 10, matches no case below, and fails every mode.
        UserLevel = UserLevel And 11

        ' Admin accepts only 2, Normal accepts 2 or 8, and Guest accepts 1, 2 or 8. A NeededLevel
        ' outside these three reaches the final Return and is granted.
        Select Case NeededLevel.ToUpper
            Case "GUEST"
                Select Case UserLevel
                    Case 1, 2, 8
                        Return ""
                    Case Else
                        Return "Security Error.  Mode=" & NeededLevel & "  Userid=" & Userid & "  whose security level is=" & UserLevelName(UserLevel)
                End Select
            Case "NORMAL"
                Select Case UserLevel
                    Case 2, 8
                        Return ""
                    Case Else
                        Return "Security Error.  Mode=" & NeededLevel & "  Userid=" & Userid & "  whose security level is=" & UserLevelName(UserLevel)
                End Select
            Case "ADMIN"
                Select Case UserLevel
                    Case 2
                        Return ""
                    Case Else
                        Return "Security Error.  Mode=" & NeededLevel & "  Userid=" & Userid & "  whose security level is=" & UserLevelName(UserLevel)
                End Select
        End Select

        Return ""

    End Function
    ''' <summary>
    ''' Accepts a bare file name. Nothing or empty counts as plain, "." and ".." are refused, and
    ''' any character in the platform's invalid file name set is refused. For example, "..\x.ini"
    ''' fails because of the backslash.
    ''' </summary>
    Private Function IsPlainFileName(ByVal name As String) As Boolean
        If name Is Nothing OrElse name = "" Then Return True
        If name.Trim = "." OrElse name.Trim = ".." Then Return False
        Return name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0
    End Function
    ''' <summary>
    ''' Gives a name to the masked level for error messages. For example, 10 and 0 both show as
    ''' "??".
    ''' </summary>
    Friend Function UserLevelName(ByVal UserLevel As Integer) As String
        Select Case UserLevel
            Case 1
                Return "Guest"
            Case 2
                Return "Admin"
            Case 8
                Return "Normal"
            Case Else
                Return "??"
        End Select

    End Function


End Class
