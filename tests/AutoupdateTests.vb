' Tests a form and a WinForms update launcher, with the launcher run as a separate program.
' ClickTests calls the form's protected OnClick through reflection and checks that the progress
' bar advances. For each test, the UpdateTests constructor builds a fresh temporary tree: an app
' folder holding copies of the built bootSoft.exe and mpr.dll, plus a share folder. A test lays
' out files with Put, where file age decides which copy is newer. It then calls Run and reads the
' results back with Local. Dispose ends any ProjectKH processes and deletes the tree.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Xunit

' The tests share one display and end every ProjectKH: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ClickTests
    <Fact>
    Public Sub Click_StepsTheProgressBar()
        Using form As New autoupdate()
            Dim bar = CType(form.Controls("pbMain"), ProgressBar)
            Dim before = bar.Value
            ' OnClick is protected on Control, so it is reached by reflection with Instance and
            ' NonPublic flags; invoking it raises the form's Click handlers as a real click would.
            GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {EventArgs.Empty})
            Assert.True(bar.Value > before)
        End Using
    End Sub
End Class

' Each test runs bootSoft.exe as its users do: in its own folder beside mpr.dll's stand-in, the update share
' being a folder of the test's (UNC_ROOT), under xvfb-run's display; xdotool answers the message boxes.
Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly Built As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A random name under the temp folder gives each test its own tree, since xUnit creates a new
    ''' class instance for every test.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly App As String = Path.Combine(Root, "app")
    ''' <summary>
    ''' The segments below share form a host-and-path layout; Run sets UNC_ROOT to the share folder
    ''' that sits above them.
    ''' </summary>
    Private ReadOnly Share As String = Path.Combine(Root, "share", "updateserver.example", "ERP", "Client", "Bin")

    Public Sub New()
        Directory.CreateDirectory(App)
        Directory.CreateDirectory(Share)
        File.Copy(Path.Combine(Built, "bootSoft.exe"), Path.Combine(App, "bootSoft.exe"))
        File.Copy(Path.Combine(Built, "mpr.dll"), Path.Combine(App, "mpr.dll"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clients started by the program or by a test are ended before the delete, so no process
        ' outlives its test.
        For Each client In Process.GetProcessesByName("ProjectKH")
            client.Kill()
        Next
        Directory.Delete(Root, True)
    End Sub

    ' Writes a file the given days old: the text, or without one the client's stand-in.
    Private Function Put(folder As String, name As String, days As Integer, Optional text As String = Nothing) As String
        Dim target = Path.Combine(folder, name)
        ' Without text, the built ProjectKH.exe is copied, giving a runnable file; with text, that
        ' content is the marker Local later reads back.
        If text Is Nothing Then File.Copy(Path.Combine(Built, "ProjectKH.exe"), target) Else File.WriteAllText(target, text)
        ' Ages count back from midnight today, so days 1 is older than days 0, and equal days give
        ' equal times, as UpToDate relies on.
        File.SetLastWriteTime(target, Today.AddDays(-days))
        Return target
    End Function

    Private Function Local(name As String) As String
        Dim target = Path.Combine(App, name)
        ' Nothing rather than an empty string marks an absent file, which the Null assertions
        ' depend on.
        Return If(File.Exists(target), File.ReadAllText(target), Nothing)
    End Function

    ' Runs the program until its window has closed, answering every message box; returns how many there were.
    Private Function Run() As Integer
        Dim start As New ProcessStartInfo("mono", "bootSoft.exe") With {.WorkingDirectory = App, .UseShellExecute = False}
        start.EnvironmentVariables("UNC_ROOT") = Path.Combine(Root, "share")
        ' MONO_IOMAP set to all makes Mono ignore case and accept backslashes in paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' A set, because one box can be found again in later polls before its Return takes effect;
        ' only distinct windows are counted.
        Dim boxes As New HashSet(Of String)
        Dim deadline = Now.AddMinutes(1)
        Using program = Process.Start(start)
            ' Polls every 300 ms; the deadline assertion fails the test if the program is still
            ' open after a minute.
            Do Until program.WaitForExit(300)
                Assert.True(Now < deadline, "bootSoft did not close")
                ' The anchored pattern matches only windows titled exactly bootSoft, and each
                ' output line holds one window id.
                For Each box In Xdotool("search --name ^bootSoft$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    boxes.Add(box)
                    Xdotool("key --window " & box & " Return")
                Next
            Loop
            Assert.Equal(0, program.ExitCode)
        End Using
        Return boxes.Count
    End Function

    Private Shared Function Xdotool(arguments As String) As String
        Using tool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return tool.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub Update_CopiesNewerAndMissingFiles_AndCloses()
        Put(Share, "list.dat", 0, "")
        Put(Share, "ProjectKH.exe", 1)
        Put(Share, "Micolibrary.dll", 1, "new")
        Put(App, "Micolibrary.dll", 2, "old")
        Assert.Equal(0, Run())
        Assert.Equal("new", Local("Micolibrary.dll"))
        Assert.Equal(File.ReadAllText(Path.Combine(Share, "ProjectKH.exe")), Local("ProjectKH.exe"))
    End Sub

    <Fact>
    Public Sub UpToDate_LeavesLocalFilesNotOlder()
        Put(Share, "list.dat", 0, "")
        Put(Share, "ProjectKH.exe", 1)
        Put(Share, "Micolibrary.dll", 1, "share")
        Put(App, "ProjectKH.exe", 1)
        Put(App, "Micolibrary.dll", 1, "local")
        Assert.Equal(0, Run())
        Assert.Equal("local", Local("Micolibrary.dll"))
    End Sub

    <Fact>
    Public Sub NoListAndNoClient_ShowTheirMessages_AndCopyNothing()
        Put(Share, "ProjectKH.exe", 1)
        Put(Share, "Micolibrary.dll", 1, "share")
        ' Two boxes are expected: one for the absent list.dat and one for the absent client.
        Assert.Equal(2, Run())
        Assert.Null(Local("Micolibrary.dll"))
        Assert.Null(Local("ProjectKH.exe"))
    End Sub

    <Fact>
    Public Sub MissingSource_ShowsMessage_AndTheOtherFileIsHandled()
        Put(Share, "list.dat", 0, "")
        Put(Share, "Micolibrary.dll", 1, "new")
        Put(App, "ProjectKH.exe", 1)
        Assert.Equal(1, Run())
        Assert.Equal("new", Local("Micolibrary.dll"))
    End Sub

    <Fact>
    Public Sub UnexpectedError_ShowsItsMessage_AndCloses()
        Put(Share, "list.dat", 0, "")
        Put(Share, "ProjectKH.exe", 1)
        Put(Share, "Micolibrary.dll", 1, "new")
        Put(App, "ProjectKH.exe", 1)
        ' The old local library is a copy of ProjectKH.exe and is started as a process, so its
        ' file is in use; the final assertion checks that it kept its old content.
        Dim inUse = Put(App, "Micolibrary.dll", 2)
        Using running = Process.Start(inUse)
            Assert.Equal(1, Run())
            running.Kill()
        End Using
        Assert.Equal(File.ReadAllText(Path.Combine(Built, "ProjectKH.exe")), Local("Micolibrary.dll"))
    End Sub

    <Fact>
    Public Sub Client_IsEndedBeforeTheUpdate_AndStartedWithAutobootAfterIt()
        Put(Share, "list.dat", 0, "")
        Put(Share, "ProjectKH.exe", 1)
        Put(Share, "Micolibrary.dll", 1, "new")
        ' The running client is two days old against one day on the share, so it must be ended and
        ' replaced.
        Using running = Process.Start(Put(App, "ProjectKH.exe", 2))
            Assert.Equal(0, Run())
            Assert.True(running.WaitForExit(5000))
        End Using
        ' Waits up to 50 times 100 ms, that is 5 s, for the restarted client to write its log.
        For wait = 1 To 50
            If Local("ProjectKH.log").EndsWith("/autoboot" & vbLf) Then Exit For
            Thread.Sleep(100)
        Next
        ' Comparing the whole log, not only its end, checks that nothing else was written.
        Assert.Equal(vbLf & "/autoboot" & vbLf, Local("ProjectKH.log"))
        Assert.NotEmpty(Process.GetProcessesByName("ProjectKH"))
    End Sub
End Class
