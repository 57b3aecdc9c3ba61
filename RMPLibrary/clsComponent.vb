Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

' The RMP component: reminders from Reminders.txt and the main window.
Public Class clsComponent
    Public Event SaveSettings()
    Public Event ShutDownRMP()
    Public Event CheckForUpdate(SuppressForm As Boolean, Beta As Boolean)

    ''' <summary>
    ''' Starts empty, so ShowReminders and NewWindow still work when Reminders.txt does not exist.
    ''' </summary>
    Dim Reminders As String() = {}
    ''' <summary>
    ''' Holds indexes into Reminders, not the text. HashSet.Add returns False for an index it
    ''' already holds, so each due line appears in a Reminders window only once per run.
    ''' </summary>
    ReadOnly ShownReminders As New HashSet(Of Integer)
    ''' <summary>
    ''' Every form made by NewWindow goes here, so ShutDown can close them together.
    ''' </summary>
    ReadOnly Windows As New List(Of Form)
    Dim MailEnabled As Boolean = True
    ''' <summary>
    ''' Set by ShutDown before it closes the windows, so closing the main window then does not raise
    ''' SaveSettings and ShutDownRMP.
    ''' </summary>
    Dim ShuttingDown As Boolean
    WithEvents MainWindow As Form
    WithEvents StatusLine As New ToolStripStatusLabel("Ready")
    ''' <summary>
    ''' 60000 ms means ShowReminders runs once a minute while the timer is started.
    ''' </summary>
    WithEvents AutoRefresh As New Timer With {.Interval = 60000}

    Public Sub Startup(DataPath As String, RunningAsExe As Boolean, SettingsFile As String)
        Dim RemindersFile As String = Path.Combine(DataPath, "Reminders.txt")
        If File.Exists(RemindersFile) Then Reminders = File.ReadAllLines(RemindersFile)
        ' The main window lists every line of the file, including lines without a date.
        MainWindow = NewWindow("RMP", Reminders)
        Dim Menu As New MenuStrip
        Menu.Items.Add("Check for update", Nothing, Sub() RaiseEvent CheckForUpdate(False, False))
        Menu.Items.Add("Check for beta", Nothing, Sub() RaiseEvent CheckForUpdate(False, True))
        Dim Status As New StatusStrip
        Status.Items.Add(StatusLine)
        ' NewWindow added the ListBox first, so the controls are ListBox, menu and status strip at
        ' indexes 0, 1 and 2. The tests look up the status strip by index 2.
        MainWindow.Controls.AddRange({Menu, Status})
        EnableAutoRefresh()
    End Sub

    Private Function NewWindow(Title As String, Lines As String()) As Form
        Dim Window As New Form With {.Text = Title, .Width = 500}
        Dim List As New ListBox With {.Dock = DockStyle.Fill}
        List.Items.AddRange(Lines)
        Window.Controls.Add(List)
        Windows.Add(Window)
        Return Window
    End Function

    ' Shows the reminders that have fallen due since the last call.
    Public Sub ShowReminders()
        Dim Due As New List(Of String)
        For Index = 0 To Reminders.Length - 1
            Dim DueTime As Date
            ' Only the first 16 characters are parsed. "2000-01-01 09:00 Due" gives "2000-01-01
            ' 09:00", which parses and is past. "No date" fails to parse and is skipped.
            ' ShownReminders.Add comes last, and AndAlso stops at the first False, so a future
            ' reminder is not marked as shown before it falls due.
            If Date.TryParseExact(Left(Reminders(Index), 16), "yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture, DateTimeStyles.None, DueTime) AndAlso DueTime <= Now AndAlso ShownReminders.Add(Index) Then Due.Add(Reminders(Index))
        Next
        ' No window opens when nothing new has fallen due.
        If Due.Count > 0 Then NewWindow("Reminders", Due.ToArray).Show()
    End Sub

    Public Sub ShowMain()
        MainWindow.Show()
    End Sub

    Public Sub ShowOnStatus(Message As String)
        StatusLine.Text = Message
    End Sub

    Public Sub EnableAutoRefresh()
        AutoRefresh.Start()
    End Sub

    Public Sub DisableAutoRefresh()
        AutoRefresh.Stop()
    End Sub

    Public Sub DisableMail()
        MailEnabled = False
    End Sub

    Public Sub ShutDown()
        ShuttingDown = True
        DisableAutoRefresh()
        ' Closing the main window here raises FormClosed, which ShuttingDown turns into an early
        ' exit.
        For Each Window In Windows
            Window.Close()
        Next
    End Sub

    Private Sub AutoRefresh_Tick() Handles AutoRefresh.Tick
        ShowReminders()
    End Sub

    Private Sub StatusLine_Click() Handles StatusLine.Click
        RaiseEvent CheckForUpdate(False, False)
    End Sub

    ' Closing the main window asks the program to save its settings and exit.
    Private Sub MainWindow_FormClosed() Handles MainWindow.FormClosed
        ' Without this check, ShutDown would cause SaveSettings and ShutDownRMP to be raised a
        ' second time.
        If ShuttingDown Then Exit Sub
        RaiseEvent SaveSettings()
        RaiseEvent ShutDownRMP()
    End Sub
End Class
