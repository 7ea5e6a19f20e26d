Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports AlbeLio.Common
Imports AlbeLio.Common.ClientScript
Imports Xunit

Public Class FunctionsTests

    ''' <summary>
    ''' Keeps what KtClientScriptManager hands to the page.
    ''' </summary>
    Private Class RecordingPage
        Inherits Page

        ''' <summary>
        ''' Each entry is "key=script", in the order the page received it.
        ''' </summary>
        Public ReadOnly Blocks As New List(Of String)

        ''' <summary>
        ''' This override captures the block instead of writing it into the page.
        ''' </summary>
        Public Overrides Sub RegisterClientScriptBlock(ByVal key As String, ByVal script As String)
            Blocks.Add(key & "=" & script)
        End Sub
    End Class

    <Fact>
    Public Sub ScriptManagerWritesEachBlockOnceInFirstRegistrationOrder()
        Dim page As New RecordingPage
        ' An empty request and response give the calls below a current HttpContext.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(New StringWriter()))
        Dim last As New Literal
        ' The Literal is the page's last control, and the test raises its prerender by reflection
        ' before checking what reached the page.
        page.Controls.Add(New Panel)
        page.Controls.Add(last)

        KtClientScriptManager.RegisterClientScriptBlock(page, "b", "B")
        KtClientScriptManager.RegisterClientScriptBlock(page, "a", "A")
        ' A repeated key is ignored: B2 never appears, and b keeps its first place ahead of a.
        KtClientScriptManager.RegisterClientScriptBlock(page, "b", "B2")
        Dim registered As Boolean = KtClientScriptManager.IsClientScriptBlockRegistered("a")
        GetType(Control).GetMethod("OnPreRender", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(last, New Object() {EventArgs.Empty})

        Assert.True(registered)
        Assert.False(KtClientScriptManager.IsClientScriptBlockRegistered("c"))
        ' All scripts arrive as one block under a single key, each one followed by CRLF.
        Assert.Equal({"KtClientScriptManager_Scripts=B" & vbCrLf & "A" & vbCrLf}, page.Blocks)
    End Sub

    <Fact>
    Public Sub StringHelpersFollowTheirRules()
        Dim pushed() As String = {"a"}
        ' ArrayPush replaces the caller's array variable with one that is a single element longer.
        KtFunctions.ArrayPush(pushed, "b")

        ' Each %s is filled in turn, and a placeholder left without a value stays as written.
        Assert.Equal("3 of 5 %s", KtFunctions.Sprintf("%s of %s %s", New String() {"3", "5"}))
        ' A value that itself reads %s is not expanded again, and surplus values are dropped.
        Assert.Equal("%s!", KtFunctions.Sprintf("%s!", New String() {"%s", "x"}))
        Assert.Equal({"a", "b"}, pushed)
        ' CRLF, a lone CR and a lone LF each become \n, and backslash, quote and tab are escaped.
        Assert.Equal("'a\\b\'\nx\ny\n\t'", "'" & KtFunctions.EscapeJs("a\b'" & vbCrLf & "x" & vbCr & "y" & vbLf & vbTab) & "'")
        ' Double quotes and angle brackets become entities, while the single quote is left alone.
        Assert.Equal("&quot;&lt;a&gt;'", KtFunctions.EscapeAttribute("""<a>'"))
        Assert.Equal("a\.b\(c\)", KtFunctions.PregQuote("a.b(c)"))
        ' Matching ignores case, so pattern A matches "a".
        Assert.True(KtFunctions.PregTest("^A\d$", "a1"))
        ' In file mode the name is trimmed and # and backslash become _, while inner spaces and
        ' parentheses stay; a slash survives only in folder mode.
        Assert.Equal("My_file_ (1).txt", KtFunctions.ReplaceSpecialChars(" My#file\ (1).txt ", "file"))
        Assert.Equal("docs/My_file", KtFunctions.ReplaceSpecialChars("docs/My#file", "folder"))
        Assert.Equal("docs_x", KtFunctions.ReplaceSpecialChars("docs/x", "file"))
    End Sub

    <Fact>
    Public Sub PathHelpersEndInOneSeparator()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "a")

        ' The .. step is resolved, and the result ends in exactly one separator.
        Assert.Equal(folder & Path.DirectorySeparatorChar, KtFunctions.NormalizeAbsolutePath(Path.Combine(folder, "b/..")))
        ' A trailing forward slash that is already present is kept as written rather than doubled.
        Assert.Equal(folder & "/", KtFunctions.NormalizeAbsolutePath(folder & "/"))
        Assert.Equal(Path.Combine(folder, "c.txt"), KtFunctions.NormalizeAbsoluteFilePath(Path.Combine(folder, "b/../c.txt")))
        ' An empty path stays empty, and with no separator given the platform one is appended.
        Assert.Equal("", KtFunctions.AddSuffixToPath(""))
        Assert.Equal("a" & Path.DirectorySeparatorChar, KtFunctions.AddSuffixToPath("a"))
        ' With an explicit separator, a path already ending in either slash is left unchanged.
        Assert.Equal("a/", KtFunctions.AddSuffixToPath("a/", "\"))
        Assert.Equal("a/", KtFunctions.AddSuffixToPath("a", "/"))
    End Sub

End Class
