' STAND-IN for System.Speech.Synthesis, which Mono does not have: the synthesizer speaks through
' Debian's espeak-ng. Its voices are espeak-ng's languages, each in its own voice and with espeak-ng's
' first female variant. Where TALMERA_SPEECH_FOLDER is set, each text spoken goes there as
' speech-N.wav instead of to the sound device.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Global.System.Speech.Synthesis

    Public Enum SynthesizerState
        Ready
        Speaking
        Paused
    End Enum

    Public Enum VoiceGender
        NotSet
        Male
        Female
        Neutral
    End Enum

    Public Enum VoiceAge
        NotSet = 0
        Child = 10
        Teen = 15
        Adult = 30
        Senior = 65
    End Enum

    Public Class VoiceInfo
        Public Property Name As String
        Public Property Culture As CultureInfo
        Public Property Gender As VoiceGender
        Public Property Age As VoiceAge
        ''' <summary>The voice as espeak-ng's -v option names it.</summary>
        Friend Property EspeakVoice As String
    End Class

    Public Class InstalledVoice
        Public Property VoiceInfo As VoiceInfo
    End Class

    Public Class SpeechSynthesizer
        Implements IDisposable

        ''' <summary>
        ''' Any value is accepted and passed on to espeak-ng, unlike the library, which throws
        ''' ArgumentOutOfRangeException outside -10 to 10.
        ''' </summary>
        Public Property Rate As Integer
        ''' <summary>
        ''' Any value is accepted and passed on as espeak-ng's amplitude, unlike the library, which
        ''' throws ArgumentOutOfRangeException outside 0 to 100.
        ''' </summary>
        Public Property Volume As Integer = 100
        Public Property Voice As VoiceInfo

        Private Shared Voices As ReadOnlyCollection(Of InstalledVoice)
        Private ReadOnly Queue As New Queue(Of String)
        Private Speaker As Process
        Private IsPaused As Boolean
        Private Spoken As Integer

        <DllImport("libc")>
        Private Shared Function kill(pid As Integer, signal As Integer) As Integer
        End Function
        Private Const SIGCONT = 18, SIGSTOP = 19

        Public Sub New()
            Voice = GetInstalledVoices()(0).VoiceInfo
            Dim worker As New Thread(AddressOf SpeakQueued) With {.IsBackground = True}
            worker.Start()
        End Sub

        Public Function GetInstalledVoices() As ReadOnlyCollection(Of InstalledVoice)
            If Voices Is Nothing Then
                Dim female = EspeakList("--voices=variant").First(Function(v) v(2).EndsWith("F"))
                Dim found As New List(Of InstalledVoice)
                For Each v In EspeakList("--voices")
                    Dim culture As CultureInfo
                    Try
                        culture = CultureInfo.GetCultureInfo(v(1))
                    Catch ex As CultureNotFoundException
                        Continue For
                    End Try
                    found.Add(NewVoice(v(3), v(1), culture, v(2)))
                    found.Add(NewVoice(v(3) & "+" & female(3), v(1) & "+" & female(4).Substring(3), culture, female(2)))
                Next
                Voices = found.AsReadOnly()
            End If
            Return Voices
        End Function

        ''' <summary>The rows of an espeak-ng listing, split at white space, the heading left out.</summary>
        Private Shared Function EspeakList(options As String) As IEnumerable(Of String())
            Dim p = Process.Start(New ProcessStartInfo("espeak-ng", options) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim rows = p.StandardOutput.ReadToEnd().Split(CChar(vbLf)).Skip(1)
            p.WaitForExit()
            Return rows.Select(Function(r) r.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)).Where(Function(r) r.Length >= 5).ToList()
        End Function

        ''' <summary>AgeGender is espeak-ng's column such as "--/M" or "35/F".</summary>
        Private Shared Function NewVoice(name As String, espeakVoice As String, culture As CultureInfo, ageGender As String) As InstalledVoice
            Dim age = Val(ageGender)
            Return New InstalledVoice With {.VoiceInfo = New VoiceInfo With {
                .Name = name, .EspeakVoice = espeakVoice, .Culture = culture,
                .Gender = If(ageGender.EndsWith("M"), VoiceGender.Male, If(ageGender.EndsWith("F"), VoiceGender.Female, VoiceGender.Neutral)),
                .Age = If(age = 0, VoiceAge.NotSet, If(age < 13, VoiceAge.Child, If(age < 20, VoiceAge.Teen, If(age < 60, VoiceAge.Adult, VoiceAge.Senior))))}}
        End Function

        Public Sub SelectVoice(name As String)
            ' An unknown name throws InvalidOperationException from First here, where the library
            ' throws ArgumentException.
            Voice = GetInstalledVoices().First(Function(v) v.VoiceInfo.Name = name).VoiceInfo
        End Sub

        Public ReadOnly Property State As SynthesizerState
            Get
                SyncLock Queue
                    If IsPaused Then Return SynthesizerState.Paused
                    If Speaker IsNot Nothing OrElse Queue.Count > 0 Then Return SynthesizerState.Speaking
                    Return SynthesizerState.Ready
                End SyncLock
            End Get
        End Property

        Public Sub SpeakAsync(text As String)
            SyncLock Queue
                Queue.Enqueue(text)
                Monitor.PulseAll(Queue)
            End SyncLock
        End Sub

        Public Sub SpeakAsyncCancelAll()
            ' A pause is the synthesizer's, not the text's: it outlasts the cancel, until Resume.
            SyncLock Queue
                Queue.Clear()
                If Speaker IsNot Nothing Then
                    kill(Speaker.Id, SIGCONT)
                    Try
                        Speaker.Kill()
                    Catch ex As InvalidOperationException     ' it had ended already
                    End Try
                End If
            End SyncLock
        End Sub

        Public Sub Pause()
            SyncLock Queue
                IsPaused = True
                If Speaker IsNot Nothing Then kill(Speaker.Id, SIGSTOP)
            End SyncLock
        End Sub

        Public Sub [Resume]()
            SyncLock Queue
                IsPaused = False
                If Speaker IsNot Nothing Then kill(Speaker.Id, SIGCONT)
                Monitor.PulseAll(Queue)
            End SyncLock
        End Sub

        ''' <summary>Speaks the queued texts one after the other, each through its own espeak-ng.</summary>
        Private Sub SpeakQueued()
            Do
                Dim current As Process
                SyncLock Queue
                    Do While Queue.Count = 0 OrElse IsPaused
                        Monitor.Wait(Queue)
                    Loop
                    ' Rate -10 to 10 is a third to three times espeak-ng's 175 words a minute.
                    Dim options = "-v " & Voice.EspeakVoice & " -s " & CInt(175 * Math.Pow(3, Rate / 10)) & " -a " & Volume
                    Dim folder = Environment.GetEnvironmentVariable("TALMERA_SPEECH_FOLDER")
                    Spoken += 1
                    If Not String.IsNullOrEmpty(folder) Then options &= " -w """ & IO.Path.Combine(folder, "speech-" & Spoken & ".wav") & """"
                    Speaker = Process.Start(New ProcessStartInfo("espeak-ng", options) With {.UseShellExecute = False, .RedirectStandardInput = True})
                    Speaker.StandardInput.Write(Queue.Dequeue())
                    Speaker.StandardInput.Close()
                    current = Speaker
                End SyncLock
                current.WaitForExit()
                SyncLock Queue
                    Speaker = Nothing
                End SyncLock
            Loop
        End Sub

        ''' <summary>
        ''' This only cancels speech. The worker thread keeps running, and later calls still work
        ''' here, unlike the library, where calls on a disposed synthesizer throw
        ''' ObjectDisposedException.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            SpeakAsyncCancelAll()
        End Sub

    End Class

End Namespace
