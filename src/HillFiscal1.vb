' Drives a fiscal printer over a serial port: each line of caller text of the form code;data is
' wrapped into a framed, checksummed packet, written to the port, and paired with the reply that
' the DataReceived handler extracts. The sending methods and the handler meet through the
' pvResponse field and a shared ManualResetEvent. The sender resets the event under
' expectedEchoLock, writes, and then waits up to 15 seconds. Meanwhile the handler parses a
' complete 01…03 frame, stores its data and sets the event. Commands go out one at a time, so each
' reply has to arrive before the next write.
Imports System.ComponentModel
Imports System.Threading
Imports System.IO
Imports System.IO.Ports
Imports System.Text

Public Class HillFiscal1
    Implements IDisposable

#Region "Properties"
    Private handle As IntPtr
    Private comp As New Component()
    Private disposed As Boolean = False
    Private Declare Function CloseHandle Lib "Kernel32" (ByVal handle As IntPtr) As Boolean
    Public sError As String
    Dim _eTip As eFiscalRegisterType
    Public Property eTip() As eFiscalRegisterType
        Get
            Return _eTip
        End Get

        Set(ByVal value As eFiscalRegisterType)
            _eTip = value
        End Set
    End Property
    Dim _BaudRate As String
    Public Property BaudRate() As String
        Get
            Return _BaudRate
        End Get

        Set(ByVal value As String)
            _BaudRate = value
        End Set
    End Property
    Dim _sFile As String
    Public Property sFile() As String
        Get
            Return _sFile
        End Get

        Set(ByVal value As String)
            _sFile = value
        End Set
    End Property
    Dim _Port As String
    Public Property Port() As String
        Get
            Return _Port
        End Get

        Set(ByVal value As String)
            _Port = value
        End Set
    End Property
    Dim _sReadFile As String

    Public Property sReadFile() As String
        Get
            Return _sReadFile
        End Get
        Set(ByVal value As String)
            _sReadFile = value
        End Set
    End Property

    Dim _iLastReceipt As Integer
    Public Property LastReceipt() As Integer
        Get
            Return _iLastReceipt
        End Get

        Set(ByVal value As Integer)
            _iLastReceipt = value
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Closes the component and the port only when called from Dispose(). The handle is closed and
    ''' zeroed on either path, and the disposed flag makes later calls do nothing.
    ''' </summary>
    Private Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then : If disposing Then : comp.Dispose()
                If spFP600 IsNot Nothing Then spFP600.Close()
            End If
            CloseHandle(handle)
            handle = IntPtr.Zero
        End If
        disposed = True
    End Sub

