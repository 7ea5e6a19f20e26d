Option Strict Off
Option Explicit On 

Imports System.Web
Imports System.IO

Namespace [Lib]

    ''' <summary>
    ''' This class is used to upload a file from HTTP.
    ''' </summary>
    Public Class KtFileUpload
        Inherits KtGenericLib

        ' private attributes
        Private context As HttpContext
        Private filePosted As HttpPostedFile
        Private fileInputName As String
        Private fileExists As Boolean
        Private fileName As String
        ''' <summary>
        ''' Empty until SetFolder is called. SetFolder always leaves a trailing separator, so file
        ''' names are appended directly.
        ''' </summary>
        Private destFolderPath As String = ""
        Private isRequired As Boolean = False
        Private allowedExtensions() As String
        Private autoRename As Boolean = False
        ''' <summary>
        ''' Sizes are in kilobytes. Zero or a negative value disables the matching check in
        ''' CheckSize.
        ''' </summary>
        Private minSize As Integer = -1
        Private maxSize As Integer = -1
        Private destinationName As String

        ''' <summary>
        ''' Object ID
        ''' </summary>
        Public Overrides ReadOnly Property LibID() As String
            Get
                Return "FileUpload"
            End Get
        End Property

        ''' <summary>
        ''' This function is used to specify the ASP.NET context
        ''' </summary>
        Public Sub SetContext(ByRef context As HttpContext)
            ' Nothing is read here. CheckUpload takes the posted file from this context during
            ' UploadFile.
            Me.context = context
        End Sub

        ''' <summary>
        ''' This function is used to set file information.
        ''' </summary>
        Public Sub SetFileInfo(ByVal fileInputName As String)
            Me.fileInputName = fileInputName
        End Sub

        ''' <summary>
        ''' This function is used to set destination folder of the uploaded file.
        ''' </summary>
        Public Sub SetFolder(ByVal folderPath As String)
            Me.destFolderPath = KtFunctions.NormalizeAbsolutePath(folderPath)
        End Sub

        ''' <summary>
        ''' This function will apply a fileRequired validation.
        ''' </summary>
        Public Sub SetRequired(ByVal isRequired As Boolean)
            Me.isRequired = isRequired
        End Sub

        ''' <summary>
        ''' This function will apply a fileExtension validation.
        ''' </summary>
        Public Sub SetAllowedExtensions(ByVal allowedExtensions() As String)
            Me.allowedExtensions = allowedExtensions
        End Sub

        ''' <summary>
        ''' This function will enable automatic renaming of the destination file if it already exists.
        ''' </summary>
        Public Sub SetAutoRename(ByVal autoRename As Boolean)
            Me.autoRename = autoRename
        End Sub

        ''' <summary>
        ''' This function will enable the upload only if the file size is greater or equal than the specified value.
        ''' </summary>
        Public Sub SetMinSize(ByVal value As Integer)
            Me.minSize = value
        End Sub

        ''' <summary>
        ''' This function will enable the upload only if the file size is smaller or equal than the specified value.
        ''' </summary>
        Public Sub SetMaxSize(ByVal value As Integer)
            Me.maxSize = value
        End Sub

        ''' <summary>
        ''' This function will store the file in the specified location.
        ''' </summary>
        Public Function UploadFile(ByVal fileName As String, ByVal oldFileName As String) As String
            ' checks
            CheckContext()
            ' Order matters. CheckUpload sets fileExists and fileName, which CheckFolder,
            ' CheckSize and CheckExtensions rely on to skip or run.
            CheckUpload()
            CheckFolder()
            CheckSize()
            CheckExtensions()

            ' The checks do not stop at the first failure, so every failing rule is reported
            ' together. Messages left from earlier calls on this object also stop the upload
            ' unless ClearError was called.
            If HasError() Then
                Return ""
            End If

            ' With no file posted and none required, this returns "" without an error, the same
            ' value a failure returns. Use HasError to tell the two apart.
            If fileExists Then
                ' The saved name comes from the fileName argument. The posted file's own name is
                ' used only for the extension check.
                Dim newFileName As String = fileName
                ' Characters other than letters, digits, whitespace and . , ; - _ ( ) [ ] become
                ' "_". For example, "my#file.txt" becomes "my_file.txt".
                newFileName = KtFunctions.ReplaceSpecialChars(newFileName, "file")

                If File.Exists(destFolderPath & newFileName) Then
                    ' Reusing the name of the file being replaced is not a clash. The save below
                    ' writes over that file.
                    If newFileName.ToLower() <> oldFileName.ToLower() Then
                        If Not autoRename Then
                            SetError("UPLOAD_FILE_EXISTS", Nothing, New String() {newFileName})
                            Return ""
                        End If
                        newFileName = GetUniqueName(newFileName)
                        If HasError() Then
                            Return ""
                        End If
                    End If
                End If
                Try
                    filePosted.SaveAs(destFolderPath & newFileName)
                Catch e As Exception
                    SetError("NET_UPLOAD_SAVE_ERROR", Nothing, New String() {destFolderPath, e.Message})
                    Return ""
                End Try
                ' oldFileName is taken relative to the destination folder, and it is deleted only
                ' when it resolves inside that folder. Delete failures are ignored.
                If oldFileName <> "" AndAlso newFileName.ToLower() <> oldFileName.ToLower() AndAlso IsInsideDestFolder(oldFileName) Then
                    Try
                        ' The old file is removed after the save, so a failing save leaves it in
                        ' place. Under the same name the save has already replaced it.
                        File.Delete(destFolderPath + oldFileName)
                    Catch e As Exception
                        ' do nothing
                    End Try
                End If
                Return newFileName
            End If

            Return ""
        End Function

        Private Function IsInsideDestFolder(ByVal relativeName As String) As Boolean
            Dim baseFolder As String = destFolderPath
            ' With no destination folder set, relative names resolve against the process's current
            ' directory.
            If baseFolder = "" Then
                baseFolder = Directory.GetCurrentDirectory()
            End If
            baseFolder = KtFunctions.NormalizeAbsolutePath(baseFolder)
            Dim fullPath As String
            Try
                ' GetFullPath collapses "..", so "..\x" resolves outside the folder and is
                ' refused. Names it cannot parse also return False.
                fullPath = System.IO.Path.GetFullPath(baseFolder & relativeName)
            Catch e As Exception
                Return False
            End Try
            Return fullPath.Length > baseFolder.Length AndAlso fullPath.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function GetUniqueName(ByVal fileName As String) As String
            Dim ext As String = System.IO.Path.GetExtension(fileName)
            Dim fn As String = System.IO.Path.GetFileNameWithoutExtension(fileName)
            ' Returned for an empty name, and after the retry limit below together with an error.
            GetUniqueName = "TempUniqueName"
            If fileName <> "" Then
                Dim i As Integer = 1
                GetUniqueName = fn & "_" & i & ext
                While File.Exists(destFolderPath & GetUniqueName)
                    ' Tries the suffixes _1 through _1000. For example, "a.txt" becomes "a_1.txt",
                    ' then "a_2.txt".
                    If i = 1000 Then
                        GetUniqueName = "TempUniqueName"
                        SetError("ASP_UPLOAD_MAX_AUTORENAME", Nothing, New String() {1000})
                        Exit While
                    End If

                    i = i + 1
                    GetUniqueName = fn & "_" & i & ext
                End While
            End If
        End Function

        Private Sub CheckExtensions()
            If Not fileExists Then
                Return ' do NOT check the extension
            End If

            Dim ext As String = System.IO.Path.GetExtension(fileName)
            If ext <> "" Then
                ' The leading dot is removed before comparing. For example, "photo.JPG" is checked
                ' as "jpg" and as "JPG", and a name without an extension is checked as "".
                ext = ext.Remove(0, 1)
            End If

            ' Only list entries written all lower-case or all upper-case can match, so "Jpg" in
            ' the list matches nothing. SetAllowedExtensions must be called before a file is
            ' posted.
            If Array.IndexOf(allowedExtensions, ext.ToLower()) = -1 And Array.IndexOf(allowedExtensions, ext.ToUpper()) = -1 Then
                SetError("UPLOAD_EXT_NOT_ALLOWED", Nothing, New String() {ext})
            End If
        End Sub

        Private Sub CheckSize()
            If Not fileExists Then
                Return ' do NOT check the file size
            End If
            ' Limits are kilobytes and both bounds are inclusive. For example, minSize 2 requires
            ' at least 2048 bytes, and maxSize 100 allows up to 102400 bytes.
            If minSize > 0 And filePosted.ContentLength < minSize * 1024 Then
                SetError("UPLOAD_CHECK_SIZE_S", New String() {minSize}, New String() {minSize})
            End If
            If maxSize > 0 And filePosted.ContentLength > maxSize * 1024 Then
                SetError("UPLOAD_CHECK_SIZE_G", New String() {maxSize}, New String() {maxSize})
            End If
        End Sub

        Private Sub CheckFolder()
            If Not fileExists Then
                Return ' do NOT check the folder
            End If
            Dim kto As New KtFolder
            ' Creates the destination folder when it is missing. An existing folder passes without
            ' error.
            kto.Create(destFolderPath)
            If kto.HasError() Then
                Dim err() As String = kto.GetError()
                ' "%s" forwards the folder object's joined messages as this object's user and
                ' developer text.
                SetError("%s", New String() {err(0)}, New String() {err(1)})
            End If
        End Sub

        Private Sub CheckContext()
            If context Is Nothing Then
                SetError("NET_UPLOAD_INVALID_CONTEXT", Nothing, Nothing)
            End If
        End Sub

        Private Sub CheckUpload()
            ' Cleared first, so a file posted to an earlier call on this object is not used again.
            fileExists = False
            If context Is Nothing Then
                ' the context is invalid, so do NOT check the uploaded file.
                ' an error was already triggered by another function
                Return
            End If

            ' Request.Files returns Nothing for a field name not in the request.
            filePosted = context.Request.Files(fileInputName)

            If Not filePosted Is Nothing Then
                ' A blank name or a zero-length body counts as no file: fileExists stays False,
                ' and an error is raised only when the field is required.
                If filePosted.FileName.Trim().Length > 0 And filePosted.ContentLength > 0 Then
                    ' GetFileName drops any client directory part. For example, "C:\docs\a.txt"
                    ' becomes "a.txt".
                    fileName = System.IO.Path.GetFileName(filePosted.FileName.Trim())
                    fileExists = True
                Else
                    If isRequired Then
                        SetError("ASP_UPLOAD_FILE_REQUIRED", Nothing, New String() {fileInputName})
                    End If
                End If
            Else
                If isRequired Then
                    SetError("ASP_UPLOAD_INVALID_FIELDNAME", Nothing, New String() {fileInputName})
                End If
            End If
        End Sub

    End Class

End Namespace
