Option Strict On : Option Explicit On
Imports System.IO

Module OpenCloseApps

    ''' <summary>
    ''' Used as a set of executable paths; the Integer value is always 0. The close routines compare
    ''' keys lower-cased, so the case of a key does not affect matching.
    ''' </summary>
    Dim OpenedProcessesList As New Dictionary(Of String, Integer)

    '============================================================= OPEN ALL THEREMINIC APPS
    Friend Sub OpenAllThereminicApps()
        ' The list is not cleared first. Entries added earlier through
        ' AddProcessToOpenedProcessesList are also started here if they are not running.
        FindThereminicApps()
        For Each fname As String In OpenedProcessesList.Keys
            If ProcessRunning(fname) Then Continue For
            Dim p As New Process
            p.StartInfo.WorkingDirectory = Application.StartupPath
            p.StartInfo.FileName = fname
            ' Without the shell, FileName must be an executable. Its working folder is the startup
            ' folder, not the folder the app lives in.
            p.StartInfo.UseShellExecute = False
            p.Start()
        Next
    End Sub


    '============================================================= CLEAR THE OPEN PROCESSES LIST
    Friend Sub ClearTheOpenedProcessesList()
        OpenedProcessesList.Clear()
    End Sub

    Friend Sub AddProcessToOpenedProcessesList(ByVal filename As String)
        If OpenedProcessesList.ContainsKey(filename) Then Return
        OpenedProcessesList.Add(filename, 0)
    End Sub

    ''' <summary>
    ''' Adds every Pribevel_*.exe under Apps and its subfolders, as full paths. If the
    ''' Apps folder is missing, the list is left unchanged.
    ''' </summary>
    Private Sub FindThereminicApps()
        Dim Wildcards() As String = {"Pribevel_*.exe"}
        Dim FolderName = Application.StartupPath & "\Apps\"
        If My.Computer.FileSystem.DirectoryExists(FolderName) = False Then Exit Sub
        Dim FoundFiles = My.Computer.FileSystem.GetFiles(FolderName, FileIO.SearchOption.SearchAllSubDirectories, Wildcards)
        For n = 0 To FoundFiles.Count - 1
            Dim fname = FoundFiles(n).ToLower
            ' Copies inside debug-host, source or obj folders are skipped, so only the deployed
            ' copy of each app is listed.
            If fname.Contains("vshost") Then Continue For
            If PlatformAdjustedFileName(fname, "\").Contains("\sources\") Then Continue For
            If PlatformAdjustedFileName(fname, "\").Contains("\obj\") Then Continue For
            ' The running program is skipped so it never starts or closes itself.
            If fname = Application.ExecutablePath.ToLower Then Continue For
            If OpenedProcessesList.ContainsKey(FoundFiles(n)) Then Continue For
            OpenedProcessesList.Add(FoundFiles(n), 0)
        Next
    End Sub

    '============================================================= FIND FILE PATH BY FILENAME
    Friend Function FindFilePathByName(ByVal appname As String, ByVal StartingFolder As String) As String
        ' The search is recursive from StartingFolder. An empty name returns "".
        If appname = "" Then Return ""
        ' Any folder part is dropped and only the bare file name is searched. For example
        ' "x\Pribevel_A.exe" looks for "Pribevel_A.exe".
        appname = Path.GetFileName(appname)
        If appname = "" Then Return ""

        Dim Wildcards() As String = {appname}
        If StartingFolder.EndsWith("\") = False Then StartingFolder &= "\"
        If My.Computer.FileSystem.DirectoryExists(StartingFolder) = False Then Return appname
        Dim FoundFiles = My.Computer.FileSystem.GetFiles(StartingFolder, FileIO.SearchOption.SearchAllSubDirectories, Wildcards)

        For n = 0 To FoundFiles.Count - 1
            Dim fname = FoundFiles(n).ToLower
            ' A non-Pribevel file is returned on its first hit. Pribevel files still skip build
            ' copies.
            If Path.GetFileName(fname).StartsWith("pribevel") = False Then
                Return FoundFiles(n)
            Else
                If fname.Contains("vshost") Then Continue For
                If PlatformAdjustedFileName(fname, "\").Contains("\sources\") Then Continue For
                If PlatformAdjustedFileName(fname, "\").Contains("\obj\") Then Continue For
                Return FoundFiles(n)
            End If
        Next

        ' When nothing is found, or StartingFolder does not exist, the bare name comes back instead
        ' of a path, so a later File.Exists on it fails unless the current folder holds it.
        Return appname
    End Function


    ''' <summary>
    ''' A relative name is resolved against the startup folder, not the current directory. For
    ''' example "Apps\a.exe" becomes "&lt;startup&gt;\Apps\a.exe".
    ''' </summary>
    Friend Function NormalizeFilename(ByVal filename As String) As String
        If Path.IsPathRooted(filename) = False Then
            filename = Application.StartupPath & "\" & filename
        End If
        filename = Path.GetFullPath(filename)
        filename = PlatformAdjustedFileName(filename, "")
        Return filename
    End Function

    '============================================================= CHECK IF A PROCESS IS RUNNING
    Friend Function ProcessRunning(ByVal FileName As String) As Boolean

        If FileName = "" Then Return False
        FileName = NormalizeFilename(FileName)

        ' If the file does not exist find it in the Apps folder
        If File.Exists(FileName) = False Then
            FileName = FindFilePathByName(FileName, Application.StartupPath & "\Apps\")
        End If

        Dim AppName = Path.GetFileNameWithoutExtension(FileName)

        Dim MyProcesses() As Process = System.Diagnostics.Process.GetProcesses
        For n As Integer = 0 To MyProcesses.Length - 1
            Try
                ' Matching by name first is cheap and needs no access rights. The full-path check
                ' then rejects a same-named exe from another folder.
                If MyProcesses(n).ProcessName.ToLower <> AppName.ToLower Then Continue For
                ' MainModule throws for processes this one cannot inspect, such as elevated ones.
                ' The Catch skips them, so they count as not running.
                If MyProcesses(n).MainModule.FileName.ToLower = FileName.ToLower Then
                    Return True
                End If
            Catch
            Finally
                MyProcesses(n).Dispose()
            End Try
        Next

        Return False

    End Function

    '============================================================= CLOSE ALL OPENED PROCESSES
    Friend Sub CloseAllOpenedProcesses()
        ' Two passes. The first asks each listed app to close. The second waits for, and then
        ' kills, those still alive. The own process is always excluded.
        Dim AppName As String

        Dim MyProcesses() As Process = System.Diagnostics.Process.GetProcesses
        For n As Integer = 0 To MyProcesses.Length - 1
            If MyProcesses(n).Id = System.Diagnostics.Process.GetCurrentProcess.Id Then Continue For
            For Each kvp As KeyValuePair(Of String, Integer) In OpenedProcessesList
                AppName = Path.GetFileNameWithoutExtension(kvp.Key)
                If MyProcesses(n).ProcessName.ToLower <> AppName.ToLower Then Continue For
                Try
                    If MyProcesses(n).MainModule.FileName.ToLower = kvp.Key.ToLower Then
                        MyProcesses(n).CloseMainWindow()
                        ' Close only releases this handle and does not end the process. Ending it
                        ' is left to CloseMainWindow or the kill pass.
                        MyProcesses(n).Close()
                        Exit For ' Close only the one with the same Fullname
                    End If
                Catch
                    ' if app "As Administrator" we can not read properties
                    MyProcesses(n).CloseMainWindow()
                    ' Without a readable path, the process is matched on name alone.
                    MyProcesses(n).Close()
                    Exit For ' Close only the first with the same name
                End Try
            Next
        Next

        ' 1 second wait and then kill all undead apps
        MyProcesses = System.Diagnostics.Process.GetProcesses

        For n As Integer = 0 To MyProcesses.Length - 1
            If MyProcesses(n).Id = System.Diagnostics.Process.GetCurrentProcess.Id Then Continue For
            For Each kvp As KeyValuePair(Of String, Integer) In OpenedProcessesList
                AppName = Path.GetFileNameWithoutExtension(kvp.Key)
                Try
                    ' Inside the Try: an app ended by the first pass may still be listed, and its name
                    ' can then no longer be read.
                    If MyProcesses(n).ProcessName.ToLower <> AppName.ToLower Then Continue For
                    If MyProcesses(n).HasExited = False Then
                        If MyProcesses(n).MainModule.FileName.ToLower = kvp.Key.ToLower Then
                            ' The wait is per process, so N stubborn apps can take up to N
                            ' seconds.
                            If MyProcesses(n).WaitForExit(1000) = False Then
                                Try
                                    MyProcesses(n).Kill()
                                Catch ex As Exception
                                End Try
                            End If
                            Exit For ' Only the one with the same Fullname
                        End If
                    End If
                Catch
                End Try
            Next
        Next

    End Sub

    '============================================================= START PROCESS BY FILE PATH AND NAME
    Friend Sub StartProcess_IfNotRunning_AndWait(ByVal filename As String, ByVal Wait As Boolean)

        If filename = "" Then Exit Sub

        ' Convert the file name in full path
        filename = NormalizeFilename(filename)

        If File.Exists(filename) = False Then Exit Sub

        ' The entry is added before the running check, so an app that is already open is still
        ' closed by CloseAllOpenedProcesses.
        AddProcessToOpenedProcessesList(filename)
        If ProcessRunning(filename) Then Return

        Dim psi As New ProcessStartInfo
        ' The working folder is the exe's own folder here, unlike OpenAllThereminicApps.
        psi.WorkingDirectory = Path.GetDirectoryName(filename)
        psi.FileName = filename

        Try
            Dim p As Process = Process.Start(psi)
            If Wait = True Then
                ' Polls up to 200 x 50 ms = 10 s, until the app shows a main window title longer
                ' than one character.
                For n = 1 To 200
                    Threading.Thread.Sleep(50)
                    p.Refresh()
                    Try
                        If p.MainWindowTitle.Length > 1 Then Exit For
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

    End Sub


    ''' <summary>
    ''' This variant does not add the file to the opened list, so CloseAllOpenedProcesses does not
    ''' close what it starts.
    ''' </summary>
    Friend Sub StartProcess_AlsoIfRunning_AndWait(ByVal filename As String, ByVal Wait As Boolean)

        If filename = "" Then Exit Sub

        ' Convert the file name in full path
        filename = NormalizeFilename(filename)

        If File.Exists(filename) = False Then Exit Sub

        Dim psi As New ProcessStartInfo
        psi.WorkingDirectory = Path.GetDirectoryName(filename)
        psi.FileName = filename

        Try
            Dim p As Process = Process.Start(psi)
            If Wait = True Then
                For n = 1 To 200
                    Threading.Thread.Sleep(50)
                    p.Refresh()
                    Try
                        If p.MainWindowTitle.Length > 1 Then Exit For
                    Catch
                    End Try
                Next
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Blocks the calling thread with no timeout, polling every 100 ms until the started process
    ''' exits.
    ''' </summary>
    Friend Sub ProcessStartAndWait(ByVal fname As String)
        If My.Computer.FileSystem.FileExists(fname) = False Then Exit Sub
        Dim P As Process = Diagnostics.Process.Start(fname)
        ' Nothing comes back when a running program takes the file over; there is nothing to wait for.
        Do
            Threading.Thread.Sleep(100)
        Loop Until P Is Nothing OrElse P.HasExited
    End Sub

    Friend Sub NotepadProcess_StartAndWait(ByVal fname As String)
        If My.Computer.FileSystem.FileExists(fname) = False Then Exit Sub
        Dim P As Process = Diagnostics.Process.Start("notepad.exe", fname)
        Do
            Threading.Thread.Sleep(100)
        Loop Until P.HasExited
    End Sub


    '============================================================= CLOSE PROCESS BY FILE PATH AND NAME
    '------------- THIS CODE IS LOCAL TO THE PLUGINS, NO GLOBAL DEPENDENCIES ALLOWED -------------
    Friend Sub CloseAppByFilename_LowLevel(ByVal FileName As String)
        ' Matches by process name only, case-sensitive and ignoring the folder, so every process
        ' with that name is closed.
        If FileName = "" Then Exit Sub

        ' Get FullNames of all opened apps
        Dim MyProcesses() As Process
        Dim AppName As String

        If Path.IsPathRooted(FileName) Then
            If File.Exists(FileName) = False Then Exit Sub
        Else
            Dim fn = NormalizeFilename(FileName)
            ' A relative name that does not resolve to an existing file is kept as given. Only its
            ' name part is used below.
            If File.Exists(fn) Then FileName = fn
        End If

        MyProcesses = System.Diagnostics.Process.GetProcesses
        AppName = Path.GetFileNameWithoutExtension(FileName)

        For n As Integer = 0 To MyProcesses.Length - 1
            Try
                If MyProcesses(n).Id = System.Diagnostics.Process.GetCurrentProcess.Id Then Continue For
                If MyProcesses(n).ProcessName <> AppName Then Continue For
                MyProcesses(n).CloseMainWindow()
                MyProcesses(n).Close()
            Catch
            End Try
        Next

        ' 1 second wait and then kill all undead apps
        MyProcesses = System.Diagnostics.Process.GetProcesses
        For n As Integer = 0 To MyProcesses.Length - 1
            Try
                If MyProcesses(n).Id = System.Diagnostics.Process.GetCurrentProcess.Id Then Continue For
                If MyProcesses(n).ProcessName <> AppName Then Continue For
                If MyProcesses(n).WaitForExit(1000) = False Then
                    Try
                        MyProcesses(n).Kill()
                    Catch ex As Exception
                    End Try
                End If
            Catch
            End Try
        Next

    End Sub


    '============================================================= OPEN APP BY FILE NAME JUST EXECUTABLE NAME Like Pribevel_Master.exe
    Friend Sub OpenAppByFilename(ByVal filename As String)
        ' The lookup order is: existing path, search in Apps, search in Media, folder,
        ' startup-relative folder, Files folder, folder of ProgramFile_PathAndName. Only the two
        ' StartProcess calls add to the opened list. Everything else is opened through the shell
        ' and is not tracked.
        Dim fname As String = ""
        If File.Exists(filename) Then
            StartProcess_IfNotRunning_AndWait(filename, False)
            Form1.Activate()

        Else
            ' A program followed by a command line is started without it.
            If FileExists_RemovingCmdLine(filename) Then fname = filename.Split(" "c)(0).Replace("""", "") Else fname = FindFilePathByName(filename, Application.StartupPath & "\Apps\")
            If Not FileExists_RemovingCmdLine(fname) Then fname = FindFilePathByName(filename, Application.StartupPath & "\Media\")

            If File.Exists(fname) Then
                StartProcess_IfNotRunning_AndWait(fname, False)

            Else
                If My.Computer.FileSystem.DirectoryExists(fname) Then
                    Diagnostics.Process.Start(fname)
                    Form1.Activate()


                Else
                    ' Quotes are dropped because the name may arrive quoted.
                    fname = Application.StartupPath & "\" & filename.Replace("""", "")
                    If My.Computer.FileSystem.DirectoryExists(fname) Then
                        Diagnostics.Process.Start(fname)
                        Form1.Activate()

                    Else
                        If My.Computer.FileSystem.FileExists(fname) = False Then
                            ' RemoveFilesPrefix takes filename ByRef, so from here on filename
                            ' itself has "\" separators and no "Files\" prefix.
                            fname = PlatformAdjustedFileName(Application.StartupPath & "\Files\" & RemoveFilesPrefix(filename), "")
                        End If
                        If My.Computer.FileSystem.FileExists(fname) = False Then
                            fname = Path.GetDirectoryName(ProgramFile_PathAndName) & "\" & filename
                        End If
                        If My.Computer.FileSystem.FileExists(fname) Then
                            System.Diagnostics.Process.Start(PlatformAdjustedFileName(fname, ""))
                            Form1.Activate()

                        Else
                            fname = Application.StartupPath & "\" & filename.Replace("""", "")
                            If My.Computer.FileSystem.DirectoryExists(fname) Then
                                Diagnostics.Process.Start(fname)
                                Form1.Activate()
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' ByRef: the caller's string is rewritten too. Only a leading prefix is removed, in any case.
    ''' For example "Files/img/a.png" becomes "img\a.png".
    ''' </summary>
    Private Function RemoveProgramsPrefix(ByRef str As String) As String
        str = str.Replace("/", "\")
        If str.ToLower.StartsWith("programs\") Then str = Replace(str, "programs\", "", 1, 1, CompareMethod.Text)
        Return str
    End Function

    Private Function RemoveFilesPrefix(ByRef str As String) As String
        str = str.Replace("/", "\")
        If str.ToLower.StartsWith("files\") Then str = Replace(str, "files\", "", 1, 1, CompareMethod.Text)
        Return str
    End Function

    Private Function RemoveMediaPrefix(ByRef str As String) As String
        str = str.Replace("/", "\")
        If str.ToLower.StartsWith("media\") Then str = Replace(str, "media\", "", 1, 1, CompareMethod.Text)
        Return str
    End Function

    '============================================================= CLOSE APP BY FILE NAME JUST EXECUTABLE NAME Like Pribevel_Master.exe
    Friend Sub CloseAppByFilename(ByVal FileName As String)

        ' First look inside local folder Apps
        If FileExists_RemovingCmdLine(FileName) = False Then
            ' If the search fails, the bare name is passed on and closing falls back to matching
            ' by process name.
            FileName = FindFilePathByName(FileName, Application.StartupPath & "\Apps\")
        End If

        CloseAppByFilename_LowLevel(FileName)
        Form1.Activate()

    End Sub


    ''' <summary>
    ''' Only the text before the first space is tested, after quotes are removed. For example
    ''' "Apps\a.exe -x" tests "Apps\a.exe". A relative path is checked against the current
    ''' directory.
    ''' </summary>
    Private Function FileExists_RemovingCmdLine(ByVal FilePathAndCmdLine As String) As Boolean
        If FilePathAndCmdLine = "" Then Return False

        Dim SplittedStrings = FilePathAndCmdLine.Split(" "c)
        ' Remove double quotes
        SplittedStrings(0) = SplittedStrings(0).Replace("""", "")

        ' fix file name if a version if specified
        FilePathAndCmdLine = Path.GetFullPath(SplittedStrings(0))

        ' Test if it is a Folder 
        If Directory.Exists(SplittedStrings(0)) Then Return True

        ' Test if it is a Filename 
        If File.Exists(SplittedStrings(0)) Then Return True

        ' Remove possible version part
        Dim p = FilePathAndCmdLine.IndexOf(".exe")
        If p > 0 Then SplittedStrings(0) = Left(FilePathAndCmdLine, p + 4)
        Return My.Computer.FileSystem.FileExists(SplittedStrings(0))
    End Function

End Module
