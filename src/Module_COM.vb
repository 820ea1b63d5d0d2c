Imports System.IO.Ports
Imports System.Threading

Module Module_COM

    ' ==============================================================================================
    '   COM
    ' ==============================================================================================
    '   Functions and declarations for opening, closing, using COM-ports
    '
    '   Received data : 
    '       are collected in the ReceivedBuffer with the COM_DataReceived function that is called
    '       on the secondary UI thread every time that some data is received.
    '
    '       The received data is accessed from any generic thread, for example thread_Fast
    '       so access must be protected with LockObj to avoid interruptions while the functions
    '       are searching text in those strings. Without locking an error could be raised.
    '
    ' ==============================================================================================

    Private WithEvents ComPort As New SerialPort
    Private LockObj As New Object
    Private ReceivedBuffer As String = ""

    ' ============================================================================= OPEN - CLOSE
    Friend Sub COM_Open(PortName As String, BaudRate As Integer)
        If PortName = "" Then PortName = "COM1"
        If BaudRate < 1 Then BaudRate = 1
        ' A SerialPort that is open rejects a change of PortName, so any previous port is closed
        ' before the new settings are applied.
        COM_Close()
        With ComPort       ' default setting
            .PortName = PortName
            .BaudRate = BaudRate              ' 115200
            .Parity = IO.Ports.Parity.None
            .DataBits = 8
            .StopBits = IO.Ports.StopBits.One
            .ReceivedBytesThreshold = 1
            .ReadBufferSize = 8192
            .WriteBufferSize = 8192
            .DtrEnable = False
            ' Timeouts are in milliseconds, so a blocked read or write gives up after 20 ms.
            .ReadTimeout = 20
            .WriteTimeout = 20
            Try
                ' A failed open is swallowed, so callers must check COM_GetStatus to know whether
                ' the port opened.
                .Open()
            Catch
            End Try
        End With
        ' Emptying both driver buffers and ReceivedBuffer keeps data from an earlier session out
        ' of the next read.
        COM_DiscardOutBuffer()
        COM_DiscardInBuffer()
    End Sub


    Friend Sub COM_Close()
        If ComPort.IsOpen Then
            Try
                ComPort.Close()
            Catch
            End Try
        End If
    End Sub

    ' ============================================================================= INPUT BUFFER
    ' Data received, called on the secondary UI thread every time that something arrives
    ' however the secondary UI thread that calls this is a generic thread, making access imprecise
    ' this is one of the reasons that we need a Lock,
    ' the other reason is to avoid interruptions when extracting Data and we need to keep if for deferred extraction
    Private Sub COM_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles ComPort.DataReceived
        Try
            SyncLock (LockObj)
                While ComPort.BytesToRead > 0
                    ' Each byte becomes one Char with the same code (0 to 255), so a string length
                    ' here equals a byte count.
                    ReceivedBuffer &= Convert.ToChar(ComPort.ReadByte)
                End While
            End SyncLock
        Catch
        End Try
    End Sub


    Friend Function COM_GetReceivedBuffer() As String
        Dim response As String
        SyncLock (LockObj)
            response = ReceivedBuffer
            ' Nothing is returned until the buffer ends with a line terminator, and then the whole
            ' buffer is taken at once.
            If response.EndsWith(vbCrLf) Or response.EndsWith(vbLf) Or response.EndsWith(vbCr) Then
                ' Every CR and LF is removed, so several queued lines come back joined, e.g. "OK"
                ' CR LF "A" CR LF gives "OKA".
                response = response.Replace(vbLf, vbCr).Replace(vbCr & vbCr, vbCr)
                response = response.Replace(vbCr, "")
                ReceivedBuffer = ""
                Return response
            End If
        End SyncLock
        Return ""
    End Function

    Friend Function COM_GetReceivedUntil(str As String) As String
        Dim response As String
        SyncLock (LockObj)
            ' An empty marker matches at 0, which returns "" and leaves the buffer unchanged.
            Dim pos As Integer = ReceivedBuffer.IndexOf(str)
            If pos >= 0 Then
                ' The marker is kept in the result, e.g. buffer "ab;cd" with ";" returns "ab;" and
                ' keeps "cd".
                pos += str.Length
                response = ReceivedBuffer.Substring(0, pos)
                ReceivedBuffer = ReceivedBuffer.Substring(pos)
                Return response
            End If
        End SyncLock
        Return ""
    End Function

    Friend Function COM_GetReceivedNBytes(n As Integer) As String
        Dim response As String
        SyncLock (LockObj)
            ' An empty return means too few bytes have arrived yet, and the buffer is left
            ' untouched.
            If ReceivedBuffer.Length >= n Then
                response = ReceivedBuffer.Substring(0, n)
                ReceivedBuffer = ReceivedBuffer.Substring(n)
                Return response
            End If
        End SyncLock
        Return ""
    End Function


    ' ============================================================================= SEND
    Friend Sub COM_WriteLine(text As String)
        Try
            If Not ComPort.IsOpen Then Return
            ComPort.Write(text & vbCrLf)
        Catch
        End Try
    End Sub

    Friend Sub COM_WriteString(text As String)
        Try
            If Not ComPort.IsOpen Then Return
            ComPort.Write(text)
        Catch
        End Try
    End Sub

    Friend Sub COM_WriteStringHEX(text As String)
        Try
            If Not ComPort.IsOpen Then Return
            text = ReplaceMultipleSpacesAndTabAndTrim(text)
            Dim bytes As String() = text.Split(" "c)
            Dim byteValue(bytes.Length - 1) As Byte
            For n As Integer = 0 To bytes.Length - 1
                ' Tokens are base 16, e.g. "0A FF" sends 10 and 255. A bad token throws before the
                ' write, so nothing is sent.
                byteValue(n) = CByte(Convert.ToInt32(bytes(n), 16))
            Next
            ComPort.Write(byteValue, 0, byteValue.Length)
        Catch
        End Try
    End Sub

    Friend Sub COM_WriteStringDEC(text As String)
        Try
            If Not ComPort.IsOpen Then Return
            text = ReplaceMultipleSpacesAndTabAndTrim(text)
            Dim bytes As String() = text.Split(" "c)
            Dim byteValue(bytes.Length - 1) As Byte
            For n As Integer = 0 To bytes.Length - 1
                ' Val reads the leading number, e.g. "12x" gives 12, and a value over 255
                ' overflows CByte and sends nothing.
                byteValue(n) = CByte(Val(bytes(n)))
            Next
            ComPort.Write(byteValue, 0, byteValue.Length)
        Catch
        End Try
    End Sub

    ' ============================================================================= UTILITY FUNCTIONS
    ' Get the list of the COM-Ports available
    Friend Function COM_GetPortNames() As String()
        ' The list is never empty, so callers must not treat "No ports" as a real port name.
        If SerialPort.GetPortNames().Length = 0 Then Return {"No ports"}
        Return SerialPort.GetPortNames()
    End Function

    Friend Function COM_GetStatus() As String
        If ComPort.IsOpen Then Return "OPENED" Else Return "CLOSED"
    End Function

    Friend Function COM_GetDSR() As Boolean
        If Not ComPort.IsOpen Then Return False
        Return ComPort.DsrHolding
    End Function

    Friend Function COM_GetCTS() As Boolean
        If Not ComPort.IsOpen Then Return False
        Return ComPort.CtsHolding
    End Function

    Friend Sub COM_DiscardInBuffer()
        SyncLock (LockObj)
            If ComPort.IsOpen Then ComPort.DiscardInBuffer()
            ReceivedBuffer = ""
        End SyncLock
    End Sub

    Friend Sub COM_DiscardOutBuffer()
        If ComPort.IsOpen Then ComPort.DiscardOutBuffer()
    End Sub

    Friend Sub COM_EnableDTR()
        If ComPort.IsOpen Then ComPort.DtrEnable = True
    End Sub

    Friend Sub COM_EnableRTS()
        If ComPort.IsOpen Then ComPort.RtsEnable = True
    End Sub

    Friend Sub COM_DisableDTR()
        If ComPort.IsOpen Then ComPort.DtrEnable = False
    End Sub

    Friend Sub COM_DisableRTS()
        If ComPort.IsOpen Then ComPort.RtsEnable = False
    End Sub


End Module
