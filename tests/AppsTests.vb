''' <summary>
''' The commands for other programs, as a block program's print lines, with test apps
''' that are copies of a small native program, in the Apps folder beside the program.
''' </summary>
Public Class AppsTests
    Implements IDisposable

    ''' <summary>
    ''' These three folders are created in the constructor and deleted in Dispose, so each test
    ''' starts from the same files.
    ''' </summary>
    Private ReadOnly Apps As String = IO.Path.Combine(Application.StartupPath, "Apps")
    Private ReadOnly Media As String = IO.Path.Combine(Application.StartupPath, "Media")
    Private ReadOnly Files As String = IO.Path.Combine(Application.StartupPath, "Files")

    Public Sub New()
        ' Five copies of the app are built. Only A and B are expected to open from
        ' OpenAllThereminicApps; the obj, sources and vshost copies count as build copies.
        For Each app In {"Pribevel_A.exe", "Sub/Pribevel_B.exe", "obj/Pribevel_C.exe", "sources/Pribevel_D.exe", "Pribevel_E.vshost.exe"}
            Dim file = IO.Path.Combine(Apps, app)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(file))
            ' "-x c" tells cc that the source is C, and the trailing "-" makes it read the source
            ' from standard input.
            Dim cc = Process.Start(New ProcessStartInfo("cc", "-x c -o " & file & " -") With {.UseShellExecute = False, .RedirectStandardInput = True})
            ' The program pauses forever, so every copy keeps running until it is killed.
            cc.StandardInput.Write("#include <unistd.h>" & vbLf & "int main(void) { for (;;) pause(); }" & vbLf)
            cc.StandardInput.Close()
            cc.WaitForExit()
        Next
        IO.Directory.CreateDirectory(Media)
        IO.Directory.CreateDirectory(Files)
        IO.File.WriteAllText(IO.Path.Combine(Files, "notes.txt"), "notes")
        ' xUnit creates a new instance for each test, so this empties the opened list left over
        ' from the previous test.
        OnUi(Sub() ClearTheOpenedProcessesList())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Every process started from the Apps folder is killed, so an app left running by a
        ' failing test does not affect the next one.
        For Each p In Opened("")
            p.Kill()
        Next
        For Each folder In {Apps, Media, Files}
            ' Exists is checked because a test may already have deleted Media.
            If IO.Directory.Exists(folder) Then IO.Directory.Delete(folder, True)
        Next
    End Sub

    ''' <summary>The running processes whose command line has this text, or else the path of the Apps folder.</summary>
    Private Function Opened(text As String) As Process()
        Return Process.GetProcesses().Where(
            Function(p)
                Try
                    ' The Linux /proc command line is searched. A process that ends or cannot be
                    ' read counts as not matching.
                    Return IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Contains(If(text = "", Apps, text))
                Catch
                    Return False
                End Try
            End Function).ToArray()
    End Function

    Private Function Names() As String()
        ' The names are sorted so the assertions do not depend on the order in which the apps
        ' started.
        Return Opened("").Select(Function(p) p.ProcessName).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact>
    Public Sub OpenAllStartsEveryAppButBuildCopiesAndCloseAllEndsThem()
        Command("OpenAllThereminicApps")
        ' Apps start after the command returns, so the test waits for them to appear.
        WaitFor(Function() Names().Length = 2, "two apps")
        Assert.Equal({"Pribevel_A", "Pribevel_B"}, Names())
        ' A path that includes the subfolder is accepted, and the later query by bare name must
        ' report False once the app is closed.
        Assert.Equal("True", Command("ProcessRunning Sub/Pribevel_B.exe"))
        Command("CloseAllOpenedProcesses")
        Assert.Empty(Names())
        Assert.Equal("False", Command("ProcessRunning Pribevel_B.exe"))
    End Sub

    <Fact>
    Public Sub OpenAndCloseByNameFindTheAppInTheAppsFolder()
        Command("OpenAppByFilename Pribevel_B.exe")
        WaitFor(Function() Names().Length = 1, "the app")
        Assert.Equal("True", Command("ProcessRunning Pribevel_B.exe"))
        ' A command line after the name is left out when closing.
        Command("CloseAppByFilename Pribevel_B.exe --now")
        Assert.Empty(Names())
        ' A program's path followed by a command line opens the program.
        Command("OpenAppByFilename " & IO.Path.Combine(Apps, "Pribevel_A.exe") & " --now")
        WaitFor(Function() Names().Length = 1, "the app by its path")
        ' A name found nowhere opens nothing, with or without a Media folder.
        Assert.Equal("", Command("OpenAppByFilename Pribevel_Z.exe"))
        IO.Directory.Delete(Media)
        Assert.Equal("", Command("OpenAppByFilename Pribevel_Z.exe"))
        Assert.Equal({"Pribevel_A"}, Names())
    End Sub

    <Fact>
    Public Sub StartIfNotRunningStartsOnceAndIsClosedWithTheListStartAlsoIfRunningIsNot()
        ' Both lines go in one result. The second sees the first copy already running, so only one
        ' app starts.
        Command("StartProcess_IfNotRunning_AndWait Apps/Pribevel_A.exe False" & vbLf & "StartProcess_IfNotRunning_AndWait Apps/Pribevel_A.exe False")
        WaitFor(Function() Names().Length = 1, "one app")
        Command("StartProcess_AlsoIfRunning_AndWait Apps/Pribevel_A.exe False")
        WaitFor(Function() Names().Length = 2, "a second copy")
        Command("CloseAllOpenedProcesses")
        WaitFor(Function() Names().Length = 0, "both to close")
    End Sub

    <Fact>
    Public Sub TheOpenedListDecidesWhatCloseAllCloses()
        Command("StartProcess_AlsoIfRunning_AndWait Apps/Pribevel_A.exe False")
        WaitFor(Function() Names().Length = 1, "the app")
        ' The add is undone by the clear, so CloseAllOpenedProcesses has nothing to close and the
        ' app survives.
        Command("AddProcessToOpenedProcessesList " & IO.Path.Combine(Apps, "Pribevel_A.exe") & vbLf & "ClearTheOpenedProcessesList" & vbLf & "CloseAllOpenedProcesses")
        Assert.Single(Names())
        Command("AddProcessToOpenedProcessesList " & IO.Path.Combine(Apps, "Pribevel_A.exe") & vbLf & "CloseAllOpenedProcesses")
        Assert.Empty(Names())
    End Sub

    <Fact>
    Public Sub StartAndWaitReturnOnceTheProgramHasEnded()
        Dim script = IO.Path.Combine(Apps, "mark.sh")
        ' The script sleeps one second before creating the marker, so finding the marker right
        ' after the command shows that the command waited.
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "sleep 1; touch " & script & ".done" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Command("ProcessStartAndWait " & script)
        Assert.True(IO.File.Exists(script & ".done"))
        ' BeginInvoke queues the decode on the UI thread and returns at once. The returned
        ' IAsyncResult is completed only after the editor process that waits on the script ends.
        Dim notepad = OnUi(Function() Window.BeginInvoke(New Action(Sub() DecodeCommands_OUTPUT("NotepadProcess_StartAndWait " & script))))
        WaitFor(Function() Opened("mark.sh").Length = 1, "notepad")
        Assert.False(notepad.IsCompleted)
        ' Killing the editor, found by the script name on its command line, is what lets the wait
        ' finish.
        Opened("mark.sh").Single().Kill()
        WaitFor(Function() notepad.IsCompleted, "notepad's end")
    End Sub

    <Fact>
    Public Sub ClosingTheWindowStopsTheProgramAndClosesThePortTheSpeechAndTheOpenedApps()
        Dim port = IO.Path.Combine(IO.Path.GetTempPath(), "talmera-tty-" & Guid.NewGuid().ToString("N"))
        ' socat links two ptys together, one reachable at the port path, so COM_Open has a device
        ' to open.
        Dim socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & port & " pty,raw,echo=0") With {.UseShellExecute = False})
        Try
            WaitFor(Function() IO.File.Exists(port), "socat's pty")
            ' The text is repeated 100 times so that speech is still going when the window closes.
            Command("StartProcess_IfNotRunning_AndWait Apps/Pribevel_A.exe False" & vbLf & "COM_Open " & port & " 9600" & vbLf &
                    "TTS_SpeakText " & String.Concat(Enumerable.Repeat("Still speaking. ", 100)))
            WaitFor(Function() Names().Length = 1, "the app")
            ' The user closes the window: its FormClosing is raised as the close button raises it.
            OnUi(Sub()
                     ' The loop flag is set first, so a False result afterwards shows that closing
                     ' cleared it.
                     ExecutionLoopEnabled = True
                     ' The protected OnFormClosing is called through reflection. This raises
                     ' FormClosing as the close button would, without disposing the form.
                     GetType(Form).GetMethod("OnFormClosing", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(
                         Window, {New FormClosingEventArgs(CloseReason.UserClosing, False)})
                 End Sub)
            ' Expected after closing: the loop is off, the port reports CLOSED, and the
            ' synthesizer is back to Ready.
            Assert.Equal({"False", "CLOSED", "True"}, {OnUi(Function() ExecutionLoopEnabled).ToString(), Command("COM_GetStatus"), Command("TTS_SynthesizerReady")})
            Assert.Empty(Names())
        Finally
            ' Finally kills socat even when an assertion fails.
            socat.Kill()
        End Try
    End Sub

End Class
