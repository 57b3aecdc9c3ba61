Imports System.IO
Imports System.Windows.Forms
Imports Xunit

' Starts RMP3 through frmStartup, with an Rmp.ini beside the test program.
Public Class StartupTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own random temporary folder.
    ''' </summary>
    ReadOnly DataFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Private Sub Start(Settings As String)
        ' Disposes the forms left from an earlier Start, so Window finds only forms from this
        ' start. ToList takes a copy first because disposing changes OpenForms.
        For Each Open As Form In Application.OpenForms.Cast(Of Form).ToList()
            Open.Dispose()
        Next
        ' Settings follow the Datapath line. In the stub's LoadSettings a later line with the same
        ' key overwrites an earlier one, so a second Datapath in Settings wins, as at the second
        ' Start below.
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Rmp.ini"), "Datapath=" & DataFolder & vbLf & Settings)
        ' One line is past due, one is in the future and one has no date, so only the first counts
        ' as due.
        File.WriteAllLines(Path.Combine(DataFolder, "Reminders.txt"), {"2000-01-01 09:00 Due", "2999-01-01 09:00 Future", "No date"})
        Call New RMP3.frmStartup().Show()
    End Sub

    Private Function Window(Title As String) As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(Open) Open.Text = Title AndAlso Open.Visible)
    End Function

    Private Function Lines(Title As String) As String()
        ' Controls(0) is the ListBox that NewWindow adds first.
        Return DirectCast(Window(Title).Controls(0), ListBox).Items.Cast(Of String).ToArray()
    End Function

    <Fact>
    Public Sub StartShowsDueRemindersAndMainWindow()
        Start("NoAutoCheck=True")
        Assert.Equal({"2000-01-01 09:00 Due"}, Lines("Reminders"))
        ' The main window lists all three lines, due or not.
        Assert.Equal(3, Lines("RMP").Length)
        Start("NoAutoCheck=True" & vbLf & "Datapath=" & DataFolder & "/New")
        Assert.True(Directory.Exists(DataFolder & "/New"))
    End Sub

    <Fact>
    Public Sub SilentStartOpensNoMainWindow()
        Start("NoAutoCheck=True" & vbLf & "SilentStart=True")
        Assert.NotNull(Window("Reminders"))
        Assert.Null(Window("RMP"))
    End Sub

    <Fact>
    Public Sub AutomaticCheckShowsNewVersionOnStatusLine()
        File.WriteAllText(Path.Combine(DataFolder, "RMP3.ver"), "999.0")
        ' The update site becomes the data folder as a file URI, and the test has written RMP3.ver
        ' with "999.0" there for the update check to read.
        Start("UpdateSite=" & New Uri(DataFolder & "/").AbsoluteUri)
        Dim StatusLine As ToolStripItem = DirectCast(Window("RMP").Controls(2), StatusStrip).Items(0)
        Dim Until As Date = Now.AddSeconds(10)
        ' Pumps messages until the status text changes from "Ready" or 10 seconds pass, whichever
        ' comes first.
        Do While StatusLine.Text = "Ready" AndAlso Now < Until
            Application.DoEvents()
        Loop
        Assert.EndsWith(" is available. Click here for details.", StatusLine.Text)
    End Sub
End Class
