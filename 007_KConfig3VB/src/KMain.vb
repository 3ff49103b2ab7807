' The program's own dialog library, as far as the Scheduling dialog uses it.
Namespace Global.KMain

  ''' <summary>
  ''' The base form of the program's dialogs.
  ''' </summary>
  Public Class KDialog
    Inherits Form

    Public Sub New()
      StartPosition = FormStartPosition.CenterParent
      ShowInTaskbar = False
    End Sub
  End Class

  ''' <summary>
  ''' Shows a text to the user; with isQuestion an OK and a Cancel button, else OK alone.
  ''' </summary>
  Public Class MessageDialog
    Inherits KDialog

    Private Sub New(text As String, isQuestion As Boolean)
      Me.Text = Application.ProductName
      FormBorderStyle = FormBorderStyle.FixedDialog
      MinimizeBox = False
      MaximizeBox = False
      AutoSize = True
      AutoSizeMode = AutoSizeMode.GrowAndShrink
      Dim layout As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True, .Padding = New Padding(12)}
      layout.Controls.Add(New Label With {.Name = "lblText", .Text = text, .AutoSize = True, .MaximumSize = New Size(400, 0)})
      Dim buttons As New FlowLayoutPanel With {.AutoSize = True}
      Dim ok As New Button With {.Name = "btnOK", .Text = "OK", .DialogResult = DialogResult.OK}
      buttons.Controls.Add(ok)
      AcceptButton = ok
      If isQuestion Then
        Dim cancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .DialogResult = DialogResult.Cancel}
        buttons.Controls.Add(cancel)
        CancelButton = cancel
      End If
      layout.Controls.Add(buttons)
      Controls.Add(layout)
    End Sub

    Public Overloads Shared Function ShowDialog(owner As IWin32Window, text As String, isQuestion As Boolean) As DialogResult
      Using dlg As New MessageDialog(text, isQuestion)
        Return dlg.ShowDialog(owner)
      End Using
    End Function
  End Class
End Namespace
