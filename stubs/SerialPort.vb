' Stand-in for System.IO.Ports.SerialPort on non-Windows builds: Mono's class never raises
' DataReceived and cannot open a pseudo-terminal. Only the members HillFiscal1 and Form2 call.
' Line settings are kept but not applied; the device path is opened as it is, a reader thread
' polls it, buffers what arrives and raises DataReceived. As on Windows, a port that is open is
' refused to a second SerialPort until the first closes it.
Imports System.IO.Ports
Imports System.Threading
Imports Mono.Unix
Imports Mono.Unix.Native

Public Class SerialPort
    Public Property PortName As String
    Public Property BaudRate As Integer
    Public Property DataBits As Integer
    Public Property Parity As System.IO.Ports.Parity
    Public Property StopBits As System.IO.Ports.StopBits
    Public Property Handshake As System.IO.Ports.Handshake
    Public Property Encoding As System.Text.Encoding
    Public Event DataReceived As SerialDataReceivedEventHandler

    Private stream As UnixStream
    Private reader As Thread
    Private received As New List(Of Byte)
    Private reading As Boolean
    Private Shared ReadOnly held As New HashSet(Of String)

    Public Shared Function GetPortNames() As String()
        Return System.IO.Ports.SerialPort.GetPortNames()
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return stream IsNot Nothing
        End Get
    End Property

    Public Sub Open()
        SyncLock held
            If held.Contains(PortName) Then Throw New UnauthorizedAccessException("Access to the port '" & PortName & "' is denied.")
            Dim fd As Integer = Syscall.open(PortName, OpenFlags.O_RDWR Or OpenFlags.O_NOCTTY)
            If fd < 0 Then Throw New IO.IOException("Cannot open " & PortName & ": " & Stdlib.GetLastError().ToString)
            held.Add(PortName)
            stream = New UnixStream(fd, True)
        End SyncLock
        reading = True
        reader = New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start(stream.Handle)
    End Sub

    ''' <summary>
    ''' Stops the reader before the descriptor is closed, so that no stale reader takes the reply
    ''' meant for the next port opened on the same descriptor number.
    ''' </summary>
    Public Sub Close()
        If stream Is Nothing Then Exit Sub
        reading = False
        If Thread.CurrentThread IsNot reader Then reader.Join()
        stream.Close()
        stream = Nothing
        SyncLock held
            held.Remove(PortName)
        End SyncLock
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    Private Sub ReadLoop(fd As Object)
        Dim chunk(4095) As Byte
        Dim fds() As Pollfd = {New Pollfd With {.fd = fd, .events = PollEvents.POLLIN}}
        Do While reading
            If Syscall.poll(fds, 50) <= 0 OrElse Not reading Then Continue Do
            ' A pseudo-terminal without its other side reports a hang-up at once: wait instead.
            If (fds(0).revents And PollEvents.POLLIN) = 0 Then Thread.Sleep(50) : Continue Do
            Dim n As Integer = stream.Read(chunk, 0, chunk.Length)
            If n <= 0 Then Continue Do
            SyncLock received
                received.AddRange(chunk.Take(n))
            End SyncLock
            RaiseEvent DataReceived(Me, Nothing)
        Loop
    End Sub

    Public ReadOnly Property BytesToRead As Integer
        Get
            SyncLock received
                Return received.Count
            End SyncLock
        End Get
    End Property

    Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        SyncLock received
            count = Math.Min(count, received.Count)
            received.CopyTo(0, buffer, offset, count)
            received.RemoveRange(0, count)
        End SyncLock
        Return count
    End Function

    Public Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        stream.Write(buffer, offset, count)
    End Sub
End Class
