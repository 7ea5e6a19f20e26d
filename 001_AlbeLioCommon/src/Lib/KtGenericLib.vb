' Base class that holds an object's error state as two parallel lists, one of user messages and
' one of developer messages, which SetError grows and ClearError empties. Each subclass supplies
' LibID, which is passed with the error code to KtResources.GetResource to produce the text.
Namespace [Lib]

    ''' <summary>
    ''' This is the base class for all other classes
    ''' </summary>
    Public MustInherit Class KtGenericLib

        Private userErrorMessage() As String
        Private develErrorMessage() As String

        ''' <summary>
        ''' Object ID
        ''' </summary>
        Public MustOverride ReadOnly Property LibID() As String

        Public Sub ClearError()
            userErrorMessage = Nothing
            develErrorMessage = Nothing
        End Sub

        Public Function HasError() As Boolean
            ' Both lists must be set. SetError fills them together unless the code is empty.
            If Not userErrorMessage Is Nothing And Not develErrorMessage Is Nothing Then
                Return True 'there is an error
            End If
            Return False 'there is not an error
        End Function

        Public Function GetError() As String()
            Dim messages() As String = New String(1) {}
            ' Multiple errors are joined with HTML line breaks, with user text at index 0 and
            ' developer text at index 1.
            messages(0) = String.Join("<br />", userErrorMessage)
            messages(1) = String.Join("<br />", develErrorMessage)
            Return messages
        End Function

        Public Sub SetError(ByVal errorCode As String, ByRef userErrorArgs() As String, ByRef develErrorArgs() As String)
            Dim develMessage As String = errorCode

            ' Developer text uses the code plus "_D", for example "ASP_FILE_READ_ERROR_D". The
            ' code "%s" is used unchanged for both lists.
            If errorCode <> "" And errorCode <> "%s" Then
                develMessage = develMessage + "_D"
            End If

            If errorCode <> "" Then
                userErrorMessage = KtFunctions.ArrayPush(userErrorMessage, KtResources.GetResource(errorCode, LibID, userErrorArgs))
            End If

            If develMessage <> "" Then
                develErrorMessage = KtFunctions.ArrayPush(develErrorMessage, KtResources.GetResource(develMessage, LibID, develErrorArgs))
            End If
        End Sub

    End Class

End Namespace
