' The host's part: makes the host's API on the config folder given as the argument and the library
' with it, then answers each line of standard input, a web request's query string, on a line of its own.
Imports System.Web

Module Program

    Sub Main(ByVal args() As String)
        Dim server As New tenHsServerClass.tenHsServerClass(New Scheduler.hsapplication(args(0)))
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim q As Specialized.NameValueCollection = HttpUtility.ParseQueryString(line)
            Console.WriteLine(server.Process(If(q("f"), ""), If(q("d"), ""), If(q("a"), ""), If(q("nd"), ""),
                If(q("s"), ""), If(q("n"), ""), If(q("u"), ""), If(q("p"), ""), If(q("rc"), "")))
            line = Console.ReadLine()
        End While
    End Sub

End Module