#End Region
    ''' <summary>
    ''' Opens the port at once with 8 data bits, no parity, one stop bit and no handshake. An open
    ''' failure is swallowed, so callers see it only through spFP600.IsOpen. sBaudRate is converted
    ''' to the Integer BaudRate of SerialPort, so a non-numeric value throws here.
    ''' </summary>
    Public Sub New(iTip As eFiscalRegisterType, Optional sFilePath As String = "", Optional sPort As String = "COM1", Optional sBaudRate As String = "19200")
        _eTip = iTip
        _sFile = sFilePath
        _iLastReceipt = 0
        _Port = sPort
        _BaudRate = sBaudRate


        spFP600 = New SerialPort
        With spFP600
            .PortName = Port
            .BaudRate = BaudRate
            .DataBits = 8
            .Parity = Parity.None
            .StopBits = StopBits.One
            .Handshake = Handshake.None
        End With
        spFP600.Encoding = System.Text.Encoding.Unicode
        Try
            Me.spFP600.Open()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Leaves spFP600 as Nothing. Dispose and UserCommandFP600 check for that, and UserCommandFP600
    ''' builds the port from Port and BaudRate, so those must be set first.
    ''' </summary>
    Sub New()

    End Sub

    Public WithEvents spFP600 As SerialPort
    ''' <summary>
    ''' Sequence character of every frame. It stays in 32..120 and advances once per send call, so
    ''' all lines in one call share a value; 120 wraps back to 32.
    ''' </summary>
    Private m_lSequence As Integer = 32
    ''' <summary>
    ''' The same list object is cleared and returned by every send call, so the next call empties a
    ''' result the caller still holds.
    ''' </summary>
    Private oComands As New SortedList(Of Integer, FPCommands)
    ''' <summary>
    ''' Holds the last chunk that did not end in 03, so the handler can join it with the next chunk.
    ''' </summary>
    Private serialBuffer As String = ""
    ''' <summary>
    ''' Appends the checksum and the 03 terminator. The sum covers every code page 1251 byte after
    ''' the first, so the leading 01 is excluded. Each of its four low hex nibbles, most significant
    ''' first, becomes Chr(48 + nibble). For example, a sum of 419 (0x1A3) gives nibbles 0, 1, 10, 3
    ''' and the text "01:3". An empty string gives "0000".
    ''' </summary>
    Public Function PrepareCommandFP600(sText As String) As String
        Dim btText() As Byte
        Dim iSum As Long
        Dim i As Integer

        btText = Encoding.GetEncoding(1251).GetBytes(sText)
        For i = 1 To UBound(btText)
            iSum = iSum + btText(i)
        Next i
        sText = sText & Chr(iSum \ 4096 Mod 16 + 48) & Chr(iSum \ 256 Mod 16 + 48) & Chr(iSum \ 16 Mod 16 + 48) & Chr(iSum \ 1 Mod 16 + 48) & Chr(3)
        Return sText
    End Function
    Public Function UserCommandFP600(Optional freeText As String = "") As SortedList(Of Integer, FPCommands)
        Dim s As String = ""
        Dim sLine As String = s
        oComands.Clear()

        ' Each line must be an integer code, a semicolon, then the data. A line without a
        ' semicolon makes Substring throw, and because this loop is outside any Try, the exception
        ' leaves the method.
        For i = 0 To freeText.Split(vbLf).Length - 1
            s = freeText.Split(vbLf)(i)
            ' Frame: 01, length, sequence, code, data, 05. The length character is the data length
            ' plus 36, so "ABC" gives Chr(39). The code is sent as a single character, so "45;x"
            ' sends Chr(45).
            sLine = Chr(1) & Chr(Len(s.Substring(s.Split(";"c)(0).Length + 1)) + 6 + 30) & Chr(m_lSequence) & Chr(CInt(s.Split(";"c)(0))) & s.Substring(s.Split(";"c)(0).Length + 1) & Chr(5)
            ' Keys run 1..n in line order, which is the order the send loop writes them. The
            ' response starts as "0,0".
            oComands.Add(oComands.Count + 1, New FPCommands(0, freeText.Split(vbLf)(i), PrepareCommandFP600(sLine), "0,0"))

        Next


        ' Assigning a WithEvents field moves the Handles handler to the new port. A port that the
        ' constructor opened is closed first, so the new one can open the same COM port.
        If spFP600 IsNot Nothing Then spFP600.Close()
        Me.spFP600 = New SerialPort
        With spFP600
            .PortName = Me.Port
            .BaudRate = Me.BaudRate
            .DataBits = 8
            .Parity = Parity.None
            .StopBits = StopBits.One
            .Handshake = Handshake.None
        End With
        Try
            spFP600.Open()
        Catch ex As Exception

        End Try

        serialBuffer = ""
        ' If the port would not open, the commands come back unsent, each still holding "0,0".
        If spFP600.IsOpen = False Then : Return oComands : End If

        Try
            For Each key As Integer In oComands.Keys
                Dim c As FPCommands = oComands.Item(key)
                Dim bSend() As Byte = Encoding.GetEncoding(1251).GetBytes(c.sCommand)

                ' Reset under the handler's lock so it cannot interleave with a handler that is
                ' parsing a frame and setting the event.
                SyncLock expectedEchoLock
                    expectedEchoReceived.Reset()
                End SyncLock

                spFP600.Write(bSend, 0, bSend.Length)

                ' Waits up to 15 s. The result is not checked, so the response becomes whatever
                ' pvResponse holds at that point.
                expectedEchoReceived.WaitOne(15000)

                ' pvResponse is cleared after each read so the previous reply is not copied again
                ' if no new frame arrives.
                c.sResponse = pvResponse
                Console.WriteLine(c.sOriginalCommand & "/1")
                pvResponse = ""
            Next
            ' The port is closed both after the loop and on any error, so each call opens and
            ' releases the COM port itself.
            spFP600.Close()
        Catch ex As Exception
            spFP600.Close()
        End Try
        m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
        Return oComands
    End Function
    ''' <summary>
    ''' Uses the same framing and send loop as UserCommandFP600, but uses spFP600 as it is and
    ''' leaves it open. Errors while sending are swallowed, and the commands already answered keep
    ''' their responses.
    ''' </summary>
    Public Function UserCommandFP600_PortOpened(Optional freeText As String = "") As SortedList(Of Integer, FPCommands)
        Dim s As String = ""
        Dim sLine As String = s
        oComands.Clear()
        For i = 0 To freeText.Split(vbLf).Length - 1
            s = freeText.Split(vbLf)(i)
            sLine = Chr(1) & Chr(Len(s.Substring(s.Split(";"c)(0).Length + 1)) + 6 + 30) & Chr(m_lSequence) & Chr(CInt(s.Split(";"c)(0))) & s.Substring(s.Split(";"c)(0).Length + 1) & Chr(5)
            oComands.Add(oComands.Count + 1, New FPCommands(0, freeText.Split(vbLf)(i), PrepareCommandFP600(sLine), "0,0"))
        Next

        serialBuffer = ""
        If spFP600.IsOpen = False Then : Return oComands : End If
        Try
            For Each key As Integer In oComands.Keys
                Dim c As FPCommands = oComands.Item(key)
                Dim bSend() As Byte = Encoding.GetEncoding(1251).GetBytes(c.sCommand)
                SyncLock expectedEchoLock
                    expectedEchoReceived.Reset()
                End SyncLock

                spFP600.Write(bSend, 0, bSend.Length)

                expectedEchoReceived.WaitOne(15000)

                c.sResponse = pvResponse
                Console.WriteLine(c.sOriginalCommand)
                pvResponse = ""
            Next
        Catch ex As Exception

        End Try
        m_lSequence = IIf(m_lSequence >= 120, 32, m_lSequence + 1)
        Return oComands
    End Function

    Public Sub ClosePort()
        If spFP600.IsOpen Then spFP600.Close()
    End Sub

    ''' <summary>
    ''' Flips bit 0x40 of each character whose code is 128 or more, in place through the Mid
    ''' statement; lower codes pass unchanged. For example, code 200 becomes 136.
    ''' </summary>
    Private Function pvTranscodeFP600(ByVal sText As String, ByVal bToPrinter As Boolean) As String
        Dim i As Long
        Dim c As Long
        For i = 1 To Len(sText)
            c = Asc(Mid(sText, i, 1))
            Mid(sText, i, 1) = Chr(IIf(c >= 128, c Xor &H40, c))
        Next i
        Return sText
    End Function
    ''' <summary>
    ''' Data of the last accepted reply. The DataReceived handler writes it on the port's event
    ''' thread, and the sender reads it after the event wait.
    ''' </summary>
    Dim pvResponse As String
    ''' <summary>
    ''' Concatenates each byte's binary form without leading zeros and tests fixed character
    ''' positions in order. The first position holding "1" picks the message, with position 5 tested
    ''' last, and an empty string means none matched. A string shorter than a tested position makes
    ''' Substring throw to the caller.
    ''' </summary>
    Public Function RetStatus(b() As Byte) As String
        Dim s As String = ""

        For i As Integer = 0 To b.Length - 1
            s = s & Convert.ToString(b(i), 2)
        Next
        Console.WriteLine(s)
        Me.sError = ""


        If s.Substring(2, 1) = 1 Then
            sError = "Generalna greška"
        ElseIf s.Substring(3, 1) = 1 Then
            sError = "Pokvaren mehanizam"
        ElseIf s.Substring(4, 1) = 1 Then
            sError = "Displej nije povezan"
        ElseIf s.Substring(10, 1) = 1 Then
            sError = "Podignut poklopac"
        ElseIf s.Substring(20, 1) = 1 Then
            sError = "Papir pri kraju"
        ElseIf s.Substring(23, 1) = 1 Then
            sError = "Papir pri kraju"
        ElseIf s.Substring(22, 1) = 1 Then
            sError = "Papir pri kraju"
        ElseIf s.Substring(5, 1) = 1 Then
            sError = "Datum i vreme nisu zadati"
        End If
        Return sError


    End Function

    Private Sub sp600_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) _
Handles spFP600.DataReceived
        ' The 500 ms pause lets more of the reply arrive before BytesToRead is taken, so fewer
        ' chunks need joining.
        Thread.Sleep(500)
        SyncLock expectedEchoLock
            Try


                Dim lGroup1 As Integer, lGroup2 As Integer, bytesRead As Integer
                Dim byteData As Byte()
                Dim status As String
                Dim s As String
                bytesRead = spFP600.BytesToRead
                ReDim byteData(bytesRead - 1)

                spFP600.Read(byteData, 0, bytesRead)
                For i As Integer = 0 To byteData.Length - 1
                    s = s & byteData(i).ToString & ","
                Next i


                Try
                    ' If the aSlova lookup of bytes 36 and 37 throws, for instance when fewer than
                    ' 38 bytes arrived, "XX" is stored instead.
                    _SIBFM = aSlova(byteData(36)) & aSlova(byteData(37))
                Catch ex As Exception
                    _SIBFM = "XX"
                End Try

                ' Every chunk is appended as comma-separated decimal byte values to a daily
                ' cc<yyyyMMdd>.txt file in the application folder.
                File.AppendAllText(My.Application.Info.DirectoryPath & "/cc" & Now.ToString("yyyyMMdd") & ".txt", s & vbCrLf)

                status = System.Text.Encoding.Default.GetString(byteData)
                ' Only the latest unterminated chunk is kept. A chunk ending in 03 is prefixed
                ' with that chunk, which is then cleared.
                If Right(status, 1) <> Chr(3) Then
                    serialBuffer = status
                Else
                    status = serialBuffer & status
                    serialBuffer = ""
                End If

                ' A frame is accepted only if it starts with 01, its 05 lies past position 2, and
                ' the length character minus 32 is at least 4 and before the 05. Bytes before the
                ' first 01 are dropped and the loop retries. If there is no later 01, parsing
                ' ends.
                Do While Right(status, 1) = Chr(3)
                    If Left(status, 1) = Chr(1) Then
                        lGroup1 = InStr(status, Chr(5))
                        If lGroup1 > 2 Then
                            lGroup2 = Asc(Mid(status, 2, 1)) - 32
                            If lGroup2 >= 4 And lGroup2 < lGroup1 Then
                                ' When a 04 lies past position 4, the data ends just before it;
                                ' otherwise InStrRev gives 0 and the length character decides. For
                                ' example, a 04 at position 12 gives Mid(status, 5, 7), the
                                ' characters at positions 5 through 11, which skips the 01,
                                ' length, sequence and code.
                                lGroup1 = InStrRev(status, Chr(4), lGroup1)

                                If lGroup1 > 4 Then
                                    lGroup2 = lGroup1 - 1
                                End If
                                pvResponse = pvTranscodeFP600(Mid$(status, 5, lGroup2 - 4), False)
                                ' The event is set only for a frame that passes these checks.
                                ' Otherwise the sender's wait runs to its 15 s timeout.
                                expectedEchoReceived.Set()
                            End If
                        End If
                        Exit Do
                    Else
                        lGroup1 = InStr(status, Chr(1))

                        If lGroup1 > 1 Then
                            status = Mid$(status, lGroup1)
                        Else
                            Exit Do
                        End If
                    End If


                Loop
            Catch ex As Exception

            End Try


        End SyncLock


    End Sub
    ''' <summary>
    ''' Parses like the main handler but has no Handles clause. It pauses 150 ms, decodes as
    ''' Unicode, does not join partial chunks and writes no log file. It also copies the six
    ''' characters after 04 into b, and any failure in that copy is swallowed.
    ''' </summary>
    Private Sub sp600_DataReceived1(sender As Object, e As SerialDataReceivedEventArgs)
        Thread.Sleep(150)
        SyncLock expectedEchoLock
            Try


                Dim lGroup1 As Integer, lGroup2 As Integer, bytesRead As Integer
                Dim byteData As Byte()
                Dim status As String
                bytesRead = spFP600.BytesToRead
                ReDim byteData(bytesRead - 1)

                spFP600.Read(byteData, 0, bytesRead)
                status = System.Text.Encoding.Unicode.GetString(byteData)
                Do
                    Console.WriteLine("op - " & status)
                    If Right(status, 1) = Chr(3) Then
                        If Left(status, 1) = Chr(1) Then
                            lGroup1 = InStr(status, Chr(5))
                            If lGroup1 > 2 Then
                                lGroup2 = Asc(Mid(status, 2, 1)) - 32
                                If lGroup2 >= 4 And lGroup2 < lGroup1 Then
                                    lGroup1 = InStrRev(status, Chr(4), lGroup1)

                                    If lGroup1 > 4 Then
                                        Dim b As Byte()
                                        Dim bc As Integer
                                        Try


                                            ReDim b(5)
                                            bc = 0
                                            Do
                                                b(bc) = Asc(Mid((status), lGroup1 + 1, 6).Substring(bc, 1))
                                                bc += 1
                                            Loop While bc <= 5
                                        Catch ex As Exception
                                        End Try
                                        lGroup2 = lGroup1 - 1


                                    End If
                                    pvResponse = pvTranscodeFP600(Mid$(status, 5, lGroup2 - 4), False)
                                    Console.WriteLine("endlokovao" & (Date.Now - Date.MinValue).TotalMilliseconds)
                                    expectedEchoReceived.Set()
                                End If
                            End If
                            Exit Do
                        Else
                            lGroup1 = InStr(status, Chr(1))

                            If lGroup1 > 1 Then
                                status = Mid$(status, lGroup1)
                            Else
                                Exit Do
                            End If
                        End If
                    Else
                        Exit Do
                    End If


                Loop
            Catch ex As Exception

            End Try
        End SyncLock


    End Sub


    ''' <summary>
    ''' Shared, so every HillFiscal1 instance uses the same lock and event; a reply on one
    ''' instance's port also releases a wait on another.
    ''' </summary>
    Private Shared expectedEchoLock As New Object()
    Private Shared expectedEchoReceived As New ManualResetEvent(False)

End Class

''' <summary>
''' One command line with its framed packet and reply. The send methods pass 0 for eComand, and the
''' response is replaced by pvResponse after each wait.
''' </summary>
Public Class FPCommands
    Public eComand As Integer
    Public sOriginalCommand As String
    Public sCommand As String
    Public sResponse As String

    Public Sub New(ByVal _eComand As Integer, _sOriginalCommand As String, _sCommand As String, _sresponse As String)
        eComand = _eComand
        sCommand = _sCommand
        sResponse = _sresponse
        sOriginalCommand = _sOriginalCommand
    End Sub

    Public Overrides Function ToString() As String
        Return eComand.ToString & " " & sOriginalCommand & " " & sCommand & " response: " & sResponse
    End Function
End Class
