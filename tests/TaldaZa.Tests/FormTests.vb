''' <summary>
''' The window's own jobs: start, free port choice, About and Close.
''' </summary>
Public Class FormTests
    <Fact>
    Sub StartFillsBaudAndPortLists()
        OnUiThread(Sub()
                       Using f As Form2 = OpenForm2()
                           Dim baud = Child(Of ComboBox)(f, "cmbBR")
                           ' The baud list holds Integers, not strings, and 19200 is the one
                           ' preselected.
                           Assert.Equal({4800, 9600, 19200, 38400, 57600, 115200, 230400}, baud.Items.Cast(Of Integer))
                           Assert.Equal("19200", baud.Text)
                           ' The form's port list equals the system's port names with duplicates
                           ' removed, sorted by name.
                           Dim found = IO.Ports.SerialPort.GetPortNames().Distinct().OrderBy(Function(p) p)
                           Assert.Equal(found, Child(Of ComboBox)(f, "ComboBox1").Items.Cast(Of String))
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Sub FreePortChoiceListsCom1To26AndBack()
        OnUiThread(Sub()
                       Using f As Form2 = OpenForm2()
                           Dim ports = Child(Of ComboBox)(f, "ComboBox1")
                           Dim found = ports.Items.Cast(Of String).ToList()
                           ' Checking CheckBox1 replaces the detected ports with COM1 to COM26;
                           ' unchecking it restores the detected list in its earlier order.
                           Child(Of CheckBox)(f, "CheckBox1").Checked = True
                           Assert.Equal(Enumerable.Range(1, 26).Select(Function(i) "COM" & i), ports.Items.Cast(Of String))
                           Child(Of CheckBox)(f, "CheckBox1").Checked = False
                           Assert.Equal(found, ports.Items.Cast(Of String))
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Sub AboutOpensForm1AndZatvoriCloses()
        OnUiThread(Sub()
                       ' Not in a Using block, because ToolStripButton2 closes the form; a form
                       ' opened with Show is disposed on Close, which the last assert checks.
                       Dim f As Form2 = OpenForm2()
                       ' Form1 has no message-box text field, so Answering records its title, "O
                       ' aplikaciji".
                       Dim shown = Answering(Sub() Child(Of ToolStripButton)(f, "ToolStripButton1").PerformClick())
                       Assert.Equal({"O aplikaciji"}, shown)
                       Child(Of ToolStripButton)(f, "ToolStripButton2").PerformClick()
                       Assert.True(f.IsDisposed)
                   End Sub)
    End Sub
End Class
