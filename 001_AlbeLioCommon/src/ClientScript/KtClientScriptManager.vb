' Gathers script blocks for one HTTP request in HttpContext.Items, removes duplicates by key, and
' writes them to the page as one combined block. The first registration in a request creates the
' key table and the script list. It also attaches WriteScriptsToPage to the PreRender event of the
' deepest last control in the page tree. Later registrations only append to the list. Scripts are
' written in the order they were registered, each followed by CRLF.
Imports System.Web
Imports System.Web.UI
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.Collections

Namespace ClientScript

#Region "ClientScriptManager Class"
Public Class KtClientScriptManager

  Public Shared Sub RegisterClientScriptBlock(ByVal page As Page, ByVal key As String, ByVal script As String)
    Dim scriptStorageKey As String = "KtClientScriptManager_Scripts"
    Dim keyStorageKey As String = "KtClientScriptManager_Keys"
    ' Only the first call in a request finds no key table, so PreRender is hooked once per
    ' request.
    If Not HttpContext.Current.Items.Contains(keyStorageKey) Then
      Dim keyTable As New Hashtable()
      Dim scriptArray As New ArrayList()
      keyTable.Add(key, "")
      scriptArray.Add(script)
      HttpContext.Current.Items.Add(keyStorageKey, keyTable)
      HttpContext.Current.Items.Add(scriptStorageKey, scriptArray)
      HookEventToLastControl(page)
    Else
      Dim keyTable As Hashtable = CType(HttpContext.Current.Items(keyStorageKey), Hashtable)
      Dim scriptArray As ArrayList = CType(HttpContext.Current.Items(scriptStorageKey), ArrayList)
      ' A repeated key keeps the first script and drops the new one.
      If (Not keyTable.ContainsKey(key)) Then
        keyTable.Add(key, "")
        scriptArray.Add(script)
      End If
    End If
  End Sub

  Public Shared Function IsClientScriptBlockRegistered(ByVal key As String) As Boolean
    Dim keyStorageKey As String = "KtClientScriptManager_Keys"
    If Not HttpContext.Current.Items.Contains(keyStorageKey) Then
      Return False
    Else
      Dim keyTable As Hashtable = CType(HttpContext.Current.Items(keyStorageKey), Hashtable)
      Return keyTable.ContainsKey(key)
    End If
  End Function

  Private Shared Function GetLastControl(ByVal parent As Control) As Control
    ' An empty parent returns a new Control that is not added to the page.
    If parent.Controls.Count = 0 Then Return New Control()
    ' Each call moves into the last child until it reaches a control with no children, for example
    ' page, then form, then the form's last child.
    Dim lastControl As Control = parent.Controls(parent.Controls.Count - 1)
    If TypeOf lastControl Is System.Web.UI.HtmlControls.HtmlForm Then
      Return GetLastControl(lastControl)
    ElseIf TypeOf lastControl Is System.Web.UI.HtmlControls.HtmlGenericControl AndAlso _
     CType(lastControl, System.Web.UI.HtmlControls.HtmlGenericControl).TagName.ToLower() = "body" Then
      Return GetLastControl(lastControl)
    ElseIf lastControl.Controls.Count > 0 Then
      Return GetLastControl(lastControl)
    Else
      Return lastControl
    End If
  End Function

  Private Shared Sub HookEventToLastControl(ByVal page As Page)
    Dim lastControl As Control = GetLastControl(page)
    ' PreRender runs parent-first in tree order, so this handler fires after earlier controls'
    ' PreRender, and scripts they register are included.
    AddHandler lastControl.PreRender, AddressOf WriteScriptsToPage
  End Sub

  Public Shared Sub WriteScriptsToPage(ByVal sender As Object, ByVal e As EventArgs)
    Dim scriptStorageKey As String = "KtClientScriptManager_Scripts"
    Dim page As Page = CType(sender, Control).Page
    If (HttpContext.Current.Items.Contains(scriptStorageKey)) Then
      Dim scriptArray As ArrayList = CType(HttpContext.Current.Items(scriptStorageKey), ArrayList)
      Dim sb As New StringBuilder()
      For i As Integer = 0 To scriptArray.Count - 1
        sb.Append(scriptArray(i) & vbCrLf)
      Next
      ' The page writes the combined text under one fixed key.
      page.RegisterClientScriptBlock(scriptStorageKey, sb.ToString())
    End If
  End Sub

End Class
#End Region
End Namespace
