Option Strict On
Option Explicit On

Imports System.Net.Http
Imports Microsoft.Win32

''' <summary>
''' Lightweight update awareness. We make at most one small GET of a version file
''' per day, in the background, and only write the latest version string to the
''' registry. The announcement (a dialog) happens inside a NotifyIfAvailable() call.
''' </summary>
Public NotInheritable Class UpdateChecker

    Private Const RegistryPath As String = "Software\BestLinkManager\Update"
    Public Const DownloadUrl As String = "https://updates.example/download"

    ' Plain text holding just the latest version number, e.g. 2.0.15.
    Private Shared ReadOnly VersionUrl As String =
        If(Environment.GetEnvironmentVariable("BESTLINKMANAGER_VERSION_URL"),
           "https://updates.example/install/VERSION")

    Private Shared ReadOnly CheckInterval As TimeSpan = TimeSpan.FromDays(1)

    ''' <summary>
    ''' Only shared members are used, so no instances are created.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function InstalledVersion() As String
        Dim fileVersion = GetType(UpdateChecker).Assembly.
            GetCustomAttributes(GetType(System.Reflection.AssemblyFileVersionAttribute), False).
            Cast(Of System.Reflection.AssemblyFileVersionAttribute)().
            Select(Function(a) a.Version).FirstOrDefault()
        Return String.Join(".", (If(fileVersion, "")).Split(New Char() {"."c}).Take(3))
    End Function

    ' The latest version we know about, but only if it's newer than what's installed.
    Public Shared Function AvailableVersion() As String
        Dim latest = ReadValue("LatestVersion")
        ' A missing or unparsable registry value makes IsNewer false, so this returns Nothing.
        Return If(IsNewer(latest, InstalledVersion()), latest, Nothing)
    End Function

    ' Fire-and-forget daily refresh. Never throws.
    Public Shared Sub CheckInBackground()
        ' Skip the check if the last one was made within the check interval.
        Dim last As DateTime
        ' RoundtripKind keeps the UTC marker written by the "o" format; a missing or unreadable
        ' timestamp fails to parse, so the check runs.
        If DateTime.TryParse(ReadValue("LastCheckUtc"), Nothing, Globalization.DateTimeStyles.RoundtripKind, last) AndAlso
           DateTime.UtcNow - last.ToUniversalTime() < CheckInterval Then Return
        ' Not awaited; CheckWithServerAsync catches its own exceptions.
        System.Threading.Tasks.Task.Run(AddressOf CheckWithServerAsync)
    End Sub

    ' Call this on the UI thread.
    ' Shows a dialog once per found version, and only if an update truly exists.
    Public Shared Sub NotifyIfAvailable()
        Try
            Dim available = AvailableVersion()
            If available Is Nothing OrElse ReadValue("NotifiedVersion") = available Then Return
            ' Stored before the dialog, so each version is announced once, even if the user
            ' answers No.
            WriteValue("NotifiedVersion", available)
            If MessageBox.Show(
                "Best Link Manager " & available & " is available. You have version " & InstalledVersion() & "." & vbCrLf & vbCrLf &
                "Open the Download page now? Your license carries over; just close Word before running the installer." & vbCrLf & vbCrLf &
                "(You can also find it later under License.)",
                "Best Link Manager", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = DialogResult.Yes Then
                OpenDownloadPage()
            End If
        Catch ex As Exception
            ' Never let update UX break the add-in.
        End Try
    End Sub

    Public Shared Sub OpenDownloadPage()
        Try
            Process.Start(DownloadUrl)
        Catch ex As Exception
            MessageBox.Show("Visit " & DownloadUrl & " to download the latest version.",
                            "Best Link Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Shared Function IsNewer(candidate As String, current As String) As Boolean
        Dim c As Version = Nothing, i As Version = Nothing
        ' Comparison is numeric per part, so 2.0.10 is newer than 2.0.9; an unparsable side gives
        ' False.
        Return Version.TryParse(candidate, c) AndAlso Version.TryParse(current, i) AndAlso c > i
    End Function


    ''' <summary>
    ''' A missing key gives Nothing through the null check, as does any registry error.
    ''' </summary>
    Private Shared Function ReadValue(name As String) As String
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RegistryPath)
                Return TryCast(key?.GetValue(name), String)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Sub WriteValue(name As String, value As String)
        Try
            Using key = Registry.CurrentUser.CreateSubKey(RegistryPath)
                key.SetValue(name, value)
            End Using
        Catch ex As Exception
            ' best effort
        End Try
    End Sub

    Private Shared Async Function CheckWithServerAsync() As System.Threading.Tasks.Task
        Try
            ' Record the check time first, so an unreachable host is not retried
            ' before the check interval has passed.
            WriteValue("LastCheckUtc", DateTime.UtcNow.ToString("o"))
            ' The Or adds TLS 1.2 without dropping protocols already enabled, for the whole
            ' process.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.ServicePointManager.SecurityProtocol Or
                System.Net.SecurityProtocolType.Tls12
            Using http As New HttpClient()
                http.Timeout = TimeSpan.FromSeconds(20)
                ' Fetch the version file.
                Dim latest = (Await http.GetStringAsync(VersionUrl).ConfigureAwait(False)).Trim().TrimStart(ChrW(&HFEFF))
                Dim parsed As Version = Nothing
                ' Only parsable text is stored, so server content never reaches AvailableVersion
                ' unchecked.
                If Version.TryParse(latest, parsed) Then WriteValue("LatestVersion", latest)
            End Using
        Catch ex As Exception
            ' Best effort only; must never surface an error to the user.
        End Try
    End Function
End Class
