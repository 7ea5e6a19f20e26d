Imports System.Xml
Namespace [Lib]
	Public Class KtResources

		Private Shared PathToResources As String = ""
		''' <summary>
		''' Only the first non-empty path is kept, and later calls are ignored. The path is prefixed
		''' directly to the dictionary name, so it needs a trailing separator: "C:\res\" and "Shell"
		''' give "C:\res\Shell.res.xml".
		''' </summary>
		Public Shared Sub SetPathToResources(ByVal path As String)
			If PathToResources = "" Then
				PathToResources = path
			End If
		End Sub

		'*** This fix should be permanent in Common, so when Common is
		' included in all extensions the path to resources should be
		' the same as in App_Code folder. This is why we use here only
		' KtResources. Since Common will be loaded first, the path to resources
		' will be the path in App_Code.
		' So root Extension and Common will make only one library call here, while
		' all other extensions will use just the library call... This solves the problem
		' of accessing app_code files from a web service. This also avoids conflicts
		' with resource IDs, when an extension is also a development of any Common version that
		' doesn't have a resource ID (for instance development of 2.13 and root at 4.0) - the
		' results were unpredictable before
		Public Shared Function GetResource(ByVal resourceCode As String, ByVal dictionary As String, Optional ByVal args() As String = Nothing) As String
			' The table is new on every call, so the dictionary file is read again for each
			' lookup.
			Dim ResourcesByDictionary As New Hashtable

			Dim result As String = resourceCode
			Dim gotError As Boolean
			If Not ResourcesByDictionary.ContainsKey(dictionary) Then
				Dim resFile As String = PathToResources & dictionary & ".res.xml"
				gotError = False
				Dim doc As New XmlDocument()
				' Stops DTDs and external entities from being fetched while the file loads.
				doc.XmlResolver = Nothing
				Try
					doc.Load(resFile)
				Catch ex As Exception
					' A missing or malformed file is not reported; the lookup falls back to the
					' code below.
					gotError = True
				End Try
				If Not gotError Then
					Dim xmlResources As New Hashtable
					For Each resXmlNode As XmlElement In doc.SelectNodes("//res")
						Dim id As String = resXmlNode.GetAttribute("id")
						' An empty element has no child and gives "".
						Dim value As String = If(resXmlNode.FirstChild Is Nothing, "", resXmlNode.FirstChild.Value())
						' When ids are duplicated, the first one in the file wins.
						If Not xmlResources.ContainsKey(id) Then
							xmlResources.Add(id, value)
						End If
					Next
					If Not ResourcesByDictionary.ContainsKey(dictionary) Then
						ResourcesByDictionary.Add(dictionary, xmlResources)
					End If
				End If
			End If
			Dim gotResource As Boolean = False
			If ResourcesByDictionary.ContainsKey(dictionary) Then
				If ResourcesByDictionary(dictionary).ContainsKey(resourceCode) Then
					gotResource = True
					result = ResourcesByDictionary(dictionary).Item(resourceCode)
				End If
			End If
			If Not gotResource Then
				' A missing "_D" code falls back to its base code, so "ASP_SHELL_EXEC_ERROR_D"
				' gives "ASP_SHELL_EXEC_ERROR".
				If result.EndsWith("_D") Then
					result = result.Substring(0, result.Length - 2)
				End If
			End If
			' Arguments are applied even when the fallback code is the result.
			If Not args Is Nothing Then
				result = KtFunctions.Sprintf(result, args)
			End If
			Return result
		End Function
	End Class
End Namespace
