''' <summary>
''' The about dialog that "O aplikaciji" opens: the program's title and version.
''' </summary>
Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As New Label
    Friend WithEvents Button1 As New Button

    Public Sub New()
        Me.Text = "O aplikaciji"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ClientSize = New Size(260, 100)
        Label1.SetBounds(10, 10, 240, 45)
        Label1.TextAlign = ContentAlignment.MiddleCenter
        Label1.Text = My.Application.Info.Title & vbNewLine & "verzija " & My.Application.Info.Version.ToString(2)
        Button1.SetBounds(92, 65, 75, 23)
        Button1.Text = "OK"
        ' Shown modally, the dialog closes with OK on a click, and AcceptButton lets Enter do the
        ' same.
        Button1.DialogResult = DialogResult.OK
        Me.AcceptButton = Button1
        Me.Controls.Add(Label1)
        Me.Controls.Add(Button1)
    End Sub
End Class
