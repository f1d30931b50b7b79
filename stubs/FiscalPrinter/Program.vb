' Stand-in for the fiscal cash register, which this machine lacks: reads the program's frames on
' standard input and writes the replies on standard output (the script ../fiscal-printer puts it
' behind a pseudo-terminal). It keeps an article memory and a turnover and answers from them.
' Usage: FiscalPrinter MODEL [--serial S] [--articles N] [--turnover T] [--state S] [--split C]
'   MODEL: FP600, FP550, GP, DP35, DP25 or DP05.
Imports System.Globalization
Imports System.IO
Imports System.Text

Module Program
    ReadOnly Win1251 As Encoding = Encoding.GetEncoding(1251)
    ReadOnly Capacities As New Dictionary(Of String, Integer) From {
        {"FP600", 81000}, {"FP550", 65023}, {"GP", 20000}, {"DP35", 10000}, {"DP25", 10000}, {"DP05", 10000}}
    ReadOnly SerialPrefixes As New Dictionary(Of String, String) From {{"DP35", "SZ"}, {"DP25", "SD"}, {"DP05", "SI"}}

    Dim model As String
    Dim capacity As Integer
    Dim serial As String
    Dim turnover As Decimal
    ' The reply to 76 (receipt state).
    Dim state As String = "0,0,0"
    ' The command whose replies are written in two parts, a second apart.
    Dim splitCommand As Integer
    ' Article number to "tax letter,price,name".
    Dim articles As New SortedDictionary(Of Integer, String)
    ' The article that 107;F or 107;N returned last.
    Dim cursor As Integer

    Function Main(args() As String) As Integer
        model = args(0).ToUpperInvariant()
        capacity = Capacities(model)
        serial = If(SerialPrefixes.ContainsKey(model), SerialPrefixes(model), "ДТ") & "000123"
        For i As Integer = 1 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--serial" : serial = args(i + 1)
                Case "--turnover" : turnover = Decimal.Parse(args(i + 1), CultureInfo.InvariantCulture)
                Case "--state" : state = args(i + 1)
                Case "--split" : splitCommand = CInt(args(i + 1))
                Case "--articles"
                    For n As Integer = 1 To CInt(args(i + 1))
                        articles(n) = "А,1.00,Artikal " & n
                    Next
            End Select
        Next

        Dim input As Stream = Console.OpenStandardInput()
        Dim output As Stream = Console.OpenStandardOutput()
        Dim frame As New List(Of Byte)
        Do
            Dim b As Integer = input.ReadByte()
            If b < 0 Then Return 0
            If b = 1 Then frame.Clear()
            frame.Add(CByte(b))
            If b = 3 AndAlso frame(0) = 1 Then
                Dim reply() As Byte = Answer(frame.ToArray())
                Dim half As Integer = If(frame.Count > 3 AndAlso frame(3) = splitCommand, reply.Length \ 2, reply.Length)
                output.Write(reply, 0, half)
                output.Flush()
                If half < reply.Length Then Threading.Thread.Sleep(1000)
                output.Write(reply, half, reply.Length - half)
                output.Flush()
                frame.Clear()
            End If
        Loop
    End Function

    ''' <summary>
    ''' Low 16 bits of the byte sum, four nibbles each added to 48.
    ''' </summary>
    Function Checksum(bytes As IEnumerable(Of Byte)) As Byte()
        Dim sum As Integer = bytes.Sum(Function(x) CInt(x)) And &HFFFF
        Return {CByte((sum >> 12) + 48), CByte((sum >> 8 And 15) + 48), CByte((sum >> 4 And 15) + 48), CByte((sum And 15) + 48)}
    End Function

    ''' <summary>
    ''' Frame in: 01 len seq cmd data 05 checksum(4) 03. A wrong checksum gets a NAK (15h).
    ''' </summary>
    Function Answer(frame() As Byte) As Byte()
        Dim n05 As Integer = Array.IndexOf(frame, CByte(5))
        If n05 < 4 OrElse frame.Length <> n05 + 6 OrElse
            Not Checksum(frame.Skip(1).Take(n05)).SequenceEqual(frame.Skip(n05 + 1).Take(4)) Then Return {21}
        Dim data As String = Win1251.GetString(frame, 4, n05 - 4)
        Dim body As New List(Of Byte)
        Dim replyData() As Byte = Win1251.GetBytes(Execute(frame(3), data))
        body.Add(CByte(replyData.Length + 43))
        body.AddRange({frame(2), frame(3)})
        body.AddRange(replyData)
        body.AddRange({4, 128, 128, 128, 128, 128, 128, 5})
        Dim reply As New List(Of Byte) From {1}
        reply.AddRange(body)
        reply.AddRange(Checksum(body))
        reply.Add(3)
        Return reply.ToArray()
    End Function

    Function Execute(command As Integer, data As String) As String
        Select Case command
            Case 76 ' receipt state: none open, unless --state
                Return state
            Case 90 ' diagnostics: the serial is field 4, at data position 32
                Dim head As String = "1.00 " & model & "," & Date.Today.ToString("ddMMyy", CultureInfo.InvariantCulture) & ",0000,"
                Return head & New String("0"c, 31 - head.Length) & "," & serial & ",00000001"
            Case 67 ' daily totals: field 3 ends in "0000" only when zeroed
                Return "0,0,0,0000000" & CLng(turnover * 100).ToString("0000")
            Case 110 ' fiscal day: turnover in field 5
                Return "0,0,0,0,0," & turnover.ToString("0.00", CultureInfo.InvariantCulture)
            Case 107
                Return Articles107(data)
        End Select
        Return ""
    End Function

    Function Articles107(data As String) As String
        Dim fields() As String = data.Substring(1).Split(","c)
        Select Case data.Substring(0, 1)
            Case "I"
                Return "I," & capacity & "," & articles.Count
            Case "P" ' P<tax><number>,<price>,<name>
                Dim number As Integer = CInt(fields(0).Substring(1))
                If number < 1 OrElse number > capacity Then Return "F"
                articles(number) = data.Substring(1, 1) & "," & fields(1) & "," & fields(2)
                Return "P"
            Case "F"
                cursor = 0
                Return NextArticle()
            Case "N"
                Return NextArticle()
            Case "D" ' D<number> or D<from>,<to>
                Dim first As Integer = CInt(fields(0))
                Dim last As Integer = If(fields.Length > 1, CInt(fields(1)), first)
                Dim gone = articles.Keys.Where(Function(k) k >= first AndAlso k <= last).ToList()
                gone.ForEach(Sub(k) articles.Remove(k))
                Return If(gone.Count > 0, "P", "F")
        End Select
        Return "F"
    End Function

    Function NextArticle() As String
        For Each number As Integer In articles.Keys
            If number > cursor Then
                cursor = number
                Return "P," & number & "," & articles(number)
            End If
        Next
        Return "F"
    End Function
End Module
