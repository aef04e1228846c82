' Runs the PDDBX command-line tool to install or upgrade one instance database, and clears that
' tool's per-instance logs. Execute unpacks the tool if needed and runs it quietly with the
' instance ID and a log file. The exit code is returned instead of thrown, and Install and Upgrade
' turn any non-zero code into an exception.
Imports System.IO

Friend NotInheritable Class PDDBX
	Inherits ToolBase(Of PDDBX)

	Private Const TOOL_NAME As String = "PDDBX"

	''' <summary>
	''' Only OK counts as success.
	''' </summary>
	Private Enum DBX_ExitCode
		OK = 0                          ' Success
		Exception = 1                   ' An exception occurred
		VersionNotSupported = 2         ' This version cannot be upgraded
		AuditDatabaseNotFound = 3       ' Audit database not found
		UserAborted = 4                 ' User aborted operation
	End Enum

#Region "Methods"
	Friend Shared Sub DeleteLogs(instanceID As String, platformRoot As String)
		Dim directory As String = Path.Combine(platformRoot, TOOL_NAME)
		directory = Path.Combine(directory, "logs")

		DeleteFiles(directory, $"{instanceID}*.txt")
	End Sub

	Friend Shared Sub Install(instanceID As String, platformRoot As String)
		Dim exitCode As Integer = Execute(instanceID, platformRoot)

		If exitCode <> DBX_ExitCode.OK Then
			Throw New Exception("Database install failed.")
		End If
	End Sub

	Friend Shared Sub Upgrade(instanceID As String, platformRoot As String)
		Dim exitCode As Integer = Execute(instanceID, platformRoot)

		If exitCode <> DBX_ExitCode.OK Then
			' Only VersionNotSupported (2) gets its own message; 1, 3, 4 and any other non-zero
			' code share the generic one.
			If exitCode = DBX_ExitCode.VersionNotSupported Then
				Throw New Exception("This version cannot be upgraded.")
			Else
				Throw New Exception("Database upgrade failed.")
			End If
		End If
	End Sub
#End Region

#Region "Support Methods"
	Private Shared Function Execute(instanceID As String, platformRoot As String) As Integer
		Dim toolPath As String = Path.Combine(platformRoot, TOOL_NAME)

		ExtractTool(toolPath, TOOL_NAME)

		Dim exePath As String = Path.Combine(toolPath, $"{TOOL_NAME}.EXE")
		' The log path is relative, and RunProcess sets the working directory to the tool folder,
		' so logs land in platformRoot\PDDBX\logs, the folder DeleteLogs clears.
		Dim args As String = $"/db={instanceID} /log=logs\{instanceID}.txt /q"

		Return RunProcess(exePath, args, True)
	End Function
#End Region

End Class
