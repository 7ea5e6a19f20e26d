Imports System.IO
Imports AlbeLio.Common.Lib
Imports Xunit

Public Class FileFolderTests
    Inherits FolderTest

    ''' <summary>
    ''' Runs one KtFile through each write mode and file operation, then checks disk state only
    ''' after all calls, so any failing step shows up either in HasError or in the listed files.
    ''' </summary>
    <Fact>
    Public Sub FileReadsWritesCreatesDeletesRenamesAndCopies()
        ' The subfolder "new" does not exist yet, so the first Write has to create it, or the
        ' later read could not return "abc".
        Dim text As String = Path.Combine(folder, "new/a.txt")
        Dim file As New KtFile

        ' Truncate writes "b", append adds "c" after it and prepend puts "a" in front, so the read
        ' gives "abc".
        file.Write(text, "truncate", "b")
        file.Write(text, "append", "c")
        file.Write(text, "prepend", "a")
        Dim content As String = file.Read(text)
        file.Rename(text, Path.Combine(folder, "b.txt"))
        file.Copy(Path.Combine(folder, "b.txt"), Path.Combine(folder, "c.txt"))
        file.Delete(Path.Combine(folder, "b.txt"))
        file.Create(Path.Combine(folder, "empty.txt"))
        ' A separate object keeps the Latin-1 encoding apart from the default one used by file.
        Dim latin As New KtFile
        latin.SetEncoding("iso-8859-1")
        ' In iso-8859-1, é is the single byte E9, which the raw byte check below relies on.
        latin.Write(Path.Combine(folder, "latin.txt"), "truncate", "é")

        Assert.False(file.HasError())
        Assert.Equal("abc", content)
        ' Only these three may remain: the rename moved a.txt out of "new" (a folder, so not
        ' listed), and b.txt was deleted after being copied to c.txt.
        Assert.Equal({"c.txt", "empty.txt", "latin.txt"}, Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("abc", IO.File.ReadAllText(Path.Combine(folder, "c.txt")))
        Assert.Equal(0, New FileInfo(Path.Combine(folder, "empty.txt")).Length)
        Assert.Equal(New Byte() {&HE9}, IO.File.ReadAllBytes(Path.Combine(folder, "latin.txt")))
        Assert.Equal("é", latin.Read(Path.Combine(folder, "latin.txt")))
    End Sub

    ''' <summary>
    ''' Each object records its own failure, and missing is reused after its failed rename to show
    ''' that Create then writes nothing.
    ''' </summary>
    <Fact>
    Public Sub FileFailuresAreRecordedAndStopLaterCalls()
        IO.File.WriteAllText(Path.Combine(folder, "a.txt"), "a")
        Dim missing As New KtFile
        Dim taken As New KtFile

        missing.Rename(Path.Combine(folder, "none.txt"), Path.Combine(folder, "b.txt"))
        missing.Create(Path.Combine(folder, "later.txt"))
        ' Copying a file onto itself fails as a copy onto an existing destination.
        taken.Copy(Path.Combine(folder, "a.txt"), Path.Combine(folder, "a.txt"))

        ' Index 1 holds the developer text with the path, and index 0 holds the user text.
        Assert.Equal("The file " & Path.Combine(folder, "none.txt") & " does not exist.", missing.GetError()(1))
        Assert.False(IO.File.Exists(Path.Combine(folder, "later.txt")))
        Assert.Equal("The destination file already exists.", taken.GetError()(0))
    End Sub

    <Fact>
    Public Sub FolderReadsCreatesRenamesAndDeletes()
        Dim objFolder As New KtFolder

        objFolder.Create(Path.Combine(folder, "one/two"))
        IO.File.WriteAllText(Path.Combine(folder, "one/a.txt"), "abc")
        ' Rename takes the parent folder and two bare names, not two full paths.
        objFolder.Rename(folder, "one", "first")
        ' Without details, each file entry holds a single key, the name; with details, size (a
        ' Long, 3 for "abc") and full path are added, and a folder's size is 0.
        Dim plain As Hashtable = objFolder.Read(Path.Combine(folder, "first"), False)
        Dim detailed As Hashtable = objFolder.Read(Path.Combine(folder, "first"), True)
        ' Delete removes the folder together with its file and subfolder, which leaves the test
        ' folder empty.
        objFolder.Delete(Path.Combine(folder, "first"))

        Assert.False(objFolder.HasError())
        Assert.Equal("two", plain("folders")("0")("name"))
        Assert.Equal(1, plain("files")("0").Count)
        Assert.Equal("a.txt", detailed("files")("0")("name"))
        Assert.Equal(3L, detailed("files")("0")("size"))
        Assert.Equal(Path.Combine(folder, "first/a.txt"), detailed("files")("0")("path"))
        Assert.Equal(0, detailed("folders")("0")("size"))
        Assert.Empty(Directory.GetDirectories(folder))
    End Sub

    <Fact>
    Public Sub GetErrorJoinsTheUserAndDeveloperMessages()
        Dim blocked As String = Path.Combine(folder, "blocked")
        IO.File.WriteAllText(blocked, "")
        Dim objFolder As New KtFolder

        ' Creating a folder where a file stands fails, and calling it twice shows that messages
        ' accumulate and are joined with "<br />" rather than replaced.
        objFolder.Create(blocked)
        objFolder.Create(blocked)
        ' Reading a missing folder returns Nothing and adds a third message.
        Dim read As Hashtable = objFolder.Read(Path.Combine(folder, "none"), False)
        Dim dictionary As String = Path.GetFileName(folder)
        ' The dictionary is named after the unique test folder, so it cannot collide with the
        ' shipped ones, and Finally deletes it even if the lookup throws.
        IO.File.WriteAllText(Resources & dictionary & ".res.xml", "<resources><res id=""EMPTY""></res><res id=""FULL"">full</res></resources>")
        Dim full As String
        Try
            full = KtResources.GetResource("FULL", dictionary)
        Finally
            IO.File.Delete(Resources & dictionary & ".res.xml")
        End Try

        Assert.True(objFolder.HasError())
        Assert.Null(read)
        Assert.Equal("full", full)
        Assert.Equal("A file with the folder's name already exists.<br />A file with the folder's name already exists.<br />The folder does not exist.", objFolder.GetError()(0))
        Assert.Equal("A file stands where the folder " & blocked & " should be.<br />A file stands where the folder " & blocked & " should be.<br />The folder " & Path.Combine(folder, "none") & " does not exist.", objFolder.GetError()(1))
        ' ClearError resets the accumulated messages, so HasError turns False again.
        objFolder.ClearError()
        Assert.False(objFolder.HasError())
    End Sub

End Class
