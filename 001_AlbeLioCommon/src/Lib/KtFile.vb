' Reads, writes, deletes, creates, renames and copies single files, and reports failures through
' the inherited SetError instead of throwing. Every public operation first runs CheckFolder, which
' creates the target's directory through a fresh KtFolder, and returns early if HasError is true
' afterwards. HasError sees every error recorded on this object so far, and nothing here clears
' them, so after one failure later calls return without acting until ClearError is called. The
' encoding set by SetEncoding applies to every read and write, including the read done by append
' and prepend.
Option Strict Off
Option Explicit On 

Imports System.IO
Imports System.Text

Imports AlbeLio.Common.Lib

Namespace [Lib]

    ''' <summary>
    ''' This class represents a file object.
    ''' </summary>
    Public Class KtFile
        Inherits KtGenericLib

        ''' <summary>
        ''' An empty name means the StreamReader and StreamWriter defaults. Otherwise the value goes
        ''' to Encoding.GetEncoding inside each Try, so an unknown name turns into that operation's
        ''' read or write error.
        ''' </summary>
        Private inoutEncoding As String = ""

        ''' <summary>
        ''' This function sets encoding for file read/write operations.
        ''' </summary>
        Public Sub SetEncoding(ByVal encoding)
            ' The parameter is untyped, so with Option Strict Off any value is converted to a
            ' string on assignment.
            inoutEncoding = encoding
        End Sub

        ''' <summary>
        ''' Object ID
        ''' </summary>
        Public Overrides ReadOnly Property LibID() As String
            Get
                Return "File"
            End Get
        End Property

        ''' <summary>
        ''' This function returns the content of the file
        ''' </summary>
        Public Function Read(ByVal path As String) As String
            CheckFolder(path, "read", "Read content")
            If HasError() Then
                Return ""
            End If

            Try
                If inoutEncoding = "" Then
                    Using sr As New StreamReader(path)
                        Read = sr.ReadToEnd()
                    End Using
                Else
                    Using sr As New StreamReader(path, Encoding.GetEncoding(inoutEncoding))
                        Read = sr.ReadToEnd()
                    End Using
                End If
                Return Read
            Catch e As Exception
                SetError("ASP_FILE_READ_ERROR", Nothing, New String() {path})
            End Try
            Return ""
        End Function


        ''' <summary>
        ''' This function will write the &quot;content&quot; to a file using the specified &quot;mode&quot;.
        ''' </summary>
        Public Sub Write(ByVal path As String, ByVal mode As String, ByVal content As String)
            CheckFolder(path, "write", "Write content")
            If HasError() Then
                Return
            End If

            Dim newContent As String = content
            ' Any other mode behaves like "truncate". For a file holding "abc" and content "d",
            ' "append" writes "abcd" and "prepend" writes "dabc". The whole file is read into
            ' memory and rewritten.
            Select Case mode.ToLower()
                Case "truncate"
                    ' Do nothing
                Case "append"
                    ' If the existing file cannot be read, for example because it does not exist
                    ' yet, the exception is swallowed and newContent stays as content alone.
                    Try
                        Dim sr As StreamReader
                        If inoutEncoding = "" Then
                            sr = New StreamReader(path)
                        Else
                            sr = New StreamReader(path, Encoding.GetEncoding(inoutEncoding))
                        End If
                        Using sr
                            newContent = sr.ReadToEnd() & content
                        End Using
                    Catch e As Exception
                    End Try
                Case "prepend"
                    Try
                        Dim sr As StreamReader
                        If inoutEncoding = "" Then
                            sr = New StreamReader(path)
                        Else
                            sr = New StreamReader(path, Encoding.GetEncoding(inoutEncoding))
                        End If
                        Using sr
                            newContent = content & sr.ReadToEnd()
                        End Using
                    Catch e As Exception
                    End Try
            End Select

            Try
                Dim sw As StreamWriter
                If inoutEncoding = "" Then
                    ' The writer overwrites the file, which is why append and prepend build the
                    ' full text first.
                    sw = New StreamWriter(path)
                Else
                    sw = New StreamWriter(path, False, Encoding.GetEncoding(inoutEncoding))
                End If
                Using sw
                    sw.Write(newContent)
                End Using
            Catch e As Exception
                SetError("ASP_FILE_WRITE_ERROR", Nothing, New String() {path})
            End Try
        End Sub

        ''' <summary>
        ''' This function will delete the file.
        ''' </summary>
        Public Sub Delete(ByVal path As String)
            ' Even a delete creates the containing folder if it is missing. A missing file is
            ' reported with the same error as a failed delete.
            CheckFolder(path, "write", "Delete File")
            If HasError() Then
                Return
            End If

            If Not File.Exists(path) Then
                SetError("ASP_FILE_DELETE_ERROR", Nothing, New String() {path})
                Return
            End If

            Try
                File.Delete(path)
            Catch e As Exception
                SetError("ASP_FILE_DELETE_ERROR", Nothing, New String() {path})
            End Try
        End Sub

        ''' <summary>
        ''' This function creates a blank file.
        ''' </summary>
        Public Sub Create(ByVal path As String)
            CheckFolder(path, "write", "Create File")
            If HasError() Then
                Return
            End If

            ' An existing file is truncated to empty. Write repeats the folder check, which has no
            ' further effect once the folder exists.
            Write(path, "truncate", "")
        End Sub

        ''' <summary>
        ''' This function renames a file.
        ''' </summary>
        Public Sub Rename(ByVal oldPath As String, ByVal newPath As String)
            CheckFolder(oldPath, "write", "Rename File")
            If HasError() Then
                Return
            End If
            CheckFolder(newPath, "write", "Rename File")
            If HasError() Then
                Return
            End If

            ' The move only runs when the source exists and the target does not, so an existing
            ' file is never replaced. The exception message is passed on only in the developer
            ' arguments.
            If Not File.Exists(oldPath) Then
                SetError("ASP_FILE_RENAME_NO_FILE", Nothing, New String() {oldPath})
                Return
            End If
            If File.Exists(newPath) Then
                SetError("ASP_FILE_RENAME_EXISTS", Nothing, New String() {newPath})
                Return
            End If
            Try
                File.Move(oldPath, newPath)
            Catch e As Exception
                SetError("ASP_FILE_RENAME", Nothing, New String() {oldPath, newPath, e.Message})
            End Try
        End Sub

        ''' <summary>
        ''' This function copies an existent file.
        ''' </summary>
        Public Sub Copy(ByVal path As String, ByVal destPath As String)
            CheckFolder(path, "write", "Copy File")
            If HasError() Then
                Return
            End If
            CheckFolder(destPath, "write", "Copy File")
            If HasError() Then
                Return
            End If

            ' Same checks as Rename. File.Copy is called without overwrite.
            If Not File.Exists(path) Then
                SetError("ASP_FILE_COPY_NO_FILE", Nothing, New String() {path})
                Return
            End If
            If File.Exists(destPath) Then
                SetError("ASP_FILE_COPY_EXISTS", Nothing, New String() {destPath})
                Return
            End If
            Try
                File.Copy(path, destPath)
            Catch e As Exception
                SetError("ASP_FILE_COPY", Nothing, New String() {path, destPath})
            End Try
        End Sub

        ' PRIVATE
        Private Sub CheckFolder(ByVal path As String, ByVal mode As String, ByVal from As String)
            ' The directory part of path is created, for instance "C:\logs" for "C:\logs\a.txt". A
            ' bare file name gives an empty directory, which KtFolder.Create reports as an error.
            Dim folder As String = System.IO.Path.GetDirectoryName(path)
            Dim kto As New KtFolder
            kto.Create(folder)
            If kto.HasError() Then
                Dim err() As String = kto.GetError()
                ' The folder's user and developer messages are wrapped in this object's own error,
                ' with from naming the operation that failed.
                SetError("ASP_FILE_FOLDER_ERROR", New String() {from, err(0)}, New String() {from, err(1)})
            End If
        End Sub

    End Class

End Namespace
