' Stand-in for the .NET Framework's Microsoft.JScript, which Mono does not ship: the ECMAScript
' global functions escape and unescape, and nothing more.
Public Class GlobalObject

    Private Const Unchanged As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789@*_+-./"

    Public Shared Function escape(ByVal str As String) As String
        Dim result As New Text.StringBuilder
        For Each ch As Char In str
            If Unchanged.IndexOf(ch) >= 0 Then
                result.Append(ch)
            ElseIf AscW(ch) < 256 Then
                result.Append("%" & AscW(ch).ToString("X2"))
            Else
                result.Append("%u" & AscW(ch).ToString("X4"))
            End If
        Next
        Return result.ToString
    End Function

    Public Shared Function unescape(ByVal str As String) As String
        Dim result As New Text.StringBuilder
        Dim i As Integer = 0
        Dim code As Integer
        While i < str.Length
            If str(i) = "%"c AndAlso i + 6 <= str.Length AndAlso str(i + 1) = "u"c AndAlso
                    Integer.TryParse(str.Substring(i + 2, 4), Globalization.NumberStyles.AllowHexSpecifier, Nothing, code) Then
                result.Append(ChrW(code))
                i += 6
            ElseIf str(i) = "%"c AndAlso i + 3 <= str.Length AndAlso
                    Integer.TryParse(str.Substring(i + 1, 2), Globalization.NumberStyles.AllowHexSpecifier, Nothing, code) Then
                result.Append(ChrW(code))
                i += 3
            Else
                result.Append(str(i))
                i += 1
            End If
        End While
        Return result.ToString
    End Function

End Class
