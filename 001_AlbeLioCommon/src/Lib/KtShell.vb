' Runs a list of candidate executables with one shared argument string and returns the standard
' output of the first that runs. Commands are tried in order only until one starts. The started
' process is given TimeOut seconds, and then its stdout, stderr or timeout decides the outcome,
' with no later command tried. Failure text is collected as messages from the Shell resource
' dictionary and passed to SetError. executedCommand records which command produced output, for
' GetExecutedCommand.
Imports Microsoft.Win32

Namespace [Lib]

	Partial Public Class KtShell
		Inherits KtGenericLib
		Public Overrides ReadOnly Property LibID() As String
			Get
				Return "Shell"
			End Get
		End Property

		Private commands() As String
		Private arguments() As String
		''' <summary>
		''' Cleared at the start of each Execute and set only when a command returns non-empty
		''' output, so after a failure it is "".
		''' </summary>
		Private executedCommand As String = ""

		''' <summary>
		''' In seconds. It is multiplied by 1000 for WaitForExit and passed into the timeout
		''' message.
		''' </summary>
		Private TimeOut As Integer = 20


		Public Function Execute(ByRef commands() As String, ByRef args() As String) As String
			executedCommand = ""
			SetCommands(commands)
			SetArguments(args)
			Dim errMsg As String = ""
			Dim errd As String = ""
			Dim i As Integer
			Dim noneExited As Boolean = True
			' A command that fails to start only adds a message, and the loop moves on to the next
			' one.
			For i = 0 To commands.Length - 1
				Dim startInfo As New ProcessStartInfo
				startInfo.FileName = commands(i).Trim()
				startInfo.Arguments = GetArguments().Trim()
				startInfo.UseShellExecute = False
				startInfo.RedirectStandardOutput = True
				startInfo.RedirectStandardError = True
				startInfo.CreateNoWindow = True
				Dim errCommand As String = commands(i).Trim() & " " & GetArguments().Trim()
				Dim objProcess As New System.Diagnostics.Process()
				objProcess.StartInfo = startInfo
				Dim canExecute As Boolean = True
				Try
					objProcess.Start()
				Catch ex As Exception
					Dim errArgs(1) As String
					errArgs(0) = errCommand
					errArgs(1) = ex.Message
					errMsg &= KtResources.GetResource("ASP_SHELL_TRY_EXEC_ERROR_D", "Shell", errArgs)
					canExecute = False
				End Try
				If canExecute Then
					' Both streams are read while the command runs, so output larger than the pipe
					' buffer does not block it.
					Dim outRead As System.Threading.Tasks.Task(Of String) = objProcess.StandardOutput.ReadToEndAsync()
					Dim errRead As System.Threading.Tasks.Task(Of String) = objProcess.StandardError.ReadToEndAsync()
					' WaitForExit returns False when the time runs out. The process is then
					' killed, and its output is ignored.
					Dim exited As Boolean = objProcess.WaitForExit(TimeOut * 1000)
					If Not exited Then
						objProcess.Kill()
						errd = KtResources.GetResource("ASP_SHELL_EXEC_TERMINATE", "Shell")
						Dim errArgs(1) As String
						errArgs(0) = errCommand
						errArgs(1) = TimeOut
						errMsg &= KtResources.GetResource("ASP_SHELL_EXEC_TERMINATE_D", "Shell", errArgs)
					Else
						' Set as soon as any process exits within the time limit, even if it
						' printed nothing.
						noneExited = False
						Dim output As String = outRead.Result
						If output <> "" Then
							executedCommand = commands(i).Trim()
							objProcess.Close()
							Return output
						Else
							' Stderr is checked only when stdout was empty, so a command that
							' writes to both still succeeds.
							Dim errorOutput As String = errRead.Result
							If errorOutput <> "" Then
								errd = KtResources.GetResource("ASP_SHELL_EXEC_ERROR", "Shell")
								Dim errArgs(1) As String
								errArgs(0) = errCommand
								errArgs(1) = errorOutput
								errMsg &= KtResources.GetResource("ASP_SHELL_EXEC_ERROR_D", "Shell", errArgs)
							End If
						End If
					End If
					objProcess.Close()
					' Reached by the first command that started, whatever its result, so the
					' remaining commands are never tried.
					Exit For
				End If
			Next i
			' If errd is empty and noneExited is still True, no command could be started, or the
			' list was empty. The collected start errors are then nested into one message. If errd
			' is empty and a process exited without any output, no error is set and "" is
			' returned.
			If errd = "" Then
				If noneExited Then
					errd = KtResources.GetResource("ASP_SHELL_NOCMD_EXEC_OK", "Shell")
					Dim errArgs(0) As String
					errArgs(0) = errMsg
					errMsg = KtResources.GetResource("ASP_SHELL_NOCMD_EXEC_OK_D", "Shell", errArgs)
					SetError("%s", New String() {errd}, New String() {errMsg})
				End If
			Else
				SetError("%s", New String() {errd}, New String() {errMsg})
			End If
			Return ""
		End Function

		Public Function GetExecutedCommand() As String
			Return executedCommand
		End Function

		''' <summary>
		''' The elements are joined with single spaces exactly as given, and no quoting is added.
		''' </summary>
		Private Function GetArguments() As String
			Return String.Join(" ", arguments)
		End Function

		Private Sub SetArguments(ByRef args() As String)
			arguments = args
		End Sub

		Private Sub SetCommands(ByRef commands() As String)
			Me.commands = commands
		End Sub

	End Class
End Namespace
