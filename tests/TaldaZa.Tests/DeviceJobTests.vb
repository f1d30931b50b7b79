''' <summary>
''' Identify ("Poveži se") and erase ("Obriši artikle") through Form2 on the fiscal printer stand-in.
''' </summary>
Public Class DeviceJobTests
    ''' <summary>
    ''' Picks the port, clicks "Poveži se", then "Obriši artikle" when it is enabled; returns the
    ''' message boxes shown and Label1 after each step.
    ''' </summary>
    Private Function IdentifyAndErase(port As String) As (Messages As List(Of String), Identified As String, Erased As String)
        ' The tuple is filled inside the UI-thread lambda; OnUiThread joins that thread before the
        ' Return, so every field set there is visible here.
        Dim result As (Messages As List(Of String), Identified As String, Erased As String) = Nothing
        OnUiThread(Sub()
                       Using f As Form2 = OpenForm2()
                           Dim ports = Child(Of ComboBox)(f, "ComboBox1")
                           ports.Items.Add(port)
                           ports.Text = port
                           ' Answering answers every modal box with Yes, so the "Obrisati
                           ' artikle?" confirmation shown by Button2 is accepted and the erase
                           ' goes ahead.
                           result.Messages = Answering(Sub() Child(Of Button)(f, "Button1").PerformClick())
                           result.Identified = Child(Of Label)(f, "Label1").Text
                           ' Button2 stays disabled unless identification succeeded, so the erase
                           ' step, and Erased, are skipped after a failed connect.
                           If Child(Of Button)(f, "Button2").Enabled Then
                               result.Messages.AddRange(Answering(Sub() Child(Of Button)(f, "Button2").PerformClick()))
                               result.Erased = Child(Of Label)(f, "Label1").Text
                           End If
                       End Using
                   End Sub)
        Return result
    End Function

    <Fact>
    Sub Fp550IsIdentifiedAndErasedByWalk()
        Using printer As New StandIn("FP550", "--articles 3 --serial ДТ000123")
            Dim job = IdentifyAndErase(printer.Port)
            Assert.Equal("uredjaj:FP550, lokacija 65.023, artikala 3" & vbNewLine & "IBFM ДТ000123", job.Identified)
            Assert.Equal({"Uredjaj je povezan.", "Obrisati artikle?", "Brisanje obavljeno!"}, job.Messages)
            Assert.Equal("uredjaj:FP550, lokacija 65.023, artikala 0" & vbNewLine & "IBFM ДТ000123", job.Erased)
            ' ArticleCount opens the port anew after the form is disposed and asks 107;I, so the
            ' erase is checked on the device itself and not only on the label.
            Assert.Equal(0, printer.ArticleCount())
        End Using
    End Sub

    <Fact>
    Sub Fp600IsErasedByRangeKeepingTheTestArticle()
        Using printer As New StandIn("FP600", "--articles 2")
            Dim job = IdentifyAndErase(printer.Port)
            Assert.StartsWith("uredjaj:FP600, lokacija 81.000, artikala 2", job.Identified)
            Assert.Equal("Brisanje obavljeno!", job.Messages.Last())
            ' The count drops from 2 to 1, so one article is left after the erase.
            Assert.StartsWith("uredjaj:FP600, lokacija 81.000, artikala 1" & vbNewLine, job.Erased)
            Assert.Equal(1, printer.ArticleCount())
        End Using
    End Sub

    <Fact>
    Sub Dp25IsIdentifiedBySerialAndErasedAfter67()
        Using printer As New StandIn("DP25", "--articles 4 --serial SD445566")
            Dim job = IdentifyAndErase(printer.Port)
            Assert.Equal("uredjaj:DP25, lokacija 10.000, artikala 4" & vbNewLine & "IBFM SD445566", job.Identified)
            Assert.Equal("Brisanje obavljeno!", job.Messages.Last())
            ' Four articles go in and one remains, as in the FP600 case.
            Assert.Equal(1, printer.ArticleCount())
        End Using
    End Sub

    <Fact>
    Sub RegisterNotZeroedRefusesTheErase()
        For Each model As String In {"FP550", "DP35"}
            Using printer As New StandIn(model, "--articles 3 --turnover 150.00")
                Dim job = IdentifyAndErase(printer.Port)
                Assert.Equal("Kasa nije nulirana." & vbNewLine & "Brisanje nije moguce.", job.Messages.Last())
                ' A refused erase leaves all three articles in place.
                Assert.Equal(3, printer.ArticleCount())
            End Using
        Next
    End Sub

    <Fact>
    Sub ConnectWithoutPortOrAnswerLeavesEraseDisabled()
        Using printer As New StandIn("GP"), other As New StandIn("GP", "--state P")
            OnUiThread(Sub()
                           Using f As Form2 = OpenForm2()
                               Dim ports = Child(Of ComboBox)(f, "ComboBox1")
                               ' With no item selected, Button1 asks for a port and shows no
                               ' device message.
                               ports.SelectedIndex = -1
                               Assert.Equal({"Odaberite COM port!"}, Answering(Sub() Child(Of Button)(f, "Button1").PerformClick()))
                               ports.Items.Add("/nonexistent/port")
                               ports.Text = "/nonexistent/port"
                               ' A path that cannot be opened gets the same message as a device
                               ' that does not answer.
                               Assert.Equal({"Uredjaj se ne javlja. Proverite kabl i uredjaj."}, Answering(Sub() Child(Of Button)(f, "Button1").PerformClick()))
                               Assert.False(Child(Of Button)(f, "Button2").Enabled)
                               ' Identified on one port, then a port whose device answers the state
                               ' query with other text: the erase is disabled again.
                               ports.Items.AddRange({printer.Port, other.Port})
                               ports.Text = printer.Port
                               ' The messages are discarded here; only the enabled state of
                               ' Button2 after a good identification matters.
                               Answering(Sub() Child(Of Button)(f, "Button1").PerformClick())
                               Assert.True(Child(Of Button)(f, "Button2").Enabled)
                               ports.Text = other.Port
                               ' This device does answer, but its state reply is other text, and
                               ' the form reports it the same way as silence and disables the
                               ' erase again.
                               Assert.Equal({"Uredjaj se ne javlja. Proverite kabl i uredjaj."}, Answering(Sub() Child(Of Button)(f, "Button1").PerformClick()))
                               Assert.False(Child(Of Button)(f, "Button2").Enabled)
                           End Using
                       End Sub)
        End Using
    End Sub
End Class
