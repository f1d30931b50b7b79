Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The fiscal printer stand-in (stubs/fiscal-printer) on a temporary link, for one test.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As String = Path.Combine(Path.GetTempPath(), "fp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly socat As Process

    Public Sub New(model As String, Optional options As String = "")
        Dim script As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/fiscal-printer")
        socat = Process.Start(New ProcessStartInfo("sh", script & " " & model & " " & Port & " " & options) With {.UseShellExecute = False})
        Dim deadline As Date = Date.Now.AddSeconds(10)
        Do Until File.Exists(Port) OrElse Date.Now > deadline
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' The stand-in's article count, read back through HillFiscal1.
    ''' </summary>
    Public Function ArticleCount() As Integer
        Dim fiscal As New HillFiscal1 With {.Port = Port, .BaudRate = "19200"}
        Return CInt(fiscal.UserCommandFP600("107;I")(1).sResponse.Split(","c)(2))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        socat.Kill()
        socat.WaitForExit()
        File.Delete(Port)
    End Sub
End Class

Module Support
    ''' <summary>
    ''' Runs body on a new STA thread, as the program runs its window, and rethrows its failure.
    ''' </summary>
    Sub OnUiThread(body As Action)
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     body()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>
    ''' Runs body on the UI thread and answers every modal window it opens with Yes (or OK).
    ''' Returns what they showed: a message box's text, another window's title.
    ''' </summary>
    Function Answering(body As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim answered As New HashSet(Of Form)
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If f.Modal AndAlso f.Visible AndAlso answered.Add(f) Then
                                           Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                           shown.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                                           f.DialogResult = DialogResult.Yes
                                       End If
                                   Next
                               End Sub
        timer.Start()
        body()
        timer.Dispose()
        Return shown
    End Function

    ''' <summary>
    ''' Shows Form2 as the program does. Its Load fills the letter table, which the program does
    ''' once: a test starts with an empty table, as the program starts.
    ''' </summary>
    Function OpenForm2() As Form2
        aSlova.Clear()
        Dim f As New Form2
        f.Show()
        Return f
    End Function

    Function Child(Of T As Component)(form As Form, name As String) As T
        Return CType(form.GetType().GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), T)
    End Function
End Module
