Imports System.IO
Imports System.Text
Imports System.Web
Imports AlbeLio.Common.Lib

''' <summary>
''' A test with its own temporary folder, which reads error messages from the web controls'
''' resource dictionaries, as the service does.
''' </summary>
Public MustInherit Class FolderTest
    Implements IDisposable

    ''' <summary>
    ''' A new GUID per instance gives each test its own folder, so no two test instances share
    ''' files.
    ''' </summary>
    Protected ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "albelio-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Ends in a slash, so the tests append a dictionary file name to it directly.
    ''' </summary>
    Protected ReadOnly Resources As String

    ''' <summary>
    ''' Creates the test folder, then climbs from the test binaries' folder until a parent holds the
    ''' web controls folder, and points KtResources there.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(root, "002_AlbeLioWebControls"))
            ' BaseDirectory ends in a slash, and GetDirectoryName of "x/y/" is only "x/y", so the
            ' slash is trimmed first to make each pass drop one level.
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        Resources = Path.Combine(root, "002_AlbeLioWebControls/includes/resources/")
        ' This is shared resource state; every test instance sets it to the same path.
        KtResources.SetPathToResources(Resources)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes whatever files and subfolders the test left.
        Directory.Delete(Folder, True)
    End Sub

End Class

''' <summary>
''' A request that posts one file.
''' </summary>
Public Module Helpers

    ''' <summary>
    ''' A context whose request posts content as the file fileName in the field "Filedata".
    ''' </summary>
    Public Function PostedFile(ByVal fileName As String, ByVal content() As Byte) As HttpContext
        ' The multipart part has boundary "b" and field Filedata; its headers end with a blank
        ' line and are followed by the raw bytes.
        Dim head As String = "--b" & vbCrLf & "Content-Disposition: form-data; name=""Filedata""; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf
        Dim body As New MemoryStream()
        ' ASCII gives one byte per character, so head.Length is also the byte count.
        body.Write(Encoding.ASCII.GetBytes(head), 0, head.Length)
        body.Write(content, 0, content.Length)
        ' The closing "--b--" ends the multipart body.
        Dim tail As String = vbCrLf & "--b--" & vbCrLf
        body.Write(Encoding.ASCII.GetBytes(tail), 0, tail.Length)
        ' The context reads its form and files from the body served by this worker request.
        Return New HttpContext(New PostRequest(body.ToArray()))
    End Function

    ''' <summary>
    ''' A minimal worker request that serves one preloaded POST body and drops every response.
    ''' </summary>
    Private Class PostRequest
        Inherits HttpWorkerRequest

        Private ReadOnly body() As Byte

        Public Sub New(ByVal body() As Byte)
            Me.body = body
        End Sub

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            ' The boundary here must match the "b" used in the body, and the length tells the
            ' runtime how many bytes to read.
            If index = HeaderContentType Then Return "multipart/form-data; boundary=b"
            If index = HeaderContentLength Then Return body.Length.ToString()
            Return Nothing
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            Return body
        End Function

        ''' <summary>
        ''' True tells the runtime the preloaded body is complete, so it asks for no further data.
        ''' </summary>
        Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
            Return True
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return "POST"
        End Function

        Public Overrides Function GetUriPath() As String
            Return "/upload.aspx"
        End Function

        Public Overrides Function GetRawUrl() As String
            Return "/upload.aspx"
        End Function

        Public Overrides Function GetQueryString() As String
            Return ""
        End Function

        Public Overrides Function GetHttpVersion() As String
            Return "HTTP/1.1"
        End Function

        Public Overrides Function GetLocalAddress() As String
            Return "127.0.0.1"
        End Function

        Public Overrides Function GetLocalPort() As Integer
            Return 80
        End Function

        Public Overrides Function GetRemoteAddress() As String
            Return "127.0.0.1"
        End Function

        Public Overrides Function GetRemotePort() As Integer
            Return 0
        End Function

        ''' <summary>
        ''' Response output is discarded, since the tests only read the request.
        ''' </summary>
        Public Overrides Sub EndOfRequest()
        End Sub

        Public Overrides Sub FlushResponse(ByVal finalFlush As Boolean)
        End Sub

        Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        End Sub

        Public Overrides Sub SendResponseFromFile(ByVal filename As String, ByVal offset As Long, ByVal length As Long)
        End Sub

        Public Overrides Sub SendResponseFromFile(ByVal handle As IntPtr, ByVal offset As Long, ByVal length As Long)
        End Sub

        Public Overrides Sub SendResponseFromMemory(ByVal data() As Byte, ByVal length As Integer)
        End Sub

        Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        End Sub

        Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        End Sub
    End Class

End Module
