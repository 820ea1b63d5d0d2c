''' <summary>The COM commands, as a block program's print lines, against a socat pty pair.</summary>
Public Class ComTests
    Implements IDisposable

    ''' <summary>
    ''' Per-test folder holding socat's two pty links; Dispose deletes it recursively.
    ''' </summary>
    Private ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "talmera-com-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly Port As String = IO.Path.Combine(Folder, "ttyV0")
    Private ReadOnly Device As String = IO.Path.Combine(Folder, "ttyV1")
    Private ReadOnly Socat As Process
    Private ReadOnly OtherEnd As IO.FileStream

    Public Sub New()
        ' socat joins two linked pseudo-terminals, so bytes written at Device come out at Port and
        ' back; raw and echo=0 pass them unaltered and unechoed.
        Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Port & " pty,raw,echo=0,link=" & Device) With {.UseShellExecute = False})
        ' socat makes the links some time after it starts, so both must exist before the device
        ' end opens.
        WaitFor(Function() IO.File.Exists(Port) AndAlso IO.File.Exists(Device), "socat's pty pair")
        OtherEnd = New IO.FileStream(Device, IO.FileMode.Open, IO.FileAccess.ReadWrite)
        Command("COM_Open " & Port & " 115200")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Command("COM_Close")
        Socat.Kill()
        IO.Directory.Delete(Folder, True)
    End Sub

    ''' <summary>What the device received, read until nothing more comes.</summary>
    Private Function DeviceReceived() As String
        Dim text = ""
        Do
            Dim buffer(255) As Byte
            Dim reading = OtherEnd.ReadAsync(buffer, 0, buffer.Length)
            ' Nothing arriving within 500 ms ends the collection; each byte maps to one character,
            ' so 0x0A comes back as vbLf.
            If Not reading.Wait(500) Then Return text
            text &= String.Concat(buffer.Take(reading.Result).Select(Function(b) ChrW(b)))
        Loop
    End Function

    Private Sub DeviceSends(text As String)
        ' Characters must be below 256, or CByte throws.
        Dim bytes = text.Select(Function(c) CByte(AscW(c))).ToArray()
        OtherEnd.Write(bytes, 0, bytes.Length)
        OtherEnd.Flush()
        ' Gives the application time to receive before the next command.
        Thread.Sleep(200)
    End Sub

    <Fact>
    Public Sub OpenAndCloseShowInTheStatus()
        Assert.Equal("OPENED", Command("COM_GetStatus"))
        Assert.Equal("CLOSED", Command("COM_Close" & vbLf & "COM_GetStatus"))
    End Sub

    <Fact>
    Public Sub EachWayOfWritingReachesTheDevice()
        Command("COM_WriteLine hello world" & vbLf & "COM_WriteString ab" & vbLf & "COM_WriteStringHEX 41  0a" & vbLf & "COM_WriteStringDEC 66" & vbTab & "67")
        ' Traced: WriteLine appends CR LF, WriteString adds nothing, HEX 41 0a gives A and LF, DEC
        ' 66 67 gives BC; double spaces and tabs both separate tokens.
        Assert.Equal("hello world" & vbCrLf & "abA" & vbLf & "BC", DeviceReceived())
    End Sub

    <Fact>
    Public Sub ABadHexOrDecimalTokenSendsNothingAndWritingWhileClosedSendsNothing()
        ' One bad token drops its whole line, 41 included; 256 exceeds a byte; writing after close
        ' sends nothing.
        Command("COM_WriteStringHEX 41 ZZ" & vbLf & "COM_WriteStringDEC 65 256" & vbLf & "COM_Close" & vbLf & "COM_WriteLine late")
        Assert.Equal("", DeviceReceived())
    End Sub

    <Fact>
    Public Sub TheReceivedBufferComesOnlyOnceALineHasEndedWithItsLineEndsRemoved()
        DeviceSends("OK" & vbCrLf & "par")
        ' The buffer stays back while the data ends mid-line, even after OK's CR LF; once an LF
        ' ends it, all comes with line ends removed.
        Assert.Equal("", Command("COM_GetReceivedBuffer"))
        DeviceSends("t" & vbLf)
        Assert.Equal("OKpart", Command("COM_GetReceivedBuffer"))
    End Sub

    <Fact>
    Public Sub ReadingUntilAMarkerAndNBytesWaitsForWhatHasNotCome()
        DeviceSends("ab;cde")
        ' Traced: # never came, so nothing; ; gives ab; with the marker; 4 wanted but only cde
        ' there, so nothing; 2 gives cd.
        Assert.Equal("ab;" & vbCrLf & "cd", Command("COM_GetReceivedUntil #" & vbLf & "COM_GetReceivedUntil ;" & vbLf & "COM_GetReceivedNBytes 4" & vbLf & "COM_GetReceivedNBytes 2"))
        DeviceSends("f")
        ' The discard drops ef, so the one byte is not there.
        Assert.Equal("", Command("COM_DiscardInBuffer" & vbLf & "COM_GetReceivedNBytes 1"))
    End Sub

    <Fact>
    Public Sub ControlLinesOfAPtyAreNotThereAndThePortListNeverEmpty()
        Dim lines = Command("COM_EnableDTR" & vbLf & "COM_EnableRTS" & vbLf & "COM_GetDSR" & vbLf & "COM_GetCTS" & vbLf & "COM_DisableDTR" & vbLf & "COM_DisableRTS" & vbLf & "COM_DiscardOutBuffer" & vbLf & "COM_GetPortNames").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        ' Only DSR and CTS print, False on a pty; every following line is a port name or No ports.
        Assert.Equal({"False", "False"}, lines.Take(2))
        Assert.True(lines.Length > 2)
        Assert.All(lines.Skip(2), Sub(name) Assert.True(name = "No ports" OrElse name.StartsWith("/dev/tty")))
    End Sub

End Class
