Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Made-up packages to upload: a platform package holds the tool stand-ins zipped as PDDBX.ZIP and
''' PDSEC.ZIP beside VeldemexPlatform.zip; a plugin package holds a plugin's files.
''' </summary>
Public Module Packages

	''' <summary>
	''' rwxr-xr-x, as the tools need to run once extracted.
	''' </summary>
	Private Const EXECUTABLE As Integer = &H81ED0000

	''' <summary>
	''' A platform package of a version whose PDDBX upgrades databases from minDatabaseVersion on.
	''' </summary>
	Public Sub MakePlatformPackage(filePath As String, version As String, minDatabaseVersion As String)
		Using package As ZipArchive = ZipFile.Open(filePath, ZipArchiveMode.Create)
			AddZip(package, "PDDBX.ZIP", {"PDDBX.EXE", File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "PDDBX.EXE"))}, {"version.txt", $"{version} {minDatabaseVersion}"})
			AddZip(package, "PDSEC.ZIP", {"PDSEC.EXE", File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "PDSEC.EXE"))})
			AddZip(package, "VeldemexPlatform.zip",
				{"web.config", "<configuration><connectionStrings><add name=""visiv"" connectionString="""" /><add name=""pddb"" connectionString="""" /></connectionStrings></configuration>"},
				{"default.htm", $"<h1>Platform {version}</h1>"},
				{"licenses/platform.xml", $"<license product=""platform"" version=""{version}"" />"})
		End Using
	End Sub

	''' <summary>
	''' A plugin package for the plugin type whose code is given.
	''' </summary>
	Public Sub MakePluginPackage(filePath As String, code As String)
		Using package As ZipArchive = ZipFile.Open(filePath, ZipArchiveMode.Create)
			AddFiles(package, {"bin/" & code & ".dll", code}, {"licenses/" & code & ".xml", $"<license product=""{code}"" />"})
		End Using
	End Sub

	Private Sub AddZip(package As ZipArchive, name As String, ParamArray files()() As String)
		Using stream As Stream = package.CreateEntry(name).Open()
			Using inner As New ZipArchive(stream, ZipArchiveMode.Create)
				AddFiles(inner, files)
			End Using
		End Using
	End Sub

	Private Sub AddFiles(archive As ZipArchive, ParamArray files()() As String)
		For Each file As String() In files
			Dim entry As ZipArchiveEntry = archive.CreateEntry(file(0))
			If file(0).EndsWith(".EXE") Then entry.ExternalAttributes = EXECUTABLE
			Using writer As New StreamWriter(entry.Open())
				writer.Write(file(1))
			End Using
		Next
	End Sub

End Module
