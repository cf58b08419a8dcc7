' Each test lays out a fresh folder as a user would: the built checker, its ini and Notepad.exe,
' a copy of X's xlogo. The checker is started there as README starts it, on the display of xvfb-run.
' The checker finds its target by name across the machine, so the tests stay in one class and run one at a time.
Public Class CheckerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets a fresh temporary folder, and Dispose deletes it with everything
    ''' copied into it.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory().FullName
    Private Checker As Process

    Public Sub New()
        ' xlogo is copied under the target's file name, so that processes started from this copy
        ' are the ones that Notepads counts.
        File.Copy("/usr/bin/xlogo", Path.Combine(Folder, "Notepad.exe"))
    End Sub

    Private Sub StartChecker(ByVal firstLine As String)
        ' The built checker's folder is derived from this test's output folder by swapping two
        ' path segments, so .../tests/bin/Debug/net10.0/ becomes .../src/bin/Debug/net48/.
        Dim built As String = AppContext.BaseDirectory.Replace("tests/bin", "src/bin").Replace("net10.0", "net48")
        For Each name In {"ApplicationChecker.exe", "ApplicationChecker.exe.config"}
            File.Copy(Path.Combine(built, name), Path.Combine(Folder, name))
        Next
        ' The ini holds only the one line given, ended with CRLF.
        File.WriteAllText(Path.Combine(Folder, "ApplicationChecker.ini"), firstLine & vbCrLf)
        Dim info As New ProcessStartInfo("mono", "ApplicationChecker.exe") With {.WorkingDirectory = Folder}
        info.Environment("MONO_IOMAP") = "all"
        Checker = Process.Start(info)
    End Sub

    Private Shared Function Notepads() As Integer()
        ' This lists the ids of every process with that name on the machine, not only those
        ' started from this folder.
        Return Process.GetProcessesByName("Notepad.exe").Select(Function(p) p.Id).ToArray()
    End Function

    Private Shared Function OnlyNotepad() As Integer
        Dim ids As Integer() = Notepads()
        ' Zero means none or more than one, so callers can exclude 0 to require exactly one
        ' running copy.
        Return If(ids.Length = 1, ids(0), 0)
    End Function

    ''' <summary>
    ''' The condition is polled every 100 ms. Passing a short seconds value to Assert.False checks
    ''' that something did not happen within that window.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 20) As Boolean
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > limit Then Return False
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    Private Shared Function Xdotool(ByVal arguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", arguments) With {.RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' Only the first output line is kept, trimmed. It is empty when xdotool prints
            ' nothing, as when a search matches no window.
            Return output.Split(vbLf)(0).Trim()
        End Using
    End Function

    <Fact>
    Public Sub StartsTargetThatIsNotRunning()
        StartChecker("Notepad.exe")
        Assert.True(WaitFor(Function() Notepads().Length > 0))
        Assert.False(WaitFor(Function() Notepads().Length > 1, 2))
    End Sub

    <Fact>
    Public Sub WatchesTargetAlreadyRunningWithoutStartingASecond()
        Dim mine As Process = Process.Start(Path.Combine(Folder, "Notepad.exe"))
        StartChecker("Notepad.exe")
        Assert.False(WaitFor(Function() Notepads().Length > 1, 3))
        mine.Kill()
        ' This passes only when exactly one copy runs and it is not the killed one, so it must be
        ' a replacement.
        Assert.True(WaitFor(Function() Not {0, mine.Id}.Contains(OnlyNotepad())))
    End Sub

    <Fact>
    Public Sub StartsOneCopyForEachOfTwoRunningCopiesThatExits()
        Dim mine As Process() = {Process.Start(Path.Combine(Folder, "Notepad.exe")), Process.Start(Path.Combine(Folder, "Notepad.exe"))}
        StartChecker("Notepad.exe")
        Assert.False(WaitFor(Function() Notepads().Length > 2, 3))
        For Each copy As Process In mine
            copy.Kill()
            ' After each kill, exactly two copies must run and none may have the killed id, so
            ' each one was replaced one for one.
            Assert.True(WaitFor(Function() Notepads().Length = 2 AndAlso Not Notepads().Contains(copy.Id)))
        Next
        Assert.False(WaitFor(Function() Notepads().Length > 2, 3))
    End Sub

    <Fact>
    Public Sub StartsTargetAgainEachTimeItExits()
        StartChecker("Notepad.exe")
        Dim gone As Integer = 0
        For exits As Integer = 1 To 2
            ' Because gone starts at 0, the first pass accepts any single copy. Later passes
            ' require an id other than the one just killed.
            Assert.True(WaitFor(Function() Not {0, gone}.Contains(OnlyNotepad())))
            ' The checker hooks a new copy just after starting it: a user's exit comes later than that.
            Thread.Sleep(1000)
            gone = OnlyNotepad()
            Process.GetProcessById(gone).Kill()
        Next
        Assert.True(WaitFor(Function() Not {0, gone}.Contains(OnlyNotepad())))
    End Sub

    <Fact>
    Public Sub SaysSoAndEndsWhenTargetCannotStart()
        StartChecker("Missing.exe")
        Dim window As String = ""
        Assert.True(WaitFor(Function()
                                ' The anchored pattern matches only a window named exactly
                                ' ApplicationChecker. The search repeats until that window exists.
                                window = Xdotool("search --name ^ApplicationChecker$")
                                Return window <> ""
                            End Function))
        Assert.True(WaitFor(Function()
                                ' Return is sent again on each round, and each round waits up to
                                ' 500 ms for the checker to exit.
                                Xdotool("key --window " & window & " Return")
                                Return Checker.WaitForExit(500)
                            End Function))
        Assert.Empty(Notepads())
    End Sub

    <Fact>
    Public Sub SplitsFirstFieldAtFirstDotAndKeepsThreeExtensionCharacters()
        StartChecker("Notepad.exe.bak,Other.txt")
        ' Given the first field Notepad.exe.bak, a single copy of Notepad.exe must appear.
        Assert.True(WaitFor(Function() OnlyNotepad() <> 0))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Checker is still Nothing when a test fails before StartChecker runs.
        Checker?.Kill()
        Checker?.WaitForExit()
        For Each id As Integer In Notepads()
            Try
                ' GetProcessById raises ArgumentException when the process is gone before it is
                ' looked up.
                Process.GetProcessById(id).Kill()
            Catch ex As ArgumentException
            End Try
        Next
        ' Copies left by the ended checker stay listed, and would pass for a running target, until they are reaped.
        WaitFor(Function() Notepads().Length = 0)
        Directory.Delete(Folder, True)
    End Sub
End Class
