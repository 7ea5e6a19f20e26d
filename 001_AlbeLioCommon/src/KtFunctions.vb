' Shared string and path helpers: a "%s" placeholder formatter, case-insensitive regex wrappers, a
' grow-by-one array append, escaping for JavaScript strings and HTML attributes, and helpers that
' make paths absolute and end folder paths with a separator. Every regex helper builds a new Regex
' with IgnoreCase, so the patterns in PregQuote and ReplaceSpecialChars match letters of either
' case.
Option Strict Off
Option Explicit On 

Imports System.IO
Imports System.Text.RegularExpressions

Public Class KtFunctions

    ''' <summary>
    ''' Replaces each "%s" in turn with the next parameter. For "%s of %s" and {"1","2"}, the first
    ''' pass emits "1" and leaves " of %s", and the second emits " of 2", giving "1 of 2". Text
    ''' after the last consumed placeholder is appended unchanged, so surplus placeholders stay
    ''' literal and surplus parameters are dropped.
    ''' </summary>
    Public Shared Function Sprintf(ByVal source As String, ByVal params() As String) As String
        If params Is Nothing Then
            Return source
        End If

        Sprintf = ""
        Dim rest As String = source
        Dim index As Integer = -1
        Dim current As String

        Dim i As Integer
        For i = 0 To params.Length - 1
            index = rest.IndexOf("%s")
            If index > -1 Then
                ' The slice ends just after the first "%s" in rest, so Replace touches only that
                ' placeholder. Rest then restarts after it, so a "%s" inside a parameter value is
                ' never substituted again.
                current = rest.Substring(0, index + 2)
                current = current.Replace("%s", params(i))
                Sprintf = Sprintf & current
                rest = rest.Substring(index + 2)
            End If
        Next

        Sprintf = Sprintf & rest
    End Function

    Public Shared Function PregMatch(ByVal pattern As String, ByVal input As String) As MatchCollection
        Dim regexp As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Return regexp.Matches(input)
    End Function

    Public Shared Function PregTest(ByVal pattern As String, ByVal input As String) As Boolean
        Dim regexp As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Return regexp.IsMatch(input)
    End Function

    Public Shared Function PregReplace(ByVal pattern As String, ByVal replacement As String, ByVal input As String) As String
        Dim regexp As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
        Return regexp.Replace(input, replacement)
    End Function

    Public Shared Function PregQuote(ByVal input As String) As String
        ' Prefixes each regex metacharacter with a backslash. In the replacement "\" is literal
        ' and "$1" is the matched character, so "a.b" becomes "a\.b".
        Return PregReplace("([\.\\\+\*\?\[\^\]\$\(\)\{\}\=\!\<\>\|\:])", "\$1", input)
    End Function

    ''' <summary>
    ''' The array is ByRef, so the caller's variable grows as well as being returned. A Nothing
    ''' array becomes a one-element array. Otherwise ReDim Preserve to upper bound length adds one
    ''' slot, so two items become three with the new item at index 2.
    ''' </summary>
    Public Shared Function ArrayPush(ByRef array() As String, ByVal item As String) As String()
        If array Is Nothing Then
            ReDim array(0)
            array(0) = item
            Return array
        End If
        Dim length As Integer = array.Length
        ReDim Preserve array(length)
        array(length) = item
        Return array
    End Function

    Public Shared Function EscapeJs(ByVal input As String) As String
        EscapeJs = input
        ' Backslashes are doubled before quotes are escaped, otherwise the backslash added before
        ' "'" would be doubled too.
        EscapeJs = EscapeJs.Replace("\", "\\")
        EscapeJs = EscapeJs.Replace("'", "\'")
        ' CrLf is replaced before Cr and Lf so the pair becomes a single "\n".
        EscapeJs = EscapeJs.Replace(ControlChars.CrLf, "\n")
        EscapeJs = EscapeJs.Replace(ControlChars.Cr, "\n")
        EscapeJs = EscapeJs.Replace(ControlChars.Lf, "\n")
        EscapeJs = EscapeJs.Replace(ControlChars.Tab, "\t")
    End Function

    Public Shared Function EscapeAttribute(ByVal input As String) As String
        EscapeAttribute = input
        EscapeAttribute = EscapeAttribute.Replace("""", "&quot;")
        EscapeAttribute = EscapeAttribute.Replace("<", "&lt;")
        EscapeAttribute = EscapeAttribute.Replace(">", "&gt;")
    End Function

    Public Shared Function NormalizeAbsolutePath(ByVal path As String) As String
        NormalizeAbsolutePath = path
        Try
            ' If GetFullPath throws, the input is kept as given and still receives a trailing
            ' separator, the platform's own.
            NormalizeAbsolutePath = System.IO.Path.GetFullPath(path)
        Catch ex As Exception
        End Try

        ' Either separator counts as already terminated, so "C:\data" gains one separator while
        ' "C:\data\" and "x/" are left as they are.
        If Not NormalizeAbsolutePath.EndsWith("/") And Not NormalizeAbsolutePath.EndsWith("\") Then
            NormalizeAbsolutePath = NormalizeAbsolutePath & System.IO.Path.DirectorySeparatorChar
        End If
    End Function

    ''' <summary>
    ''' Unlike NormalizeAbsolutePath, no trailing separator is added. On failure the path is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function NormalizeAbsoluteFilePath(ByVal filePath As String) As String
        NormalizeAbsoluteFilePath = filePath
        Try
            NormalizeAbsoluteFilePath = System.IO.Path.GetFullPath(filePath)
        Catch ex As Exception
        End Try
    End Function

    Public Shared Function AddSuffixToPath(ByVal path As String) As String
        AddSuffixToPath = path
        ' An empty path stays empty, so no bare separator is produced. The separator added is the
        ' platform's own.
        If AddSuffixToPath <> "" Then
            If Not AddSuffixToPath.EndsWith("/") And Not AddSuffixToPath.EndsWith("\") Then
                AddSuffixToPath = AddSuffixToPath & System.IO.Path.DirectorySeparatorChar
            End If
        End If
    End Function

    ''' <summary>
    ''' Appends the given suffix instead of the platform separator, under the same rules: ("docs",
    ''' "/") gives "docs/", while "docs\" and "" are returned unchanged.
    ''' </summary>
    Public Shared Function AddSuffixToPath(ByVal path As String, ByVal suffix As String) As String
        AddSuffixToPath = path
        If AddSuffixToPath <> "" Then
            If Not AddSuffixToPath.EndsWith("/") And Not AddSuffixToPath.EndsWith("\") Then
                AddSuffixToPath = AddSuffixToPath & suffix
            End If
        End If
    End Function

    Public Shared Function ReplaceSpecialChars(ByVal text As String, ByVal what As String) As String
        If what = "folder" Then
            ' Every character outside digits, letters of either case, . , ; - _ ( ) [ ] and
            ' whitespace becomes "_", and outer whitespace is then trimmed. "folder" also keeps
            ' "/". So "a&b?.txt" becomes "a_b_.txt".
            Return Trim(PregReplace("[^\/0-9a-z\.,;\-_\(\)\[\]\s]", "_", text))
        Else
            Return Trim(PregReplace("[^0-9a-z\.,;\-_\(\)\[\]\s]", "_", text))
        End If
    End Function

End Class
