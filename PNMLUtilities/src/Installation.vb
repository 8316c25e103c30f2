' Locates files and directories relative to the running assembly and reports build metadata.
' FullPathToFile and FullPathToDirectory share fullPathTo, which takes an existence predicate so
' that one search serves both. FullPathToInstalledFile uses existingFileRelativeTo, a narrower
' search that climbs only out of build output folders. Version gives major.minor, adding "b" and
' the build number while IsBeta holds.
Imports System.IO

Public Module Installation

	''' <summary>
	''' The full path to the target file
	''' </summary>
	Public ReadOnly Property FullPathToFile(ByVal fileName As String) As String
		Get
			Return fullPathTo(fileName, AddressOf fileExists)
		End Get
	End Property


	Public ReadOnly Property FullPathToDirectory(ByVal dirName As String) As String
		Get
			Return fullPathTo(dirName, AddressOf directoryExists)
		End Get
	End Property

	Private Delegate Function StringPredicate(ByVal str As String) As Boolean


	Private ReadOnly Property existingFileRelativeTo(ByVal fileName As String, ByVal fullPath As String) As String
		Get
			Dim s As String
			Dim f As String

			s = fullPath + "\" + fileName
			If File.Exists(s) Then Return s
			f = Path.GetFileName(fullPath)
			' Climbing stops at the first folder not named Release, Debug, obj or bin. For an
			' assembly in ...\proj\bin\Debug, the search checks Debug, then bin, then proj, and a
			' miss at proj returns "".
			If f <> "Release" AndAlso f <> "Debug" AndAlso f <> "obj" AndAlso f <> "bin" Then Return ""
			If fullPath = Path.GetDirectoryName(fullPath) Then Return ""
			Return existingFileRelativeTo(fileName, Path.GetDirectoryName(fullPath))
		End Get
	End Property


	Public ReadOnly Property FullPathToInstalledFile(ByVal fileName As String) As String
		Get
			Return existingFileRelativeTo(fileName, Path.GetDirectoryName( _
				System.Reflection.Assembly.GetExecutingAssembly.Location))
		End Get
	End Property


	Public ReadOnly Property BuildTime() As System.DateTime
		Get
			Dim t As New System.DateTime(2007, 10, 31)
			Return t
		End Get
	End Property


	Public ReadOnly Property IsBeta() As Boolean
		Get
			Return True
		End Get
	End Property


	Public ReadOnly Property Version() As String
		Get
			Dim v As New System.Version("2.0.13")
			If Not IsBeta Then
				Return v.Major & "." & v.Minor
			Else
				Return v.Major & "." & v.Minor & "b" & v.Build
			End If
		End Get
	End Property


	Private Function fileExists(ByVal str As String) As Boolean

		Return File.Exists(str)

	End Function


	Private Function directoryExists(ByVal str As String) As Boolean

		Return Directory.Exists(str)

	End Function


	Private ReadOnly Property fullPathTo(ByVal fileName As String, ByVal crit As StringPredicate) As String
		Get
			Dim p As String
			Dim i As String
			Dim d As DirectoryInfo

			' Searches from the calling assembly's folder up to the root. At each level every
			' immediate subfolder is tried before the folder itself, so a match one level down
			' beats one higher up. If nothing matches, it throws InstallationException.
			p = System.Reflection.Assembly.GetCallingAssembly.Location
			d = Directory.GetParent(p)
			While Not d Is Nothing
				For Each di As DirectoryInfo In d.GetDirectories
					i = di.FullName + "\" + fileName
					If crit(i) Then Return i
				Next
				i = d.FullName + "\" + fileName
				If crit(i) Then Return i
				d = Directory.GetParent(d.FullName)
			End While
			Throw New InstallationException( _
				fileName + " could not be found relative to the application's location")
		End Get
	End Property

End Module
