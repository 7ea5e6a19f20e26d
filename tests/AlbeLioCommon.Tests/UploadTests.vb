Imports System.IO
Imports AlbeLio.Common.Lib
Imports Xunit

Public Class UploadTests
    Inherits FolderTest

    ''' <summary>
    ''' Builds an upload of size bytes in field Filedata that requires a jpg or txt file of at most
    ''' 2 KB.
    ''' </summary>
    Private Function NewUpload(ByVal target As String, ByVal fileName As String, ByVal size As Integer) As KtFileUpload
        Dim upload As New KtFileUpload
        ' New Byte(size - 1) holds size bytes, so a size of 0 gives an empty body.
        upload.SetContext(PostedFile(fileName, New Byte(size - 1) {}))
        upload.SetFileInfo("Filedata")
        upload.SetFolder(target)
        upload.SetRequired(True)
        upload.SetAllowedExtensions(New String() {"jpg", "txt"})
        upload.SetMaxSize(2)
        Return upload
    End Function

    <Fact>
    Public Sub UploadStoresThePostedFileWithRenaming()
        Dim target As String = Path.Combine(Folder, "new")
        ' 2048 bytes is exactly the 2 KB maximum and still passes, so the limit is inclusive at
        ' 1024 bytes per KB.
        Dim upload As KtFileUpload = NewUpload(target, "C:\photos\Photo.JPG", 2048)
        upload.SetAutoRename(True)

        ' "#" becomes "_", and with auto-rename the repeated name gets "_1" before the extension.
        Dim first As String = upload.UploadFile("my#photo.jpg", "")
        Dim second As String = upload.UploadFile("my#photo.jpg", "")
        ' Once a file is no longer required, an empty post stores nothing, returns "", and records
        ' no error.
        upload.SetRequired(False)
        upload.SetContext(PostedFile("empty.jpg", New Byte() {}))
        Dim none As String = upload.UploadFile("none.jpg", "")

        Assert.False(upload.HasError())
        Assert.Equal("", none)
        Assert.False(IO.File.Exists(Path.Combine(target, "none.jpg")))
        Assert.Equal("my_photo.jpg", first)
        Assert.Equal("my_photo_1.jpg", second)
        Assert.Equal(2048, New FileInfo(Path.Combine(target, "my_photo_1.jpg")).Length)
    End Sub

    <Fact>
    Public Sub UploadChecksReportEveryFailingRule()
        ' 3000 bytes is about 2.9 KB, which is under the 3 KB minimum and over the 2 KB maximum,
        ' and exe is not allowed.
        Dim upload As KtFileUpload = NewUpload(folder, "a.exe", 3000)
        upload.SetMinSize(3)

        Dim stored As String = upload.UploadFile("a.exe", "")

        Assert.Equal("", stored)
        ' Every failing rule is reported, in the order minimum, maximum, type, joined by "<br />".
        Assert.Equal("The file is smaller than 3 KB.<br />The file is larger than 2 KB.<br />The file type exe is not allowed.", upload.GetError()(1))
        Assert.Empty(Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Sub UploadRefusesATakenNameAndReplacesOnlyInsideTheFolder()
        Dim target As String = Path.Combine(Folder, "up")
        Dim outside As String = Path.Combine(Folder, "up.txt")
        Directory.CreateDirectory(target)
        IO.File.WriteAllText(Path.Combine(target, "a.txt"), "old")
        IO.File.WriteAllText(Path.Combine(target, "b.txt"), "old")
        IO.File.WriteAllText(outside, "keep")
        Dim taken As KtFileUpload = NewUpload(target, "a.txt", 10)
        Dim replacing As KtFileUpload = NewUpload(target, "b.txt", 10)
        Dim escaping As KtFileUpload = NewUpload(target, "c.txt", 10)
        Dim missing As New KtFileUpload
        missing.SetContext(PostedFile("a.txt", New Byte(9) {}))
        missing.SetFileInfo("other")
        missing.SetRequired(True)

        ' Without auto-rename, a name already in the folder is refused.
        taken.UploadFile("a.txt", "")
        ' The second argument names the file to replace; B.TXT matches b.txt, which is overwritten
        ' with the 10 posted bytes.
        replacing.UploadFile("b.txt", "B.TXT")
        ' A replace name that points outside the folder leaves the outside file untouched.
        escaping.UploadFile("c.txt", "../" & Path.GetFileName(outside))
        ' This object asks for a field the request does not contain.
        missing.UploadFile("a.txt", "")

        Assert.Equal("The file a.txt already exists.", taken.GetError()(1))
        Assert.Equal(10, New FileInfo(Path.Combine(target, "b.txt")).Length)
        Assert.True(IO.File.Exists(outside))
        Assert.Equal("The request has no file field other.", missing.GetError()(1))
    End Sub

End Class
