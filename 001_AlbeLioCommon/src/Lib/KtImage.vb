Option Strict Off
Option Explicit On 

Imports System.IO

Namespace [Lib]

    ''' <summary>
    ''' This class reads image sizes and writes thumbnails, through KtImageUtil (".net") or through
    ''' the ImageMagick programs ("imagemagick"). Failures are recorded with SetError, never thrown.
    ''' </summary>
    Public Class KtImage
        Inherits KtGenericLib

        Private preferredLib As String = ".net"
        ''' <summary>
        ''' Folder holding the ImageMagick programs. Empty means they are found on the PATH.
        ''' </summary>
        Private commandFolder As String = ""

        ''' <summary>
        ''' Object ID
        ''' </summary>
        Public Overrides ReadOnly Property LibID() As String
            Get
                Return "Image"
            End Get
        End Property

        ''' <summary>
        ''' This function selects the image library: ".net" or "imagemagick".
        ''' </summary>
        Public Sub SetPreferredLib(ByVal name As String)
            preferredLib = name
        End Sub

        ''' <summary>
        ''' This function sets the folder of the ImageMagick programs.
        ''' </summary>
        Public Sub AddCommand(ByVal path As String)
            commandFolder = path
        End Sub

        ''' <summary>
        ''' This function returns {width, height}, or {-1, -1} after an error was recorded.
        ''' </summary>
        Public Function ImageSize(ByVal source As String) As Integer()
            If preferredLib = "imagemagick" Then
                ' "[0]" reads only the first frame, so an animated GIF gives one size.
                Dim output As String = Execute("identify", New String() {"-format", "%wx%h", """" & source & "[0]"""})
                If HasError() Then
                    Return New Integer() {-1, -1}
                End If
                Dim parts() As String = output.Trim().Split("x"c)
                Try
                    Return New Integer() {Convert.ToInt32(parts(0)), Convert.ToInt32(parts(1))}
                Catch e As Exception
                    SetError("ErrorLoadingImage", New String() {source}, New String() {source, output})
                End Try
            Else
                Try
                    Return KtImageUtil.ImageSize(source)
                Catch e As Exception
                    SetError(e.Message, New String() {source}, New String() {source, e.Message})
                End Try
            End If
            Return New Integer() {-1, -1}
        End Function

        ''' <summary>
        ''' This function writes a thumbnail of source to destFolder &amp; destName, creating
        ''' destFolder when it is missing. With keep the aspect ratio is kept and a smaller image is
        ''' not enlarged.
        ''' </summary>
        Public Sub Thumbnail(ByVal source As String, ByVal destFolder As String, ByVal destName As String, ByVal width As Integer, ByVal height As Integer, ByVal keep As Boolean)
            Dim kto As New KtFolder
            kto.Create(destFolder)
            If kto.HasError() Then
                Dim err() As String = kto.GetError()
                SetError("%s", New String() {err(0)}, New String() {err(1)})
                Return
            End If

            Dim destination As String = destFolder & destName
            If preferredLib = "imagemagick" Then
                ' ">" only shrinks and keeps the ratio, as KtImageUtil does with keep; "!" forces
                ' the exact size.
                Dim geometry As String = width & "x" & height & IIf(keep, ">", "!")
                Execute("convert", New String() {"""" & source & "[0]""", "-thumbnail", """" & geometry & """", """" & destination & """"})
            Else
                Try
                    KtImageUtil.Thumbnail(source, destination, width, height, keep)
                Catch e As Exception
                    SetError(e.Message, New String() {source}, New String() {source, e.Message})
                End Try
            End If
        End Sub

        ' PRIVATE
        Private Function Execute(ByVal program As String, ByVal args() As String) As String
            Dim command As String = program
            If commandFolder <> "" Then
                command = KtFunctions.AddSuffixToPath(commandFolder, Path.DirectorySeparatorChar) & program
            End If
            Dim shell As New KtShell
            Execute = shell.Execute(New String() {command}, args)
            If shell.HasError() Then
                Dim err() As String = shell.GetError()
                ' The shell's joined messages become this object's user and developer text.
                SetError("%s", New String() {err(0)}, New String() {err(1)})
            End If
        End Function

    End Class

End Namespace
