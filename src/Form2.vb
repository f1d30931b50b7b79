' Detects which fiscal printer answers on the chosen COM port and baud rate, then clears its
' article list. Button1 sends "76;" to check the link, reads the second field of the "107;I" reply
' to pick the model, and records it in oPrinter and Label1; for "10000" a "90;" query picks the DP
' model. Button2 depends on that result: Button1 disables Button2 at the start and re-enables it
' only after detection fully succeeds. Button2 first requires the device totals to be zero, then
' deletes articles by a model-specific route and rewrites the article count in Label1 through
' SrediLabelu. Form2_Load fills aSlova, the port list and the baud rates.
Imports System.IO.Ports
Imports System.Threading
Imports System.Text
Imports TaldaZa.FPCommands

Public Class Form2
    ''' <summary>
    ''' Model code chosen by Button1 ("FP600", "FP550", "DP35", "DP25", "DP05" or "GP"), or empty.
    ''' Button2 branches on it and maps it to iLoc.
    ''' </summary>
    Dim oPrinter As String = ""
    Dim iS550 As Boolean = False
    Dim sLabel As String = ""

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Disabled first, so any failed detection below leaves deletion unavailable.
        Button2.Enabled = False
        If ComboBox1.Text = "" Then
            MsgBox("Odaberite COM port!")
            Exit Sub
        Else
            Dim fiscal As New HillFiscal1
            fiscal.BaudRate = cmbBR.Text
            fiscal.Port = ComboBox1.Text
            Dim vrac = fiscal.UserCommandFP600("76;")
            ' Three replies count as no answer: Nothing, an empty string, or a reply that does not
            ' split into exactly three comma fields. For example, "1,x" has two fields and starts
            ' with 1, so an extra line is added to the message.
            If vrac(1).sResponse Is Nothing Then
                MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj.", MsgBoxStyle.Critical)
                Label1.Text = ""

                Exit Sub
            ElseIf vrac(1).sResponse = "" Then
                MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj.", MsgBoxStyle.Critical)
                Label1.Text = ""

                Exit Sub
            ElseIf vrac(1).sResponse.Split(",").Length <> 3 Then
                Dim sErnisana As String = ""
                If Val(vrac(1).sResponse.Split(",")(0)) = 1 Then
                    sErnisana = vbNewLine & "Postoji nezatvoren isečak."
                End If


                MsgBox("Uredjaj se ne javlja. Proverite kabl i uredjaj." & sErnisana, MsgBoxStyle.Critical)
                Label1.Text = ""

                Exit Sub
            Else
                MsgBox("Uredjaj je povezan.", MsgBoxStyle.Information)
            End If


            ' The "107;I" reply must have three fields. The third is the article count, normalised
            ' through CInt when numeric, so "00012" becomes "12".
            vrac = fiscal.UserCommandFP600("107;I")
            If vrac(1).sResponse.Split(",").Length = 3 Then
                Dim broj As String = ""
                If IsNumeric(vrac(1).sResponse.Split(",")(2)) = True Then
                    broj = CInt(vrac(1).sResponse.Split(",")(2))
                Else
                    broj = vrac(1).sResponse.Split(",")(2)
                End If
                Dim iLoc As String = vrac(1).sResponse.Split(",")(1)
                ' The second field is compared as text, so "81000" matches but "081000" falls
                ' through to the unknown-device message.
                If iLoc = "81000" Then
                    Label1.Text = "uredjaj:FP600, lokacija 81.000, artikala " & broj
                    Label1.Tag = 81000
                    oPrinter = "FP600"
                ElseIf iLoc = "65023" Then
                    Label1.Text = "uredjaj:FP550, lokacija 65.023, artikala " & broj
                    Label1.Tag = 65023
                    oPrinter = "FP550"
                ElseIf iLoc = "10000" Then
                    ' For "10000" the "90;" reply must have six fields. The first two characters
                    ' of its fifth field choose the DP model.
                    vrac = fiscal.UserCommandFP600("90;")
                    If vrac(1).sResponse.Split(",").Length = 6 Then
                        Dim sNaziv = vrac(1).sResponse.Split(",")(4).Substring(0, 2)
                        If sNaziv = "SZ" Then
                            Label1.Text = "uredjaj:DP-35, lokacija 10.000" & vbNewLine
                            Label1.Tag = 10000
                            oPrinter = "DP35"
                        ElseIf sNaziv = "SD" Then
                            Label1.Text = "uredjaj:DP-25, lokacija 10.000" & vbNewLine
                            Label1.Tag = 10000
                            oPrinter = "DP25"

                        ElseIf sNaziv = "SI" Then
                            Label1.Text = "uredjaj:DP-05, lokacija 20.000" & vbNewLine
                            Label1.Tag = 10000
                            oPrinter = "DP05"

                        Else
                            MsgBox("Uredjaj nepoznat.")
                            Label1.Text = ""

                            Exit Sub
                        End If


                    Else
                        MsgBox("Uredjaj nepoznat.")
                        Label1.Text = ""
                        Exit Sub
                    End If
                    ' Replaces the text set in the branches above and appends the whole fifth
                    ' field of the "90;" reply.
                    Label1.Text = "uredjaj:" & oPrinter _
                    & ", lokacija 10.000, artikala " & broj _
                    & vbNewLine & "IBFM " & vrac(1).sResponse.Split(",")(4)
                    Label1.Tag = 10000
                ElseIf iLoc = "20000" Then
                    Label1.Text = "uredjaj:GP, lokacija 20.000, artikala " & broj
                    Label1.Tag = 20000
                    oPrinter = "GP"
                Else
                    MsgBox("Uredjaj nepoznat.")
                    Label1.Text = ""
                    Exit Sub
                End If
            Else
                MsgBox("Uredjaj nepoznat.")
                Label1.Text = ""
                Exit Sub
            End If
            ' GP and FP models get their second label line from a further "90;" query: _SIBFM
            ' followed by the fifth field from its third character on. SrediLabelu relies on the
            ' label having this two-line shape.
            If oPrinter = "GP" Or oPrinter.StartsWith("FP") Then
                vrac = fiscal.UserCommandFP600("90;")
                Label1.Text = Label1.Text & vbNewLine & "IBFM " & _
                    _SIBFM & vrac(1).sResponse.Split(",")(4).Substring(2)
            End If
            Button2.Enabled = True
        End If


    End Sub

    ''' <summary>
    ''' Replaces the last space-separated word of the label's first line with the new count and
    ''' keeps the second line. For example, "uredjaj:FP600, lokacija 81.000, artikala 350" with
    ''' "0001" becomes "... artikala 1".
    ''' </summary>
    Public Sub SrediLabelu(ByVal iArtikala As String)
        If IsNumeric(iArtikala) = True Then
            iArtikala = CInt(iArtikala)
        End If
        Dim sText = Label1.Text.Split(vbNewLine)(0)
        Dim sKon As String = ""
        For i As Integer = 0 To sText.Split(" ").Length - 1
            If i = sText.Split(" ").Length - 1 Then
                sKon = sKon & iArtikala
            Else
                sKon = sKon & sText.Split(" ")(i) & " "
            End If
        Next
        ' Substring(1) drops the first character of the piece that follows the split.
        Label1.Text = sKon.Replace(vbNewLine, "") & vbNewLine & Label1.Text.Split(vbNewLine)(1).Substring(1)
    End Sub

    ''' <summary>
    ''' Blocks the calling thread for 500 ms, then shows the step text and advances pbar by one.
    ''' Button2 makes four calls on the FP550/GP route and five on the other route, so pbar stays
    ''' within its maximum of 8.
    ''' </summary>
    Public Sub SDisplay(ByVal sText As String)
        Threading.Thread.Sleep(500)
        lblDisplay.Text = "..." & sText & "..."
        lblDisplay.Refresh()
        pbar.Value = pbar.Value + 1
        pbar.Refresh()
    End Sub


    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If MsgBox("Obrisati artikle?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            Exit Sub
        End If
        pbar.Maximum = 8
        pbar.Value = 0
        pbar.Visible = True
        lblDisplay.Visible = True
        Dim fiscal As New HillFiscal1

        fiscal.BaudRate = cmbBR.Text
        fiscal.Port = ComboBox1.Text
        SDisplay("ispitujem nuliranje")
        'Provera promet
        Dim vrac As SortedList(Of Integer, FPCommands)
        ' DP models send "67;", and the check runs only on a four-field reply: the fourth field
        ' from its eighth character on must be "0000". Other models send "110;" and need the sixth
        ' field (six-field reply) or the fifth field to convert to 0 with CDbl.
        If oPrinter.StartsWith("D") Then
            vrac = fiscal.UserCommandFP600("67;")
            If vrac(1).sResponse.Split(",").Length = 4 Then
                If vrac(1).sResponse.Split(",")(3).Substring(7) <> "0000" Then
                    pbar.Visible = False
                    lblDisplay.Text = ""
                    MsgBox("Kasa nije nulirana." & vbNewLine _
                    & "Brisanje nije moguce.", MsgBoxStyle.Critical)

                    Exit Sub
                End If
            End If
        Else
            vrac = fiscal.UserCommandFP600("110;")
            If vrac(1).sResponse.Split(",").Length = 6 Then
                If CDbl(vrac(1).sResponse.Split(",")(5)) <> 0 Then
                    pbar.Visible = False
                    lblDisplay.Text = ""
                    MsgBox("Kasa nije nulirana." & vbNewLine _
                           & "Brisanje nije moguce.", MsgBoxStyle.Critical)
                    Exit Sub
                End If
            Else
                If CDbl(vrac(1).sResponse.Split(",")(4)) <> 0 Then
                    pbar.Visible = False
                    lblDisplay.Text = ""
                    MsgBox("Kasa nije nulirana." & vbNewLine _
                           & "Brisanje nije moguce.", MsgBoxStyle.Critical)
                    Exit Sub
                End If

            End If
        End If

        ' Case Else covers the DP models.
        Dim iLoc As Integer
        Select Case oPrinter
            Case "FP600"
                iLoc = 81000
            Case "FP550"
                iLoc = 65023
            Case "GP"
                iLoc = 20000
            Case Else
                iLoc = 10000
        End Select
        SDisplay("brisem artikle")


        '------brisanje


        'Upis na prvo polje distribuiranog artikla
        SDisplay("Upisujem test artikal")
        ' The replies to these two writes are overwritten without being checked.
        vrac = fiscal.UserCommandFP600("107;PА" & iLoc & ",1.00,NevazeciPLU")
        vrac = fiscal.UserCommandFP600("107;PЂ" & iLoc & ",1.00,NevazeciPLU")
        'Brisem drugo
        If oPrinter = "FP550" Or oPrinter = "GP" Then
            ' FP550 and GP walk the list: "107;F" fetches the first entry and "107;N" each next
            ' one. A reply starting with "P" carries the article number in its second field, which
            ' is deleted with "107;D<n>".
            vrac = fiscal.UserCommandFP600("107;F")
            If vrac(1).sResponse.StartsWith("P") Then
                vrac = fiscal.UserCommandFP600("107;D" & CInt(vrac(1).sResponse.Split(",")(1)))
            End If
            Dim sLast As String = "P"
            ' The loop continues only while the delete reply is exactly "P". It ends on any other
            ' delete reply or on a "107;N" reply not starting with "P".
            Do While sLast = "P"
                vrac = fiscal.UserCommandFP600("107;N")
                If vrac(1).sResponse.StartsWith("P") Then
                    vrac = fiscal.UserCommandFP600("107;D" & CInt(vrac(1).sResponse.Split(",")(1)))
                    sLast = vrac(1).sResponse
                Else
                    Exit Do
                End If

            Loop
            vrac = fiscal.UserCommandFP600("107;I")

            SDisplay("kontrola upisa")

            If vrac(1).sResponse.Split(",").Length = 3 Then
                Dim isArtikala = vrac(1).sResponse.Split(",")(2)
                SrediLabelu(isArtikala)
                ' The third field is compared to 1 through implicit numeric conversion. A count of
                ' 0 or 1 counts as success, and the label is updated before this check either way.
                If vrac(1).sResponse.Split(",")(2) <= 1 Then
                    pbar.Visible = False
                    lblDisplay.Text = ""
                    MsgBox("Brisanje obavljeno!", MsgBoxStyle.Information)
                    Exit Sub
                End If
            End If
            pbar.Visible = False
            lblDisplay.Text = ""
            MsgBox("Brisanje nije obavljeno!", MsgBoxStyle.Critical)
        Else
            '--- za FP600 I GP i DP(vemac)
            SDisplay("brisem artikle")
            ' Sends a single range command, for example "107;D1,80999" for FP600. The range stops
            ' at iLoc - 1, short of iLoc where the test entries were written, which is why a
            ' remaining count of 1 still counts as success.
            vrac = fiscal.UserCommandFP600("107;D1," & iLoc - 1)
            vrac = fiscal.UserCommandFP600("107;I")

            SDisplay("kontrola upisa")

            If vrac(1).sResponse.Split(",").Length = 3 Then
                If vrac(1).sResponse.Split(",")(2) <= 1 Then
                    ' On this route the label is updated only when deletion succeeded.
                    Dim sTx As String = CInt(vrac(1).sResponse.Split(",")(2))
                    SrediLabelu(sTx)
                    pbar.Visible = False
                    lblDisplay.Text = ""
                    MsgBox("Brisanje obavljeno!", MsgBoxStyle.Information)
                    Exit Sub
                End If
            End If
            pbar.Visible = False
            lblDisplay.Text = ""
            MsgBox("Brisanje nije obavljeno!", MsgBoxStyle.Critical)
        End If
    End Sub
    Private Sub Form2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'decoder za fp550
        aSlova.Add(192, "А")
        aSlova.Add(193, "Б")
        aSlova.Add(194, "В")
        aSlova.Add(195, "Г")
        aSlova.Add(196, "Д")
        aSlova.Add(197, "Ж")
        aSlova.Add(198, "З")
        aSlova.Add(199, "Е")
        aSlova.Add(200, "И")
        aSlova.Add(202, "К")
        aSlova.Add(203, "Л")
        aSlova.Add(204, "М")
        aSlova.Add(205, "Н")
        aSlova.Add(206, "О")
        aSlova.Add(207, "П")
        aSlova.Add(208, "Р")
        aSlova.Add(209, "С")
        aSlova.Add(210, "Т")
        aSlova.Add(211, "У")
        aSlova.Add(212, "Ф")
        aSlova.Add(213, "Х")
        aSlova.Add(214, "Ц")
        aSlova.Add(215, "Ч")
        aSlova.Add(216, "Ш")
        aSlova.Add(138, "Љ")
        aSlova.Add(140, "Њ")
        aSlova.Add(142, "Ћ")
        aSlova.Add(143, "Џ")
        aSlova.Add(128, "Ђ")


        ' Runs after aSlova is filled, so the combo box gets the detected ports and the first one
        ' preselected.
        PortsRead()

        Dim i As Integer
        Dim intA As Integer()
        ' Seven rates, matched by the loop bound 0 To 6. The text defaults to 19200, which Button1
        ' and Button2 pass as BaudRate.
        intA = New Integer() {4800, 9600, 19200, 38400, 57600, 115200, 230400}

        cmbBR.Items.Clear()
        For i = 0 To 6
            cmbBR.Items.Add(intA(i))
        Next
        cmbBR.Text = 19200
        Label1.Text = ""
        ' Turns off cross-thread checking for all forms in the process.
        Form.CheckForIllegalCrossThreadCalls = False
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
    Sub PortsRead()

        ' The SortedDictionary collapses duplicate names returned by GetPortNames, and the empty
        ' Catch ignores the duplicate-key error. Its default string ordering lists "COM10" before
        ' "COM2".
        Dim mySerialDict As New SortedDictionary(Of String, String)
        Dim portNames As String() = SerialPort.GetPortNames()

        For Each port As String In portNames
            Console.WriteLine(port)
            Try
                mySerialDict.Add(port, port)
            Catch ex As Exception

            End Try
        Next

        For Each portName As String In mySerialDict.Keys
            ComboBox1.Items.Add(portName)
        Next

        ' First() throws when no port exists, and the Catch leaves the combo text unchanged.
        Try
            ComboBox1.Text = mySerialDict.First().Value
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The list is cleared first so switching modes never stacks entries. Checked offers the fixed
    ''' COM1–COM26 list, and unchecked re-reads the real ports.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        ComboBox1.Items.Clear()
        If sender.checked Then
            Dim lPorts() As String = {"COM1", "COM2", "COM3", _
                  "COM4", "COM5", "COM6", "COM7", "COM8", "COM9", "COM10", "COM11", "COM12", _
                  "COM13", "COM14", "COM15", "COM16", "COM17", "COM18", "COM19", "COM20", "COM21", _
                  "COM22", "COM23", "COM24", "COM25", "COM26"}
            Dim i As Integer
            For i = 0 To lPorts.Length - 1
                ComboBox1.Items.Add(lPorts(i))
            Next

        Else
            PortsRead()
        End If
    End Sub

    Private Sub ToolStripButton2_Click(sender As Object, e As EventArgs) Handles ToolStripButton2.Click
        Me.Close()
    End Sub

    Private Sub ToolStripButton1_Click(sender As Object, e As EventArgs) Handles ToolStripButton1.Click
        ' Shown modally, so Form2 waits until it closes.
        Dim fAbout As New Form1

        fAbout.ShowDialog()

    End Sub


End Class
