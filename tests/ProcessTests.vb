Imports System.IO
Imports Xunit

' Drives the library as the host does: the host's API on a config folder written here, then Process.
Public Class ProcessTests

    ''' <summary>
    ''' A fresh random folder under the temp path for each test instance; xUnit builds a new
    ''' instance for every test, so no test sees another's INI files or device state.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' Kept so tests can set and read the host's state directly, beside what Process answers.
    ''' </summary>
    Private ReadOnly hs As Scheduler.hsapplication
    Private ReadOnly server As Global.tenHsServerClass.tenHsServerClass

    Sub New()
        Directory.CreateDirectory(folder)
        ' Device lines use the stub's layout
        ' code=location|location2|name|type|misc|can_dim|values. A2's values field is empty, so it
        ' offers no controls. A user's level is the part after the bar: admin 2, user 12, guest 1,
        ' other 4.
        File.WriteAllText(Path.Combine(folder, "host.ini"), "[Devices]
A1=Kitchen|Ground floor|Light|Lamp Module|0|True|On,Off,Dim
A2=Hall|Ground floor|Bell|Appliance Module|0|False|
B1=Bedroom|First floor|Heater|Appliance Module|0|False|On,Off
[Events]
Morning=Lights
Away=Security
[Users]
admin=secret|2
user=pw|12
guest=pw|1
other=pw|4")
        ' The stub reads host.ini only here, so the file must exist before this line; every device
        ' starts at status 3, off.
        hs = New Scheduler.hsapplication(folder)
        server = New Global.tenHsServerClass.tenHsServerClass(hs)
    End Sub

    ''' <summary>
    ''' Fills Process's positional arguments in the order f, d, a, nd, s, n, u, p, rc. The nd, u and
    ''' p arguments stay empty, so this helper suits only requests that need no login.
    ''' </summary>
    Private Function Ask(ByVal f As String, Optional ByVal d As String = "", Optional ByVal a As String = "", Optional ByVal s As String = "",
                         Optional ByVal n As String = "", Optional ByVal rc As String = "") As String
        Return server.Process(f, d, a, "", s, n, "", "", rc)
    End Function

    <Fact>
    Sub SecurityGate_WritesAMissingModeAsFullAccess()
        ' No tenHsServer.ini exists yet, so the gate finds no Mode; B1 was never switched, so it
        ' answers the stub's initial 3.
        Assert.Equal("B1:3;", Ask("DeviceStatus", "B1"))
        ' The first request is expected to write the missing Mode back as FullAccess.
        Assert.Equal("FullAccess", hs.GetINISetting("Security", "Mode", "", "tenHsServer.ini"))
    End Sub

    <Theory>
    <InlineData("Guest", "guest", "pw", "")>
    <InlineData("Guest", "other", "pw", "Security Error.  Mode=Guest  Userid=other  whose security level is=??")>
    <InlineData("Normal", "user", "pw", "")>
    <InlineData("Normal", "guest", "pw", "Security Error.  Mode=Normal  Userid=guest  whose security level is=Guest")>
    <InlineData("Admin", "ADMIN", "secret", "")>
    <InlineData("Admin", "user", "pw", "Security Error.  Mode=Admin  Userid=user  whose security level is=Normal")>
    <InlineData("Admin", "admin", "", "Missing Userid or Password")>
    <InlineData("Admin", "admin", "wrong", "HS rejected    Userid:admin    Password:wrong")>
    Sub SecurityGate_ChecksTheUserAgainstTheMode(ByVal mode As String, ByVal user As String, ByVal password As String, ByVal refusal As String)
        ' Written before Process, so the gate reads this mode on the same request.
        hs.SaveINISetting("Security", "Mode", mode, "tenHsServer.ini")
        ' An empty refusal means the user passes and gets B1's status; the stub matches names
        ' case-insensitively, so ADMIN passes. The rows name level 1 Guest, 12 Normal and 2 Admin,
        ' and show level 4 as ??. An empty password is refused before validation, and a wrong one
        ' echoes both values.
        Assert.Equal(If(refusal = "", "B1:3;", refusal), server.Process("DeviceStatus", "B1", "", "", "", "", user, password, ""))
    End Sub

    <Fact>
    Sub SecurityGate_RefusesAnInvalidModeAndWritesTheDocumentation()
        ' Open is not a mode the gate accepts, so it refuses every function, even Check.
        hs.SaveINISetting("Security", "Mode", "Open", "tenHsServer.ini")
        Assert.Equal("Invalid Mode parameter within [Security] section within tenHsServer.ini file: Open", Ask("Check"))
        ' Reads Line01 to Line07 of [Documentation] back from the server's INI file; each must be
        ' non-empty, and the last names Admin mode.
        Dim lines = Enumerable.Range(1, 7).Select(Function(i) hs.GetINISetting("Documentation", "Line0" & i, "", "tenHsServer.ini"))
        Assert.DoesNotContain("", lines)
        Assert.Equal(".    Mode=Admin", lines.Last)
    End Sub

    <Fact>
    Sub ExecX10_SendsTheCommandAndAnswersTheStatus()
        ' Dim makes the stub set status 4 and value 40; the answer is the status read back after
        ' the command.
        Assert.Equal("DeviceStatus=4", Ask("ExecX10", "A1", "Dim", "40"))
        Assert.Equal(40, hs.DeviceValue("A1"))
    End Sub

    <Fact>
    Sub DeviceStatus_AnswersEachDevice()
        ' On sets status 2 in the stub; the dot-joined codes answer A1 at 2 and B1 still at 3.
        hs.ExecX10("A1", "On", 0, 0, False)
        Assert.Equal("A1:2;B1:3;", Ask("DeviceStatus", "A1.B1"))
    End Sub

    <Fact>
    Sub ToggleDevice_SwitchesOnDevicesOffAndOthersOn()
        ' Dim leaves A1 at status 4, not 2, yet it is expected to toggle off, so any status other
        ' than 3 counts as on; B1 at 3 goes on to 2.
        hs.ExecX10("A1", "Dim", 30, 0, False)
        Assert.Equal("A1:3;B1:2;", Ask("ToggleDevice", "A1.B1"))
        ' Reading again shows the toggle changed the stub's state, not only the answer.
        Assert.Equal("A1:3;B1:2;", Ask("DeviceStatus", "A1.B1"))
    End Sub

    <Fact>
    Sub DeviceString_AnswersEachStringUrlEncoded()
        hs.SetDeviceString("A1", "a b&c", True)
        ' Expected in form URL encoding: a space becomes + and & becomes %26; B1's unset string
        ' gives an empty field.
        Assert.Equal("A1:a+b%26c;B1:;", Ask("DeviceString", "A1.B1"))
    End Sub

    <Fact>
    Sub DeviceValue_AnswersEachValue()
        hs.SetDeviceValue("B1", 7)
        ' A1 was never set, so it answers the stub's default 0.
        Assert.Equal("A1:0;B1:7;", Ask("DeviceValue", "A1.B1"))
    End Sub

    <Fact>
    Sub GetDevice_AnswersTheRecordOrNotFound()
        ' A1 answers code, location, name, type, misc, location2, can_dim, status 3 and value 0,
        ' then fields that are empty or 0 for a fresh device, and last its change time with colons
        ' turned to dots so they can't split fields. Z9 gives Device Not Found, then blank fields.
        Assert.Equal("A1:Kitchen:Light:Lamp Module:0:Ground floor:True:3:0::0::" & hs.DeviceLastChange("A1").ToString.Replace(":", ".") &
                     ";Z9:Device Not Found: : : : : : : : : : : ;", Ask("GetDevice", "A1.Z9"))
    End Sub

    <Fact>
    Sub DeviceOn_UsesTheOnControl()
        ' A1 lists On in host.ini and switches to 2; A2 lists no controls and is refused; Z9 is
        ' not in host.ini.
        Assert.Equal("A1:2;A2:Device does not support ON command;Z9:Device Not Found;", Ask("DeviceOn", "A1.A2.Z9"))
    End Sub

    <Fact>
    Sub DeviceOff_UsesTheOffControl()
        hs.ExecX10("A1", "On", 0, 0, False)
        ' A1 is switched on first so the Off control has a visible effect, back to 3.
        Assert.Equal("A1:3;A2:Device does not support OFF command;Z9:Device Not Found;", Ask("DeviceOff", "A1.A2.Z9"))
    End Sub

    <Fact>
    Sub GetDevices_AnswersEveryDevice()
        ' Each device gives code, type, location, name and location2, in host.ini order, which is
        ' the order the stub's enumerator walks.
        Assert.Equal("A1:Lamp Module:Kitchen:Light:Ground floor;A2:Appliance Module:Hall:Bell:Ground floor;B1:Appliance Module:Bedroom:Heater:First floor;",
                     Ask("GetDevices"))
    End Sub

    <Fact>
    Sub GetValues_AnswersTheValuesOrNotFound()
        ' The values field comes back as written in host.ini, commas kept.
        Assert.Equal("A1:On,Off,Dim;Z9:Device Not Found;", Ask("GetValues", "A1.Z9"))
    End Sub

    <Fact>
    Sub GetEvents_AnswersAllEventsOrThoseOfAGroup()
        Assert.Equal("Morning;Away;", Ask("GetEvents"))
        ' The group filter matches Lights although it is given in lowercase.
        Assert.Equal("Morning;", Ask("GetEvents", "lights"))
    End Sub

    <Fact>
    Sub SetIniAndGetIni_WriteAndReadAnIniFileOfTheConfigFolder()
        ' Ask maps these to d=key, a=value, s=section and n=file; a single space answers a
        ' successful write.
        Assert.Equal(" ", Ask("SetIni", "Key", "Value", "Test", "my.ini"))
        ' The stub reads the file from disk on each call, so this shows the write reached the
        ' folder.
        Assert.Equal("Value", Ask("GetIni", "Key", s:="Test", n:="my.ini"))
    End Sub

    <Fact>
    Sub SetIni_LetsOnlyAnAdminWriteTheServersOwnIniFile()
        ' Guest mode lets guest through the gate, yet writing the server's own INI file needs
        ' Admin, as the refusal's Mode=Admin shows.
        hs.SaveINISetting("Security", "Mode", "Guest", "tenHsServer.ini")
        Assert.Equal("Security Error.  Mode=Admin  Userid=guest  whose security level is=Guest",
                     server.Process("SetIni", "Mode", "FullAccess", "", "Security", "tenHsServer.ini", "guest", "pw", ""))
        ' The refused write must leave the mode unchanged.
        Assert.Equal("Guest", hs.GetINISetting("Security", "Mode", "", "tenHsServer.ini"))
        ' admin holds level 2, so it may change the mode.
        Assert.Equal(" ", server.Process("SetIni", "Mode", "Normal", "", "Security", "tenHsServer.ini", "admin", "secret", ""))
        Assert.Equal("Normal", hs.GetINISetting("Security", "Mode", "", "tenHsServer.ini"))
    End Sub

    <Theory>
    <InlineData("SetIni", "../my.ini")>
    <InlineData("GetIni", "..")>
    Sub SetIniAndGetIni_RefuseANameThatIsNotAPlainFileName(ByVal f As String, ByVal name As String)
        ' A relative path and a bare .. are both refused with the name echoed, for reads as well
        ' as writes.
        Assert.Equal("Invalid INI file name: " & name, Ask(f, "Key", "Value", "Test", name))
        ' Nothing may be written one level above the folder.
        Assert.False(File.Exists(Path.Combine(folder, "../my.ini")))
    End Sub

    <Fact>
    Sub UpTime_AnswersTheHostsUpTime()
        ' The stub formats uptime as d.hh:mm:ss from its own creation, so a new host shows zero
        ' days, hours and minutes.
        Assert.Matches("^0\.00:00:\d\d$", Ask("UpTime"))
    End Sub

    <Fact>
    Sub RunEvent_AnswersWhetherTheEventRan()
        Assert.Equal("1", Ask("RunEvent", "Morning"))
        ' The stub answers 1 only for an event named in host.ini.
        Assert.Equal("0", Ask("RunEvent", "Evening"))
    End Sub

    <Fact>
    Sub SetDeviceValue_SetsAndAnswersTheValue()
        ' The answer echoes the value that was set.
        Assert.Equal("17", Ask("SetDeviceValue", "B1", "17"))
        Assert.Equal(17, hs.DeviceValue("B1"))
    End Sub

    <Fact>
    Sub SetDeviceString_UnescapesTextThatGetDeviceEscapesAgain()
        ' %XX takes two hex digits and %uXXXX four, so the escaped text is unescaped before it is
        ' stored and answered.
        Assert.Equal("café €", Ask("SetDeviceString", "A1", "caf%E9%20%u20AC"))
        ' GetDevice escapes the string again with the stub's escape: é becomes %E9, a space %20
        ' and a character above 255 %uXXXX, which gives back the input.
        Assert.Contains(":caf%E9%20%u20AC:", Ask("GetDevice", "A1"))
    End Sub

    <Fact>
    Sub Check_AnswersOK()
        ' Function names match in any case, as check is lowercase here.
        Assert.Equal("tenHsServer OK.  Don't forget you always need the t= parameter.", Ask("check"))
    End Sub

    <Fact>
    Sub LoggedInUser_AnswersTheLastValidatedUser()
        ' The stub keeps the last user it validated, and that name is the answer.
        hs.WEBValidateUser("guest", "pw")
        Assert.Equal("guest", Ask("LoggedInUser"))
    End Sub

    <Fact>
    Sub ValidateUser_ChecksNameAndPassword()
        Assert.Equal("False", Ask("ValidateUser", "admin", "wrong"))
        ' Answers are Boolean text, True or False.
        Assert.Equal("True", Ask("ValidateUser", "admin", "secret"))
    End Sub

    <Fact>
    Sub GetUsers_AnswersEachUsersLevel()
        ' Each user's level is the part after the bar in [Users], in file order.
        Assert.Equal("admin:2;user:12;guest:1;other:4;", Ask("GetUsers"))
    End Sub

    <Fact>
    Sub UnknownFunction_IsNamedInTheAnswer()
        ' The unknown name is echoed after a fixed prefix.
        Assert.Equal("f=   unknown function: Bogus", Ask("Bogus"))
    End Sub

    <Fact>
    Sub ReturnCodeN_EmptiesTheAnswer()
        ' rc=n blanks the answer, even for Check, which otherwise answers its OK text.
        Assert.Equal("", Ask("Check", rc:="n"))
    End Sub

End Class
