Imports System.IO
Imports AlbeLio.Common.Lib
Imports Xunit

Public Class ShellImageTests
    Inherits FolderTest

    <Fact>
    Public Sub ShellRunsTheFirstCommandThatStarts()
        Dim shell As New KtShell
        Dim failing As New KtShell
        Dim complaining As New KtShell

        ' The first path cannot start, so the shell falls through to echo, which prints the
        ' arguments joined by a space.
        Dim output As String = shell.Execute(New String() {"/no/such/program", "echo"}, New String() {"hello", "world"})
        Dim empty As String = failing.Execute(New String() {"/no/such/program"}, New String() {"x"})
        complaining.Execute(New String() {"ls"}, New String() {"/no/such/folder"})
        ' The 100000 lines check that long output is read through to the last line.
        Dim large As String = New KtShell().Execute(New String() {"seq"}, New String() {"1", "100000"})

        Assert.Equal("hello world" & vbLf, output)
        Assert.Equal("echo", shell.GetExecutedCommand())
        Assert.EndsWith(vbLf & "99999" & vbLf & "100000" & vbLf, large)
        Assert.False(shell.HasError())
        ' When no command starts, the output is empty and the developer text names the command
        ' with its arguments.
        Assert.Equal("", empty)
        Assert.Equal("No command could be run.", failing.GetError()(0))
        Assert.StartsWith("No command could be started. The command /no/such/program x could not be started: ", failing.GetError()(1))
        ' A command that starts but fails is recorded separately from one that never starts.
        Assert.Equal("The command failed.", complaining.GetError()(0))
        Assert.StartsWith("The command ls /no/such/folder failed: ", complaining.GetError()(1))
    End Sub

    ''' <summary>
    ''' Each library reads the source size, then writes a ratio-kept thumbnail and an exact-size
    ''' one, which are then measured.
    ''' </summary>
    <Theory>
    <InlineData(".net", "jpg")>
    <InlineData(".net", "png")>
    <InlineData(".net", "gif")>
    <InlineData("imagemagick", "jpg")>
    <InlineData("imagemagick", "png")>
    <InlineData("imagemagick", "gif")>
    Public Sub ImageReadsSizesAndWritesThumbnails(ByVal library As String, ByVal extension As String)
        Dim source As String = Path.Combine(folder, "pic." & extension)
        Dim thumbs As String = Path.Combine(folder, "thumbs/")
        ' The convert program draws a 300x200 blue image, and the extension of source decides its
        ' format.
        Dim convert As Process = Process.Start("convert", "-size 300x200 xc:blue -define png:color-type=2 " & source)
        convert.WaitForExit()
        Dim image As New KtImage
        image.SetPreferredLib(library)

        Dim size() As Integer = image.ImageSize(source)
        ' With the ratio kept, 300x200 fitted into 100x100 gives a width of 100 and a height of
        ' 200*100/300 = 66.7, which becomes 67.
        image.Thumbnail(source, thumbs, "kept." & extension, 100, 100, True)
        ' Without keep, the thumbnail is forced to exactly 50x50.
        image.Thumbnail(source, thumbs, "exact." & extension, 50, 50, False)

        Assert.False(image.HasError())
        Assert.Equal({300, 200}, size)
        Assert.Equal({100, 67}, image.ImageSize(thumbs & "kept." & extension))
        Assert.Equal({50, 50}, image.ImageSize(thumbs & "exact." & extension))
    End Sub

    <Theory>
    <InlineData(".net", "")>
    <InlineData("imagemagick", "")>
    <InlineData("imagemagick", "/no/such/folder")>
    Public Sub ImageRecordsFailuresInsteadOfThrowing(ByVal library As String, ByVal commandFolder As String)
        Dim text As String = Path.Combine(folder, "text.jpg")
        ' A text file with a .jpg name makes both libraries fail.
        IO.File.WriteAllText(text, "not an image")
        Dim image As New KtImage
        image.SetPreferredLib(library)
        image.AddCommand(commandFolder)

        Dim size() As Integer = image.ImageSize(text)
        ' The folder needs its trailing slash because Thumbnail joins destFolder and destName
        ' directly.
        image.Thumbnail(text, folder & "/", "thumb.jpg", 10, 10, True)

        Assert.Equal({-1, -1}, size)
        Assert.True(image.HasError())
        Assert.Contains(text, image.GetError()(1))
        ' With an empty commandFolder this always holds, so only the last case checks that the
        ' folder appears in the text.
        Assert.Contains(commandFolder, image.GetError()(1))
        Assert.False(IO.File.Exists(Path.Combine(folder, "thumb.jpg")))
    End Sub

End Class
