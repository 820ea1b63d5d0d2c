Imports System.Reflection

Module Module_Main

    ''' <summary>The program file: its text is the workspace XML.</summary>
    Friend ProgramFile_PathAndName As String = PlatformAdjustedFileName(Application.StartupPath & "\Programs\Program.xml", "")
    Friend Running As Boolean
    Friend RunningStartTime As Date

    ''' <summary>The commands a printed line may start with, each a member of one of CommandModules.</summary>
    Private ReadOnly Commands As String() = (
        "COM_Open COM_Close COM_GetStatus COM_GetPortNames COM_WriteLine COM_WriteString COM_WriteStringHEX " &
        "COM_WriteStringDEC COM_GetReceivedBuffer COM_GetReceivedUntil COM_GetReceivedNBytes COM_DiscardInBuffer " &
        "COM_DiscardOutBuffer COM_GetDSR COM_GetCTS COM_EnableDTR COM_EnableRTS COM_DisableDTR COM_DisableRTS " &
        "TTS_SpeakText TTS_SelectVoice TTS_SetSpeed TTS_SetVolume TTS_Stop TTS_Pause TTS_Resume TTS_GetInstalledVoices " &
        "TTS_GetLanguage TTS_SynthesizerReady TTS_SynthesizerPaused TTS_SynthesizerSpeaking " &
        "OpenAllThereminicApps OpenAppByFilename CloseAppByFilename StartProcess_IfNotRunning_AndWait " &
        "StartProcess_AlsoIfRunning_AndWait AddProcessToOpenedProcessesList ClearTheOpenedProcessesList " &
        "CloseAllOpenedProcesses ProcessRunning ProcessStartAndWait NotepadProcess_StartAndWait").Split(" "c)
    ''' <summary>
    ''' For each command, the modules are searched in this order for a static non-public method of
    ''' that name. The first module that has one is used.
    ''' </summary>
    Private ReadOnly CommandModules As Type() = {GetType(Module_COM), GetType(Module_SpeechSynthesis), GetType(OpenCloseApps)}

    Friend Sub StartRunningTime()
        RunningStartTime = Now
    End Sub

    Friend Sub AddTextToOutputBox(text As String)
        Form1.TextBoxOutput.AppendText(text & vbCrLf)
    End Sub

    ' =============================================================================================
    '   DECODE THE TEXT PRINTED BY A STEP: PROGRAM_END AND COMMANDS
    ' =============================================================================================
    Friend Sub DecodeCommands_OUTPUT(result As String)
        ' All three line-ending styles are accepted, and blank lines are dropped.
        For Each line In result.Split({vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
            ' PROGRAM_END stops the loop, but the remaining lines of this result are still
            ' decoded.
            If line = "PROGRAM_END" Then ExecutionLoopEnabled = False
            Dim name = line.Split(" "c)(0)
            If Not Commands.Contains(name) Then Continue For
            ' For "COM_Open /dev/ttyS0 9600", name is COM_Open and rest is "/dev/ttyS0 9600". A
            ' line with no space gives an empty rest.
            Dim rest = If(line.Contains(" "), line.Substring(line.IndexOf(" ") + 1), "")
            Dim member = CommandModules.Select(Function(m) m.GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic)).First(Function(m) m IsNot Nothing)
            Dim parameters = member.GetParameters()
            ' Two arguments: the rest of the line split at its last space.
            Dim args As String() = If(parameters.Length = 0, {}, If(parameters.Length = 1, {rest},
                                   {rest.Substring(0, Math.Max(0, rest.LastIndexOf(" "))), rest.Substring(rest.LastIndexOf(" ") + 1)}))
            Try
                ' Each string is converted to its parameter's type using the invariant culture.
                ' For example, "9600" becomes an Integer and "False" becomes a Boolean. When a
                ' two-parameter line has no space, LastIndexOf gives -1, so the first argument is
                ' "" and the second is the whole rest.
                Dim values = args.Select(Function(a, i) Convert.ChangeType(a, parameters(i).ParameterType, Globalization.CultureInfo.InvariantCulture)).ToArray()
                ' The target is Nothing because every command is a static module member.
                Dim value = member.Invoke(Nothing, values)
                ' A String() result is printed as one element per line.
                If TypeOf value Is String() Then value = String.Join(vbCrLf, DirectCast(value, String()))
                ' Subs return Nothing and print nothing, and an empty string result is also
                ' skipped.
                If value IsNot Nothing AndAlso value.ToString() <> "" Then AddTextToOutputBox(value.ToString())
            Catch ex As Exception
                ' Invoke wraps the command's own exception in a TargetInvocationException, so the
                ' inner message is shown when there is one.
                AddTextToOutputBox(name & ": " & If(ex.InnerException, ex).Message)
            End Try
        Next
    End Sub

    ' =============================================================================================
    '   UTILITIES
    ' =============================================================================================
    Friend Sub Click1c()
        Media.SystemSounds.Asterisk.Play()
    End Sub

    Friend Sub Click2()
        Media.SystemSounds.Beep.Play()
    End Sub

    ''' <summary>
    ''' For example, "a" &amp; vbTab &amp; vbTab &amp; " b " becomes "a b": tabs are turned into
    ''' spaces, doubled spaces are collapsed, and the result is trimmed.
    ''' </summary>
    Friend Function ReplaceMultipleSpacesAndTabAndTrim(text As String) As String
        text = text.Replace(vbTab, " ")
        Do While text.Contains("  ")
            text = text.Replace("  ", " ")
        Loop
        Return text.Trim()
    End Function

    ''' <summary>The path with the running platform's folder separator, or with Separator where one is given.</summary>
    Friend Function PlatformAdjustedFileName(FileName As String, Separator As String) As String
        ' With Separator "/", the path "a\b/c" becomes "a/b/c".
        If Separator = "" Then Separator = IO.Path.DirectorySeparatorChar
        Return FileName.Replace("\", Separator).Replace("/", Separator)
    End Function

End Module
