' Configures an instance through the PDSEC command-line tool: local users and sysadmin rights,
' license key, local authentication, mail server and repository folder, plus clearing its
' per-instance logs. Each setter builds a command string and hands it to Execute. Execute extracts
' the tool if needed, appends the instance database, log file and quiet switches, and runs it so
' that a non-zero exit throws. User-supplied values that may hold quotes or backslashes go through
' EscapeArg first.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ProspectDirector.Core.Notifications

Friend NotInheritable Class PDSEC
	Inherits ToolBase(Of PDSEC)

	Private Const TOOL_NAME As String = "PDSEC"
	Private Const LICENSE_KEY As String = "YOUR-LICENSE-KEY"

#Region "Methods"
	Friend Shared Sub DeleteLogs(instanceID As String, platformRoot As String)
		Dim directory As String = Path.Combine(platformRoot, TOOL_NAME)
		directory = Path.Combine(directory, "logs")

		DeleteFiles(directory, $"{instanceID}*.txt")
	End Sub

	Friend Shared Sub AddLocalUser(instanceID As String, platformRoot As String, email As String, username As String, password As String)
		' Add user.
		Dim args As String = $"add user ""{EscapeArg(username)}"" ""{EscapeArg(email)}"" ""/password={EscapeArg(password)}"""
		' A non-zero exit throws here, so the sysadmin grant below runs only after the user was
		' added.
		Execute(instanceID, platformRoot, args)

		' Make user a Sysadmin.
		args = $"add sysadmin ""{EscapeArg(username)}"""
		Execute(instanceID, platformRoot, args)
	End Sub

	Friend Shared Sub SetLicenseKey(instanceID As String, platformRoot As String, settings As Settings)
		Dim args As String = $"set license-key ""{LICENSE_KEY}"""

		Execute(instanceID, platformRoot, args)
	End Sub

	Friend Shared Sub SetLocalAuth(instanceID As String, platformRoot As String, settings As Settings)
		Dim args As String = $"set auth local /app={instanceID} ""/site={settings.WebSiteName}"""

		Execute(instanceID, platformRoot, args)
	End Sub

	Friend Shared Sub SetMailSettings(instanceID As String, platformRoot As String)
		Dim msSettings As MailServerSettings = MailServerSettings.Load

		' With no mail server configured, the tool is not called at all.
		If String.IsNullOrWhiteSpace(msSettings.Server) Then Return

		Dim args As String = $"set mail ""/server={msSettings.Server}"" /port={msSettings.Port} /ssl={msSettings.UseSSL} /timeout={msSettings.Timeout} ""/username={EscapeArg(msSettings.Username)}"" ""/password={EscapeArg(msSettings.Password)}"" ""/from={msSettings.From}"" ""/reply={msSettings.ReplyTo}"""

		Execute(instanceID, platformRoot, args)
	End Sub

	Friend Shared Sub SetRepositoryPath(instanceID As String, platformRoot As String, settings As Settings)
		Dim repositoryPath As String = Path.Combine(settings.RepositoriesRootPath, instanceID)
		' The folder RepositoriesRootPath\instanceID is created before the tool is given its path.
		Directory.CreateDirectory(repositoryPath)

		Dim args As String = $"set repo ""{repositoryPath}"""

		Execute(instanceID, platformRoot, args)
	End Sub
#End Region

#Region "Support Methods"
	Private Shared Function Execute(instanceID As String, platformRoot As String, args As String) As Integer
		Dim toolPath As String = Path.Combine(platformRoot, TOOL_NAME)

		ExtractTool(toolPath, TOOL_NAME)

		Dim exePath As String = Path.Combine(toolPath, $"{TOOL_NAME}.EXE")
		args = $"{args} /db={instanceID} /log=logs\{instanceID}.txt /q"

		Return RunProcess(exePath, args)
	End Function

	''' <summary>
	''' Escapes a value for a double-quoted Windows command-line argument. Backslashes before a
	''' quote are doubled and the quote itself is escaped, so a\"b becomes a\\\"b. Trailing
	''' backslashes are doubled so they cannot escape the closing quote, so C:\x\ becomes C:\x\\.
	''' </summary>
	Private Shared Function EscapeArg(value As String) As String
		' Nothing passes through unchanged and shows up as empty text in the interpolated
		' argument.
		If value Is Nothing Then Return value

		value = Regex.Replace(value, "(\\*)""", "$1$1\""")
		Return Regex.Replace(value, "(\\+)$", "$1$1")
	End Function
#End Region

End Class
