' Wraps HttpUtility to give UTF-8 URL encoding and decoding and HTML entity decoding, plus a regex
' that strips escape backslashes.
Imports System.Web
Imports System.Text.RegularExpressions

Module WebUtils
    Public Function URLEncode(ByVal StringToEncode As String) As String
        Return Web.HttpUtility.UrlEncode(StringToEncode, System.Text.Encoding.UTF8)
    End Function

    Public Function URLDecode(ByVal StringToDecode As String) As String
        Return Web.HttpUtility.UrlDecode(StringToDecode, System.Text.Encoding.UTF8)
    End Function

    Public Function HtmlDecode(ByVal StringToDecode As String) As String
        Return Web.HttpUtility.HtmlDecode(StringToDecode)
    End Function

    Public Function StripSlashes(ByVal InputTxt As String) As String

        Dim Output As String = InputTxt
        Try
            ' Drops a backslash only when it comes before one of the listed characters, keeping
            ' that character through $2; other backslashes stay.
            Output = Regex.Replace(InputTxt, "(\\)([\000\010\011\012\015\032\042\047\057\134\140])", "$2")

        Catch e As Exception
            ' If the regex throws, the message is printed and Output still holds the original
            ' input, which is returned unchanged.
            Console.WriteLine(e.Message)
        End Try
        Return Output
    End Function
End Module
