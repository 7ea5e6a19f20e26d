' Renames, lists, creates and deletes directories, recording failures with the inherited SetError
' instead of throwing. KtFile and KtFileUpload use Create to make sure a target directory exists
' before writing into it.
Option Strict Off
Option Explicit On 

Imports System.IO
Imports System.Collections

Namespace [Lib]

    ''' <summary>
    ''' This class represents a virtual directory from server.
    ''' </summary>
    Public Class KtFolder
        Inherits KtGenericLib

        ''' <summary>
        ''' Object ID
        ''' </summary>
        Public Overrides ReadOnly Property LibID() As String
            Get
                Return "Folder"
            End Get
        End Property

        ''' <summary>
        ''' This function will rename the folder.
        ''' </summary>
        Public Sub Rename(ByVal folderPath As String, ByVal oldName As String, ByVal newName As String)
            ' Normalizing gives folderPath an absolute form that ends in a separator, so the names
            ' can be appended directly: ("C:\site", "a", "b") moves "C:\site\a" to "C:\site\b".
            folderPath = KtFunctions.NormalizeAbsolutePath(folderPath)

            If Not Directory.Exists(folderPath & oldName) Then
                SetError("ASP_FOLDER_RENAME_NO_FILE", Nothing, New String() {folderPath + oldName})
                Return
            End If
            ' An existing target folder is reported as an error, not merged or replaced.
            If Directory.Exists(folderPath & newName) Then
                SetError("ASP_FOLDER_RENAME_EXISTS", Nothing, New String() {folderPath + newName})
                Return
            End If

            Try
                Directory.Move(folderPath & oldName, folderPath & newName)
            Catch e As Exception
                SetError("ASP_FOLDER_RENAME", Nothing, New String() {folderPath + oldName, folderPath + newName, e.Message})
            End Try
        End Sub

        ''' <summary>
        ''' This function will read a folder.
        ''' </summary>
        ''' <remarks>
        ''' Folder details: name, size, path
        ''' </remarks>
        Public Function Read(ByVal path As String, ByVal withDetails As Boolean) As Hashtable
            ' Unlike in Rename, path is used as given, without normalizing.
            If Not Directory.Exists(path) Then
                SetError("ASP_FOLDER_MISSING", Nothing, New String() {path})
                Return Nothing
            End If

            ' The result maps "folders" and "files" to tables keyed by position as strings ("0",
            ' "1" and so on), in the order GetDirectories and GetFiles return them. Each entry
            ' holds "name", plus "size" and "path" when withDetails is set.
            Dim folders As New Hashtable
            Dim files As New Hashtable

            Dim retval As Hashtable = New Hashtable
            retval.Add("files", files)
            retval.Add("folders", folders)

            Dim dr As New DirectoryInfo(path)
            Dim i As Integer
            Dim item As Hashtable
            Try
                Dim fs As DirectoryInfo() = dr.GetDirectories()
                Dim found As DirectoryInfo
                i = 0
                For Each found In fs
                    item = New Hashtable
                    item.Add("name", found.Name)
                    If withDetails Then
                        ' Folder sizes are not computed, so every folder reports 0.
                        item.Add("size", 0)
                        item.Add("path", found.FullName)
                    End If
                    folders.Add(i.ToString, item)
                    i = i + 1
                Next

                Dim fi As FileInfo() = dr.GetFiles()
                Dim file As FileInfo
                i = 0
                For Each file In fi
                    item = New Hashtable
                    item.Add("name", file.Name)
                    If withDetails Then
                        item.Add("size", file.Length)
                        item.Add("path", file.FullName)
                    End If
                    files.Add(i.ToString, item)
                    i = i + 1
                Next
            Catch e As Exception
                SetError("NET_FOLDER_READ_ERR", Nothing, New String() {path, e.Message})
                ' Any failure while listing discards the partial tables and returns Nothing.
                Return Nothing
            End Try
            Return retval
        End Function

        ''' <summary>
        ''' This function will create a new folder.
        ''' </summary>
        Public Sub Create(ByVal path As String)
            ' A file already at path would block the directory, so it is reported as a name
            ' conflict. CreateDirectory makes all missing parents and does nothing if the folder
            ' exists. An empty path makes it throw, which is recorded as ASP_FOLDER_CREATE_ERR.
            If File.Exists(path) Then
                SetError("NET_FOLDER_NAME_CONFLICT", Nothing, New String() {path})
                Return
            End If

            Try
                Directory.CreateDirectory(path)
            Catch e As Exception
                SetError("ASP_FOLDER_CREATE_ERR", Nothing, New String() {path, e.Message})
            End Try
        End Sub

        ''' <summary>
        ''' This function will delete a folder. All children files and folders will be removed.
        ''' </summary>
        Public Sub Delete(ByVal path As String)
            ' A folder that is already gone counts as success. Otherwise it is removed with all
            ' its contents.
            If Not Directory.Exists(path) Then
                Return
            End If

            Try
                Directory.Delete(path, True)
            Catch e As Exception
                SetError("ASP_FOLDER_DELETE_ERR", Nothing, New String() {path, e.Message})
            End Try
        End Sub

    End Class

End Namespace
