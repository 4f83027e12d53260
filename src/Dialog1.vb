Public Class Dialog1

    ''' <summary>
    ''' Names the exe whose run could not get an Excel object.
    ''' </summary>
    Public Sub SetLable(ByVal sExeFileFullPath As String)
        Me.LabelMessage.Text = String.Format("{0} could not get an Excel application object through COM automation.{1}{1}" &
            "Please check that Microsoft Excel is installed and starts on this PC, repair it if needed, then run {0} again.", sExeFileFullPath, vbNewLine)
    End Sub

End Class
