Imports System.Speech.Synthesis

''' <summary>The TTS commands, as a block program's print lines, through espeak-ng.</summary>
Public Class SpeechTests

    ''' <summary>
    ''' Per-test folder, named through TALMERA_SPEECH_FOLDER in the constructor; Spoken lists the
    ''' WAV files found in it.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "talmera-tts-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub New()
        Environment.SetEnvironmentVariable("TALMERA_SPEECH_FOLDER", Folder)
    End Sub

    Private Function Synthesizer() As SpeechSynthesizer
        OnUi(Sub() TTS_Initialize())
        ' Reads the private static field TTS by reflection after TTS_Initialize on the UI thread;
        ' if the field is renamed, GetField returns Nothing and this throws.
        Return CType(GetType(Module_SpeechSynthesis).GetField("TTS", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), SpeechSynthesizer)
    End Function

    ''' <summary>The WAV files espeak-ng wrote, in the order spoken, once all is spoken.</summary>
    Private Function Spoken() As Byte()()
        ' Ready means all queued speech is done, so every file is complete before it is read.
        WaitFor(Function() Command("TTS_SynthesizerReady") = "True", "the speech to end")
        ' Val reads the number after each name's first seven characters, so 10 sorts after 9, not
        ' before as text would.
        Return IO.Directory.GetFiles(Folder).OrderBy(Function(f) CInt(Val(IO.Path.GetFileName(f).Substring(7)))).Select(Function(f) IO.File.ReadAllBytes(f)).ToArray()
    End Function

    Private Function Loudest(wav As Byte()) As Integer
        ' Peak of the 16-bit samples past 44 bytes: 1044 bytes gives 500. CInt precedes Abs, since
        ' Abs of Short -32768 overflows.
        Return Enumerable.Range(0, (wav.Length - 44) \ 2).Max(Function(i) Math.Abs(CInt(BitConverter.ToInt16(wav, 44 + 2 * i))))
    End Function

    <Fact>
    Public Sub AVoiceSpeedAndVolumeSelectedReachEspeakAndTextsAreSpokenInTurn()
        Command("TTS_SelectVoice ita f" & vbLf & "TTS_SetSpeed 0" & vbLf & "TTS_SetVolume 100" & vbLf & "TTS_SpeakText uno" & vbLf & "TTS_SpeakText buongiorno a tutti")
        Assert.Equal("ita", Command("TTS_GetLanguage"))
        Assert.Equal(VoiceGender.Female, Synthesizer().Voice.Gender)
        Dim wavs = Spoken()
        ' Both texts, queued one after the other, give two files, the shorter text's first.
        Assert.Equal(2, wavs.Length)
        Assert.True(wavs(0).Length < wavs(1).Length, "spoken in turn")
        ' Each setter stops what is speaking, so each waits for the speech before it.
        Command("TTS_SetSpeed 10" & vbLf & "TTS_SpeakText buongiorno a tutti")
        wavs = Spoken()
        ' The same text at speed 10 must take under 60% of the length it took at speed 0.
        Assert.True(wavs(2).Length < wavs(1).Length * 0.6, "speed 10 speaks faster")
        Command("TTS_SetVolume 20" & vbLf & "TTS_SpeakText buongiorno a tutti")
        wavs = Spoken()
        ' The peak at volume 20 must be under half of the peak at volume 100.
        Assert.True(Loudest(wavs(3)) < Loudest(wavs(2)) * 0.5, "volume 20 speaks softer")
    End Sub

    <Fact>
    Public Sub PauseResumeAndStopActOnWhatIsSpeakingAndTheStateTellsSo()
        ' Forty repeats keep the speech going long enough to pause, resume and stop it midway.
        Command("TTS_SpeakText " & String.Concat(Enumerable.Repeat("This sentence is spoken again and again. ", 40)))
        Assert.Equal("True", Command("TTS_SynthesizerSpeaking"))
        Command("TTS_Pause")
        Assert.Equal({"True", "False", "False"}, {Command("TTS_SynthesizerPaused"), Command("TTS_SynthesizerSpeaking"), Command("TTS_SynthesizerReady")})
        Command("TTS_Resume")
        Assert.Equal("True", Command("TTS_SynthesizerSpeaking"))
        Command("TTS_Stop")
        Assert.Equal("True", Command("TTS_SynthesizerReady"))
        ' A setter stops a paused synthesizer too, and leaves it ready.
        Command("TTS_SpeakText " & String.Concat(Enumerable.Repeat("This sentence is spoken again and again. ", 40)) & vbLf & "TTS_Pause")
        ' Off the UI thread with a 10-second limit, so a setter that never returns fails the test
        ' rather than hangs it.
        Assert.True(Tasks.Task.Run(Sub() TTS_SetVolume(80)).Wait(10000), "the setter returns")
        Assert.Equal("True", Command("TTS_SynthesizerReady"))
    End Sub

    <Fact>
    Public Sub TheVoiceListIsATableOfEspeaksVoices()
        Dim table = Command("TTS_GetInstalledVoices").Split({vbCrLf}, StringSplitOptions.None)
        ' The header is the second row; the columns are fixed width.
        Assert.Equal(" ISO   Culture  Gender   Age     Name", table(1).TrimEnd())
        Assert.Contains(" ITA   IT       Male     NotSet  Italian", table)
        Assert.Contains(table, Function(row) row.StartsWith(" ITA   IT       Female   NotSet  Italian+"))
    End Sub

    <Fact>
    Public Sub SelectVoiceTakesTheLanguageThenTheGenderElseTheLastOfTheLanguageElseTheFirstVoice()
        Dim voices = Synthesizer().GetInstalledVoices()
        Dim chosen = Function(request As String)
                         OnUi(Sub() TTS_SelectVoice(request))
                         Return Synthesizer().Voice
                     End Function
        Assert.Equal("Italian", chosen("ITA").Name)
        ' The language is matched regardless of case, and extra spaces before the gender are
        ' accepted.
        Assert.Equal(VoiceGender.Female, chosen("ita   f").Gender)
        ' No Italian voice is neutral, so "n", which wins over "f", keeps the last Italian voice.
        Assert.Equal(voices.Last(Function(v) v.VoiceInfo.Culture.TwoLetterISOLanguageName = "it").VoiceInfo.Name, chosen("ita fn").Name)
        ' No voice speaks xyz, so the first installed voice is taken whatever its gender.
        Assert.Equal(voices(0).VoiceInfo.Name, chosen("xyz f").Name)
    End Sub

    <Fact>
    Public Sub SpeedAndVolumeAreClampedToTheSynthesizersRange()
        OnUi(Sub() TTS_SetSpeed(50))
        OnUi(Sub() TTS_SetVolume(-5))
        ' 50 clamps to a rate of 10 and -5 to a volume of 0; below, -50 gives -10 and 150 gives
        ' 100.
        Assert.Equal({10, 0}, {Synthesizer().Rate, Synthesizer().Volume})
        OnUi(Sub() TTS_SetSpeed(-50))
        OnUi(Sub() TTS_SetVolume(150))
        Assert.Equal({-10, 100}, {Synthesizer().Rate, Synthesizer().Volume})
    End Sub

End Class
