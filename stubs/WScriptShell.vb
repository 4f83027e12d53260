' Stand-in for Windows Script Host's WScript.Shell object, which is not to be had here: only Popup,
' which RunExcelMacro calls. CreateObject("WScript.Shell") finds WshShell by its ProgId.
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell

    ''' <summary>
    ''' Shows Text under Title with an OK button. Returns 1 when OK is pressed, or -1 when the
    ''' popup closes itself after SecondsToWait seconds (0 waits for the user).
    ''' </summary>
    Public Function Popup(ByVal Text As String, Optional ByVal SecondsToWait As Integer = 0, Optional ByVal Title As String = "") As Integer
        Using frm As New Form(), lbl As New Label(), btn As New Button(), tmr As New Timer()
            frm.Text = Title
            frm.FormBorderStyle = FormBorderStyle.FixedDialog
            frm.StartPosition = FormStartPosition.CenterScreen
            frm.MinimizeBox = False
            frm.MaximizeBox = False
            frm.ClientSize = New System.Drawing.Size(380, 110)
            lbl.SetBounds(12, 12, 356, 56)
            lbl.Text = Text
            btn.SetBounds(293, 76, 75, 25)
            btn.Text = "OK"
            btn.DialogResult = DialogResult.OK
            frm.Controls.Add(lbl)
            frm.Controls.Add(btn)
            frm.AcceptButton = btn
            If SecondsToWait > 0 Then
                tmr.Interval = SecondsToWait * 1000
                AddHandler tmr.Tick, Sub() frm.Close()
                tmr.Start()
            End If
            Return If(frm.ShowDialog() = DialogResult.OK, 1, -1)
        End Using
    End Function

End Class
