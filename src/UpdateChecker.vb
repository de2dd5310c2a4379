Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows.Forms

Public Module UpdateChecker
	''' <summary>
	''' A single shared client serves every request, avoiding a new connection pool per check.
	''' </summary>
	Private ReadOnly Client As New HttpClient()
	''' <summary>
	''' These three properties are overwritten by every successful check, whether or not it finds an
	''' update, and are read afterwards by CheckAndInstall or any caller of CheckSilently.
	''' </summary>
	Public Property LatestVersion As String
	Public Property LatestSetupUrl As String
	Public Property LatestReleaseNotes As String

	''' <summary>
	''' An Async Sub cannot be awaited, and the empty Catch swallows network, JSON, version and URI
	''' errors, so failures are never reported.
	''' </summary>
	Public Async Sub CheckAndInstall(ByVal AppName As String, ByVal CurrentVersion As String, Optional Owner As Form = Nothing)
		Try
			Dim UpdateAvailable As Boolean = Await CheckForUpdateAsync(AppName, CurrentVersion)

			If UpdateAvailable Then
				Dim Message As String = $"A new version of {AppName} is available (v{LatestVersion})." & vbCrLf & vbCrLf & $"Release notes: {LatestReleaseNotes}" & vbCrLf & vbCrLf & "Download and install now?"
				Dim Result As DialogResult = MessageBox.Show(Owner, Message, $"{AppName} Update", MessageBoxButtons.YesNo, MessageBoxIcon.Information)

				If Result = DialogResult.Yes Then
					Dim SetupUri As New Uri(LatestSetupUrl)
					' A setup URL that does not use https ends the update without any message.
					If Not String.Equals(SetupUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
						Return
					End If
					' The file name comes from the URL path and is written into the temp folder,
					' replacing any file of the same name.
					Dim SetupPath As String = Path.Combine(Path.GetTempPath(), Path.GetFileName(SetupUri.LocalPath))
					Dim SetupBytes As Byte() = Await Client.GetByteArrayAsync(SetupUri)
					File.WriteAllBytes(SetupPath, SetupBytes)
					Dim psi As New ProcessStartInfo(SetupPath) With {.UseShellExecute = True}
					Process.Start(psi)
					' The app exits right after launching the installer, so the installer can run
					' without this process still open.
					Environment.Exit(0)
				End If
			End If
		Catch
		End Try
	End Sub

	Public Async Function CheckSilently(ByVal AppName As String, ByVal CurrentVersion As String) As Task(Of Boolean)
		Try
			Return Await CheckForUpdateAsync(AppName, CurrentVersion)
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Throws on HTTP failure, on a missing JSON property, or on a version string that Version
	''' cannot parse.
	''' </summary>
	Private Async Function CheckForUpdateAsync(ByVal AppName As String, ByVal CurrentVersion As String) As Task(Of Boolean)
		Dim LatestJsonUrl As String = $"https://updates.example/Updates/{AppName}.json"
		Dim UpdateJson As String = Await Client.GetStringAsync(LatestJsonUrl)

		Using JsonDoc As JsonDocument = JsonDocument.Parse(UpdateJson)
			Dim Root As JsonElement = JsonDoc.RootElement
			LatestVersion = Root.GetProperty("Version").GetString()
			LatestSetupUrl = Root.GetProperty("SetupUrl").GetString()
			LatestReleaseNotes = Root.GetProperty("ReleaseNotes").GetString() ' Fetch release notes
		End Using

		Dim LatestVer As New Version(LatestVersion)
		Dim CurrentVer As New Version(CurrentVersion)

		' Version compares each component numerically: "1.2.10" is greater than "1.2.9", while
		' "1.2" is less than "1.2.0".
		Return LatestVer > CurrentVer
	End Function
End Module
