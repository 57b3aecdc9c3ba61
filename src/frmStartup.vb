Imports SJRMP4.RMPLibrary
Imports LibLorbetoWin
Imports LibLorbetoWin.Globals
Imports System.IO
Imports System.Reflection

''' <summary>
''' Hidden form that starts the component, relays its save, shutdown and update events, and launches
''' a downloaded update when the program exits.
''' </summary>
Public Class frmStartup
    Const ProgName As String = "RMP3"

    WithEvents RMP As clsComponent
    WithEvents Updater As frmUpdater

    ''' <summary>
    ''' Path of a downloaded update, set by Updater_InstallFile; empty means nothing runs at
    ''' shutdown.
    ''' </summary>
    Dim RunOnExit As String

    Private Sub frmStartup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Find the settings folder.
        Dim SettingsFolder As String = New clsFindSettingsFolder().FindSettingsFolder("Rmp.ini", False)
        ' SettingsFile is the shared module field that RMP_SaveSettings later writes back to.
        SettingsFile = Path.Combine(SettingsFolder, "Rmp.ini")

        RunningAsExe = True

        Try
            ' Failures here and in LoadSettings are swallowed, so startup continues.
            cLog.OverrideLogFilename(Path.Combine(SettingsFolder, "log.txt"))
        Catch ex As Exception
        End Try
        Try
            cSettings.LoadSettings(SettingsFile)
        Catch ex As Exception
        End Try
        cLog.LogEvent("RMP3 startup")
        Try
            ' If the settings have no Datapath, data lives beside Rmp.ini in the settings folder.
            DataPath = cSettings.sGet("Datapath", SettingsFolder)
            Try
                cFile.MkMissingDir(DataPath)
            Catch ex As Exception
            End Try
            RMP = New clsComponent
            RMP.Startup(DataPath, True, SettingsFile)
            Updater = New frmUpdater(False)
            RMP.DisableMail()
            RMP.ShowReminders()
            ' With SilentStart set, only reminders appear and the main window stays hidden.
            If cSettings.sGet("SilentStart", False) = False Then RMP.ShowMain()
            ' The timer starts only after RMP and Updater both exist, because its tick uses
            ' Updater; if any step above throws, automatic update checks never run.
            TimerUpdate.Enabled = True
        Catch ex As Exception
            cLog.AddAction(ex, MethodInfo.GetCurrentMethod)
        End Try
        ' The form stays invisible and serves as the host for the component's events.
        Visible = False

    End Sub


    ' Code to handle RMP events - saving settings and exiting.

    Private Sub RMP_SaveSettings() Handles RMP.SaveSettings
        cSettings.SaveSettings(SettingsFile)
    End Sub

    Private Sub RMP_ShutDownRMP() Handles RMP.ShutDownRMP
        Try
            RMP.ShutDown()
        Catch ex As Exception
            cLog.AddAction(ex, MethodInfo.GetCurrentMethod)
        End Try

        Try
            ' Runs the update saved by Updater_InstallFile, then pauses briefly before End
            ' terminates the process.
            If Not RunOnExit = "" Then
                cFile.RunFile(RunOnExit)
                cDelay.Delay(1)
            End If
        Catch ex As Exception
            cLog.AddAction(ex, MethodInfo.GetCurrentMethod)
        End Try

        End
    End Sub

    ' Code to check for updates

    Private Sub RMP_CheckForUpdate(ByVal SuppressForm As Boolean, ByVal Beta As Boolean) Handles RMP.CheckForUpdate
        cLog.AddAction("Component is checking for update")
        CheckForUpdate(SuppressForm, Beta)
    End Sub

    Private Sub TimerUpdate_Tick(sender As Object, e As EventArgs) Handles TimerUpdate.Tick
        ' Disabling the timer first makes the automatic check run at most once per session.
        TimerUpdate.Enabled = False
        If Updater.NoAutoCheck Then Exit Sub
        If Updater.DoCheckNow() Then
            CheckForUpdate(True, False)
        End If
    End Sub

    Private Sub CheckForUpdate(ByVal SuppressForm As Boolean, ByVal Beta As Boolean)
        ' Auto refresh stays off until Updater_Finished turns it back on.
        RMP.DisableAutoRefresh()
        Dim VersionLink As String = cWWW.GenVersionLink(ProgName, Beta)
        Dim DetailsLink As String = cWWW.GenDetailsLink(ProgName, Beta)
        Dim Filename As String
        ' Beta and release updates download under different file names.
        If Beta Then
            Filename = "RMP3BetaUpd.exe"
        Else
            Filename = "RMP3Upd.exe"
        End If
        Updater.CheckForUpdate(SuppressForm, VersionLink, DetailsLink, Filename, DataPath, My.Application.Info.Version.ToString, My.Application.Info.ProductName)

    End Sub

    Private Sub Updater_NewVersionAvailable(ByVal VersionString As String) Handles Updater.NewVersionAvailable
        RMP.ShowOnStatus(VersionString & " is available. Click here for details.")
    End Sub

    Public Sub Updater_Finished() Handles Updater.Finished
        RMP.EnableAutoRefresh()
        cLog.LogEvent("Updater has finished.")
    End Sub

    Public Sub Updater_Status(ByVal Message As String) Handles Updater.Status
        RMP.ShowOnStatus(Message)
    End Sub
    Public Sub Updater_InstallFile(ByVal SaveToFolder As String, ByVal UpdateFilename As String) Handles Updater.InstallFile
        ' Only records the path; the file runs in RMP_ShutDownRMP.
        RunOnExit = Path.Combine(SaveToFolder, UpdateFilename)
    End Sub

End Class
