' Wraps one System.Speech synthesizer, kept in a module field and created on first use, for
' speaking text asynchronously with voice, rate and volume control. Each public entry reaches
' TTS_Initialize, directly or through TTS_Stop, which creates the synthesizer once with an English
' voice, rate 0 and volume 80. Voice, rate and volume changes first call TTS_Stop, which cancels
' queued speech and blocks until the synthesizer is idle. Pause, resume and the state queries act
' on the same shared instance.
Option Strict On : Option Explicit On
Imports System.Speech

Module Module_SpeechSynthesis

    Dim TTS As Synthesis.SpeechSynthesizer

    ' Other info
    ' https://docs.microsoft.com/en-us/previous-versions/windows/desktop/ee413390(v%3dvs.85)

    Friend Sub TTS_Initialize()
        If TTS IsNot Nothing Then Exit Sub
        ' The field is set before the voice and settings are applied, because those setters call
        ' TTS_Stop, which calls back into this method; the guard above then returns at once
        ' instead of recursing.
        TTS = New Synthesis.SpeechSynthesizer
        TTS_SelectVoice("ENG")
        TTS_SetSpeed(0)
        TTS_SetVolume(80)
    End Sub

    Friend Sub TTS_CloseAll()
        If TTS Is Nothing Then Exit Sub
        TTS_Stop()
        TTS.Dispose()
    End Sub

    Friend Sub TTS_SelectVoice(ByVal VoiceString As String)
        TTS_Stop()
        If TTS.GetInstalledVoices.Count = 0 Then Exit Sub

        Dim LangName As String
        Dim GenderName As String = ""
        ' The six padding spaces let Substring(0, 3) and Substring(3) work on short input; for
        ' example "eng f" gives language "eng" and gender "female", and an "n" anywhere after the
        ' first three characters wins over "f".
        VoiceString = VoiceString.Trim.ToLower & "      "

        GenderName = "male"
        LangName = VoiceString.Substring(0, 3)
        If LangName = "chi" Then LangName = "zho"
        If VoiceString.Substring(3).Contains("f") Then GenderName = "female"
        If VoiceString.Substring(3).Contains("n") Then GenderName = "neutral"

        Dim ReqVoiceName As String = ""
        ' A voice in the right language is remembered even when its gender differs; the loop stops
        ' early only on a full match, so otherwise the last voice in that language is used.
        For I As Integer = 0 To TTS.GetInstalledVoices.Count - 1
            With TTS.GetInstalledVoices.Item(I)
                If LangName = .VoiceInfo.Culture.ThreeLetterISOLanguageName.ToLower Then
                    ReqVoiceName = .VoiceInfo.Name
                    If GenderName = .VoiceInfo.Gender.ToString.ToLower Then Exit For
                End If
            End With
        Next

        If ReqVoiceName <> "" Then
            TTS.SelectVoice(ReqVoiceName)
        Else
            ' With no language match at all, the first installed voice is used.
            TTS.SelectVoice(TTS.GetInstalledVoices.Item(0).VoiceInfo.Name)
        End If

    End Sub

    Friend Sub TTS_SetSpeed(ByVal speed As Integer)
        TTS_Stop()
        ' Clamped to the synthesizer's rate range; for example 15 becomes 10.
        If speed < -10 Then speed = -10
        If speed > 10 Then speed = 10
        TTS.Rate = speed
    End Sub


    Friend Sub TTS_SetVolume(ByVal volume As Integer)
        TTS_Stop()
        If volume < 0 Then volume = 0
        If volume > 100 Then volume = 100
        TTS.Volume = volume
    End Sub

    Friend Sub TTS_SpeakText(ByVal text As String)
        TTS_Initialize()
        TTS.SpeakAsync(text)
    End Sub

    Friend Sub TTS_Stop()
        TTS_Initialize()
        TTS.SpeakAsyncCancelAll()
        ' A paused synthesizer stays paused after the cancel, so it is resumed, with nothing left to speak.
        If TTS.State = Synthesis.SynthesizerState.Paused Then TTS.Resume()
        ' The cancel completes asynchronously, so this waits until the synthesizer reports Ready
        ' before callers change the voice, rate or volume.
        Do
            Threading.Thread.Sleep(10)
        Loop Until TTS.State = Synthesis.SynthesizerState.Ready
    End Sub

    Friend Sub TTS_Pause()
        TTS_Initialize()
        TTS.Pause()
    End Sub

    Friend Sub TTS_Resume()
        TTS_Initialize()
        TTS.Resume()
    End Sub

    Friend Function TTS_GetInstalledVoices() As String
        TTS_Initialize()
        Dim table = vbCrLf

        table &= "--------------------------------------------------------------" & vbCrLf
        table &= " ISO   Culture  Gender   Age     Name                         " & vbCrLf
        table &= "--------------------------------------------------------------" & vbCrLf
        For Each iv As Synthesis.InstalledVoice In TTS.GetInstalledVoices()
            ' Pad widths 6, 9, 9 and 8 line the columns up under the header above.
            table &= " " & iv.VoiceInfo.Culture.ThreeLetterISOLanguageName.ToUpper.PadRight(6)
            table &= iv.VoiceInfo.Culture.ToString.ToUpper.PadRight(9)
            table &= iv.VoiceInfo.Gender.ToString.PadRight(9)
            table &= iv.VoiceInfo.Age.ToString.PadRight(8)
            table &= iv.VoiceInfo.Name & vbCrLf
        Next
        table &= "--------------------------------------------------------------" & vbCrLf

        Return table
    End Function

    Friend Function TTS_GetLanguage() As String
        TTS_Initialize()
        Return TTS.Voice.Culture.ThreeLetterISOLanguageName
    End Function

    Friend Function TTS_SynthesizerReady() As Boolean
        TTS_Initialize()
        Return TTS.State = Synthesis.SynthesizerState.Ready
    End Function

    Friend Function TTS_SynthesizerPaused() As Boolean
        TTS_Initialize()
        Return TTS.State = Synthesis.SynthesizerState.Paused
    End Function

    Friend Function TTS_SynthesizerSpeaking() As Boolean
        TTS_Initialize()
        Return TTS.State = Synthesis.SynthesizerState.Speaking
    End Function

End Module
