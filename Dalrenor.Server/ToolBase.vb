' Shared helpers for classes that wrap a zipped command-line tool: unpack it beside its zip, run
' its executable with a timeout, and clear its log files. The self-referencing type parameter
' gives each derived tool its own shared logger and extraction lock, because shared fields exist
' once per constructed generic type.
Imports System.IO
Imports System.IO.Compression
Imports Jade.Logging

Friend MustInherit Class ToolBase(Of T As ToolBase(Of T))
	Private Const PROCESS_TIMEOUT As Integer = 300000		'5 minutes

	Protected Shared ReadOnly Log As ILog = LogManager.GetLogger(Of T)()

	Private Shared ReadOnly ExtractLock As New Object

#Region "Methods"
	Protected Shared Sub DeleteFiles(root As String, pattern As String)
		If Directory.Exists(root) Then
			' The debug check is read once, not per file. A missing folder means there is nothing
			' to delete.
			Dim isDebug As Boolean = Log.IsDebugEnabled

			For Each path As String In Directory.EnumerateFiles(root, pattern)
				File.Delete(path)

				If isDebug Then Log.DebugFormat("Deleted [{0}]", path)
			Next
		End If
	End Sub

	Protected Shared Sub ExtractTool(toolPath As String, toolName As String)
		' Extraction happens only when the folder is missing. It goes into a temporary folder that
		' is moved into place once complete, under a lock, so an existing folder is always whole.
		SyncLock ExtractLock
			If Not Directory.Exists(toolPath) Then
				Log.InfoFormat("Extracting {0} files ...", toolName)

				Dim zipPath As String = $"{toolPath}.ZIP"
				Dim tempPath As String = $"{toolPath}.tmp"

				' Clears a temporary folder left by an interrupted extraction, which would
				' otherwise make ExtractToDirectory fail.
				If Directory.Exists(tempPath) Then Directory.Delete(tempPath, True)
				ZipFile.ExtractToDirectory(zipPath, tempPath)
				Directory.Move(tempPath, toolPath)
			End If
		End SyncLock
	End Sub

	Protected Shared Function RunProcess(exePath As String, args As String, Optional safe As Boolean = False) As Integer
		Dim info As New ProcessStartInfo
		info.FileName = exePath
		' The working directory is the exe folder, so relative paths in args, such as the tools'
		' logs\ paths, resolve inside the tool folder.
		info.WorkingDirectory = Path.GetDirectoryName(exePath)
		info.Arguments = args
		info.UseShellExecute = False

		Using proc As New Process()

			proc.StartInfo = info
			proc.Start()

			' After a timeout the process is killed and waited on once more, so the call can block
			' for up to about 10 minutes before throwing.
			If Not proc.WaitForExit(PROCESS_TIMEOUT) Then
				proc.Kill()
				proc.WaitForExit(PROCESS_TIMEOUT)

				Throw New Exception("Command timed out.")
			End If

			If proc.ExitCode <> 0 Then
				Dim name As String = Path.GetFileNameWithoutExtension(info.FileName)
				Dim msg As String = $"{name} failed with exit code: {proc.ExitCode}"

				' With safe set, a non-zero code is logged and returned for the caller to
				' interpret, as PDDBX does; otherwise it is thrown.
				If safe Then
					Log.Warn(msg)
				Else
					Throw New Exception(msg)
				End If
			End If

			Return proc.ExitCode
		End Using
	End Function
#End Region

End Class
