' STAND-IN for System.IO.Ports.SerialPort: Mono's never raises DataReceived and cannot open a pty (its
' DTR/RTS ioctl fails). This one talks to the device file named by PortName through the C library and
' raises DataReceived as bytes arrive; socat's pty pairs stand in for the device here. Being declared
' in the program's own namespace, it is the SerialPort that Module_COM finds first.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class SerialDataReceivedEventArgs
    Inherits EventArgs
End Class

Public Class SerialPort

    Public Event DataReceived(sender As Object, e As SerialDataReceivedEventArgs)

    Public Property PortName As String = "COM1"
    Public Property BaudRate As Integer = 9600
    Public Property Parity As Global.System.IO.Ports.Parity
    Public Property DataBits As Integer = 8
    Public Property StopBits As Global.System.IO.Ports.StopBits = Global.System.IO.Ports.StopBits.One
    Public Property ReceivedBytesThreshold As Integer = 1
    Public Property ReadBufferSize As Integer
    Public Property WriteBufferSize As Integer
    Public Property ReadTimeout As Integer
    ''' <summary>
    ''' WriteTimeout starts at 0 here, not at the library's infinite -1, so a Write that is not
    ''' finished within the first millisecond throws a TimeoutException.
    ''' </summary>
    Public Property WriteTimeout As Integer

    Private Handle As Integer = -1
    Private Reader As Thread
    Private ReadOnly Received As New Queue(Of Byte)

    <DllImport("libc", SetLastError:=True)> Private Shared Function open(path As String, flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function close(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function read(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function write(fd As Integer, buffer As Byte(), count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function ioctl(fd As Integer, request As IntPtr, ByRef bits As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function tcflush(fd As Integer, queue As Integer) As Integer
    End Function
    Private Const O_RDWR = 2, O_NOCTTY = &H100, O_NONBLOCK = &H800
    Private Const TIOCMGET = &H5415, TIOCMBIS = &H5416, TIOCMBIC = &H5417
    Private Const TIOCM_DTR = 2, TIOCM_RTS = 4, TIOCM_CTS = &H20, TIOCM_DSR = &H100

    Public Shared Function GetPortNames() As String()
        ' Full /dev paths are returned here, where the library on Windows returns names such as
        ' COM3.
        Return {"ttyS*", "ttyUSB*", "ttyACM*"}.SelectMany(Function(p) IO.Directory.GetFiles("/dev", p)).ToArray()
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return Handle >= 0
        End Get
    End Property

    Public Sub Open()
        Dim fd = open(PortName, O_RDWR Or O_NOCTTY Or O_NONBLOCK)
        If fd < 0 Then Throw New IO.IOException("Cannot open " & PortName & " (errno " & Marshal.GetLastWin32Error() & ")")
        Handle = fd
        ' Only the baud rate is applied to the device here. Parity, DataBits and StopBits are
        ' ignored, unlike the library, which applies them when the port is opened.
        Process.Start(New ProcessStartInfo("stty", "-F " & PortName & " " & BaudRate & " raw -echo") With {.UseShellExecute = False}).WaitForExit()
        Reader = New Thread(AddressOf ReadDevice) With {.IsBackground = True}
        Reader.Start()
    End Sub

    Public Sub Close()
        Dim fd = Handle
        Handle = -1
        ' Reader is set only by Open, so closing a port that was never opened throws here, unlike
        ' the library, where Close on a closed port does nothing.
        Reader.Join()
        close(fd)
    End Sub

    ''' <summary>Collects what the device sends, raising DataReceived once ReceivedBytesThreshold bytes wait.</summary>
    Private Sub ReadDevice()
        Dim buffer(4095) As Byte
        Do While IsOpen
            Dim n = read(Handle, buffer, New IntPtr(buffer.Length)).ToInt32()
            If n <= 0 Then
                Thread.Sleep(5)
                Continue Do
            End If
            SyncLock Received
                For i = 0 To n - 1
                    Received.Enqueue(buffer(i))
                Next
            End SyncLock
            If BytesToRead >= ReceivedBytesThreshold Then RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs)
        Loop
    End Sub

    Public ReadOnly Property BytesToRead As Integer
        Get
            SyncLock Received
                Return Received.Count
            End SyncLock
        End Get
    End Property

    Public Function ReadByte() As Integer
        SyncLock Received
            ' An empty queue throws at once here, while the library waits up to ReadTimeout
            ' (infinite by default) for a byte to arrive.
            If Received.Count = 0 Then Throw New TimeoutException()
            Return Received.Dequeue()
        End SyncLock
    End Function

    Public Sub Write(text As String)
        Dim bytes = System.Text.Encoding.ASCII.GetBytes(text)
        Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        Dim part = buffer.Skip(offset).Take(count).ToArray()
        Dim timeout = Stopwatch.StartNew()
        Do While part.Length > 0
            Dim n = write(Handle, part, New IntPtr(part.Length)).ToInt32()
            If n > 0 Then part = part.Skip(n).ToArray()
            If part.Length > 0 AndAlso timeout.ElapsedMilliseconds > WriteTimeout Then Throw New TimeoutException()
        Loop
    End Sub

    Public Sub DiscardInBuffer()
        tcflush(Handle, 0)
        SyncLock Received
            Received.Clear()
        End SyncLock
    End Sub

    Public Sub DiscardOutBuffer()
        tcflush(Handle, 1)
    End Sub

    ' ============================================================================= CONTROL LINES
    ' A pty has none: there the ioctl fails, DTR and RTS change nothing and DSR and CTS read False.
    Public Property DtrEnable As Boolean
        Get
            Return ModemLine(TIOCM_DTR)
        End Get
        Set(value As Boolean)
            SetModemLine(TIOCM_DTR, value)
        End Set
    End Property

    Public Property RtsEnable As Boolean
        Get
            Return ModemLine(TIOCM_RTS)
        End Get
        Set(value As Boolean)
            SetModemLine(TIOCM_RTS, value)
        End Set
    End Property

    Public ReadOnly Property DsrHolding As Boolean
        Get
            Return ModemLine(TIOCM_DSR)
        End Get
    End Property

    Public ReadOnly Property CtsHolding As Boolean
        Get
            Return ModemLine(TIOCM_CTS)
        End Get
    End Property

    Private Function ModemLine(line As Integer) As Boolean
        Dim bits As Integer
        Return IsOpen AndAlso ioctl(Handle, New IntPtr(TIOCMGET), bits) = 0 AndAlso (bits And line) <> 0
    End Function

    Private Sub SetModemLine(line As Integer, value As Boolean)
        If IsOpen Then ioctl(Handle, New IntPtr(If(value, TIOCMBIS, TIOCMBIC)), line)
    End Sub

End Class
