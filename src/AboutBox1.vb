Imports System.IO 'Needed to work with files.(System, Microsoft.VisualBasic, System.Data, System.Drawing, System.Diagnostics, System.Windows.Forms)
Imports System.Windows

Public NotInheritable Class AboutBox1

    Private m_Version As String, m_Text As String

    Public Sub New(sVersion As String, sText As String)
        InitializeComponent()
        m_Version = sVersion
        m_Text = sText
    End Sub

    Private Sub AboutBox1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set the title of the form.
        Dim applicationTitle As String
        ' With an empty assembly title, the assembly name without extension is used.
        If My.Application.Info.Title <> "" Then
            applicationTitle = My.Application.Info.Title
        Else
            applicationTitle = System.IO.Path.GetFileNameWithoutExtension(My.Application.Info.AssemblyName)
        End If
        Me.Text = String.Format("About {0}", applicationTitle)
        ' Initialize all of the text displayed on the About Box.
        Me.LabelProductName.Text = My.Application.Info.ProductName
        ' The version comes from the constructor argument, not from the assembly information.
        Me.LabelVersion.Text = String.Format("Version {0}", m_Version)
        Me.LabelCopyright.Text = My.Application.Info.Copyright
        Me.LabelCompanyName.Text = My.Application.Info.CompanyName
        ' The caller's text is appended directly after the assembly description with no separator,
        ' so it must bring its own line break or spacing; a Nothing value adds nothing.
        Me.TextBoxDescription.Text = My.Application.Info.Description + m_Text

        ' Every control has TabIndex 0, so this sets the starting focus on OK, which is also the
        ' Accept and Cancel button.
        OKButton.Select()

        'Write log
        LogOut("Dialog About loaded.")
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click

        'Write log
        LogOut("Dialog About, OK botton clicked.")

        Me.Close()
    End Sub

    ''' <summary>
    ''' The object found here replaces whatever _objExcelApp held before.
    ''' </summary>
    Private Sub btn_TestExcelCOM_Click(sender As System.Object, e As System.EventArgs) Handles btn_TestExcelCOM.Click

        ' Write log
        LogOut("Dialog About, Test Excel COM button clicked.")
        'Test the existence of Excel
        If CheckIfExcelInstalled() = True Then ' If Excel is installed
            ' Declare
            Dim is_ExcelApp_new As Boolean
            Dim frmSplash As SplashScreen1 = Nothing
            Dim fSkipMessage As Boolean = False
            Dim sExcelVer As String = ""
            Dim fShowFailure As Boolean = False

            ' Check whether there is an instace of Excel already running and if so, attach to it
            _objExcelApp = GetExcelAppObject(_sTitle, is_ExcelApp_new, frmSplash, fSkipMessage)

            'If GetExcelAppObject() failed ...
            If _objExcelApp Is Nothing Then

                'Write log
                Dim sFailedMsg As String = "Attempt to get ExcelAppObject failed."
                ' Logged before the modal message box, so the entry is written while the box waits
                ' for the user.
                LogOut(sFailedMsg)

                MsgBox(sFailedMsg, MsgBoxStyle.Exclamation, _sTitleShort)

                'Set this variable
                fShowFailure = True

            Else

                'Write log
                LogOut("Not NULL _objExcelApp. Need to get Excel's version.")

                'Get Excel version
                sExcelVer = GetExcelVersion(_objExcelApp)

                'If GetExcelVersion() failed ...
                If sExcelVer = "" Then

                    'Write log
                    Dim sFailedMsg As String = "Excel object has been created, but attempt to get Excel's version info failed."
                    LogOut(sFailedMsg)

                    MsgBox(sFailedMsg, MsgBoxStyle.Exclamation, _sTitleShort)

                    'Set this variable
                    fShowFailure = True

                Else

                    'Write log
                    'It seems like we are working with COM interop. Fine and good.
                    Dim sSuccessMsg As String = String.Format("Successfully detected Microsoft Excel {0}", sExcelVer)
                    LogOut(sSuccessMsg)

                    'Notify the user
                    MsgBox(sSuccessMsg, MsgBoxStyle.Information, _sTitleShort)

                End If

            End If

            ' The help dialog opens only when Excel is installed but no object or no version could
            ' be obtained; when Excel is not installed, only the message box is shown.
            If fShowFailure = True Then

                'Did we get an error?

                'Get user input
                Dim myDialog As New Dialog1
                myDialog.Text = _sTitle
                myDialog.SetLable(_exeFileFullPath)

                'Write log
                LogOut("myDialog.ShowDialog()")

                myDialog.ShowDialog()
                myDialog.Dispose()

            End If
        Else ' If Excel is not installed
            'Notify the user
            MsgBox("It seems like Excel is not instaled on this PC.", MsgBoxStyle.Exclamation _
                       , _sTitleShort)
        End If

    End Sub

End Class
