''' <summary>
''' Holds one license checkout record and builds an lmutil lmremove command line from it.
''' GetLmRemove joins the fields in a fixed order and passes each one through QuoteArg. QuoteArg
''' applies backslash-quote escaping and then caret-escapes shell metacharacters.
''' </summary>
Public Class UserData


    Public UserName As String
    Public Machine As String
    Public Port As String
    Public Handle As String
    Public Feature As String
    Public UserDate As DateTime
    Public Sub New(ByVal u As String, ByVal h As String, ByVal m As String, ByVal p As String, ByVal f As String, ByVal d As DateTime)
        UserName = u
        Machine = m
        Port = p
        Feature = f
        Handle = h
        UserDate = d
    End Sub

    Public Function GetLmRemove() As String

        ' Output is redirected to lmremoveOutput.txt in the current directory. The -c value is
        ' Port@Machine, for example 27000@srv.
        GetLmRemove = "lmutil lmremove -c " & QuoteArg(Port & "@" & Machine) & " -h " & QuoteArg(Feature) & " " & QuoteArg(Machine) & " " & QuoteArg(Port) & " " & QuoteArg(Handle) & " >lmremoveOutput.txt"

    End Function

    Private Shared Function QuoteArg(ByVal value As String) As String
        Dim arg As New System.Text.StringBuilder("""")
        Dim slashes As Integer = 0
        ' A null value is quoted as an empty argument.
        For Each c As Char In If(value, "")
            If c = "\"c Then
                slashes += 1
            Else
                If c = """"c Then
                    ' Pending backslashes are doubled, and one more escapes the quote, so a\"b
                    ' becomes "a\\\"b".
                    arg.Append("\"c, slashes * 2 + 1)
                Else
                    arg.Append("\"c, slashes)
                End If
                slashes = 0
                arg.Append(c)
            End If
        Next
        ' Trailing backslashes are doubled so that the closing quote stays unescaped.
        arg.Append("\"c, slashes * 2)
        arg.Append(""""c)
        Dim escaped As New System.Text.StringBuilder()
        For Each c As Char In arg.ToString()
            If "^&|<>()%!""".IndexOf(c) >= 0 Then escaped.Append("^"c)
            escaped.Append(c)
        Next
        Return escaped.ToString()
    End Function


End Class
