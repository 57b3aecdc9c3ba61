' Stand-in for the maker's library LibLorbetoWin: only what RMP3 calls.
Imports System.IO
Imports System.Windows.Forms

Public Module Globals
    Public RunningAsExe As Boolean
End Module

Public Class clsFindSettingsFolder
    Public Function FindSettingsFolder(FileName As String, Flag As Boolean) As String
        Dim ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
        If File.Exists(Path.Combine(ProgramFolder, FileName)) Then Return ProgramFolder
        Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), Application.ProductName)).FullName
    End Function
End Class

Public Module cSettings
    Friend Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub LoadSettings(SettingsFile As String)
        Values.Clear()
        For Each Line In File.ReadAllLines(SettingsFile)
            If Line.Contains("=") Then Values(Line.Split("="c)(0).Trim) = Line.Substring(Line.IndexOf("=") + 1).Trim
        Next
    End Sub

    Public Sub SaveSettings(SettingsFile As String)
        File.WriteAllLines(SettingsFile, Values.Select(Function(Setting) Setting.Key & "=" & Setting.Value))
    End Sub

    Public Function sGet(Name As String, DefaultValue As String) As String
        Return If(Values.ContainsKey(Name), Values(Name), DefaultValue)
    End Function
End Module

Public Module cLog
    Dim LogFile As String = "log.txt"

    Public Sub OverrideLogFilename(Filename As String)
        LogFile = Filename
    End Sub

    Public Sub LogEvent(Message As String)
        File.AppendAllText(LogFile, Now & " " & Message & vbLf)
    End Sub

    Public Sub AddAction(Message As String)
        LogEvent(Message)
    End Sub

    Public Sub AddAction(ex As Exception, Method As Reflection.MethodBase)
        LogEvent(Method.Name & ": " & ex.ToString)
    End Sub
End Module

Public Module cFile
    Public Sub MkMissingDir(Folder As String)
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub RunFile(Filename As String)
        Process.Start(Filename)
    End Sub
End Module

Public Module cDelay
    Public Sub Delay(Seconds As Integer)
        Threading.Thread.Sleep(Seconds * 1000)
    End Sub
End Module

Public Module cWWW
    Public Function GenVersionLink(ProgName As String, Beta As Boolean) As String
        Return SiteLink(ProgName, Beta) & ".ver"
    End Function

    Public Function GenDetailsLink(ProgName As String, Beta As Boolean) As String
        Return SiteLink(ProgName, Beta) & ".txt"
    End Function

    Private Function SiteLink(ProgName As String, Beta As Boolean) As String
        Return cSettings.sGet("UpdateSite", "http://localhost:8080/") & ProgName & If(Beta, "Beta", "")
    End Function
End Module

Public Class frmUpdater
    Inherits Form

    Public Event NewVersionAvailable(VersionString As String)
    Public Event Status(Message As String)
    Public Event InstallFile(SaveToFolder As String, UpdateFilename As String)
    Public Event Finished()

    Public Sub New(InstallWithoutAsking As Boolean)
    End Sub

    Public ReadOnly Property NoAutoCheck As Boolean = cSettings.sGet("NoAutoCheck", False)

    Public Function DoCheckNow() As Boolean
        Return cSettings.sGet("LastUpdateCheck", "") <> Today.ToString("yyyy-MM-dd")
    End Function

    Public Sub CheckForUpdate(SuppressForm As Boolean, VersionLink As String, DetailsLink As String, Filename As String, SaveToFolder As String, CurrentVersion As String, ProductName As String)
        Try
            cSettings.Values("LastUpdateCheck") = Today.ToString("yyyy-MM-dd")
            Using Web As New Net.WebClient
                Dim Latest As New Version(Web.DownloadString(VersionLink).Trim)
                If Latest <= New Version(CurrentVersion) Then
                    RaiseEvent Status(ProductName & " is up to date.")
                    Exit Sub
                End If
                Dim VersionString As String = ProductName & " " & Latest.ToString
                RaiseEvent NewVersionAvailable(VersionString)
                If SuppressForm Then Exit Sub
                If MessageBox.Show(Web.DownloadString(DetailsLink), VersionString & ": download and install on exit?", MessageBoxButtons.OKCancel) = DialogResult.OK Then
                    Web.DownloadFile(New Uri(New Uri(VersionLink), Filename), Path.Combine(SaveToFolder, Filename))
                    RaiseEvent InstallFile(SaveToFolder, Filename)
                    RaiseEvent Status(VersionString & " downloaded: it installs on exit.")
                End If
            End Using
        Catch ex As Exception
            RaiseEvent Status("Update check failed: " & ex.Message)
        Finally
            RaiseEvent Finished()
        End Try
    End Sub
End Class
