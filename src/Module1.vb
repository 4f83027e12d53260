' Launches an Excel macro that turns a template workbook and an XML data file into a result
' document, and logs each step to an optional text log. Main shows a splash screen, prepares the
' log, closes older copies of itself and attaches to or starts Excel over COM. It then collects
' the template, XML, result and add-in paths from the command line or an INI file and normalises
' them. CallExcelMacro tries up to three macro entry points in turn through the shared
' _objExcelApp. When no Excel object is available but a macro-enabled workbook sits beside the
' exe, Main writes the paths to a text file and opens that workbook through the shell instead;
' LogOut is called from every routine but writes only after PrepareLogFile has succeeded and
' _bLogON is set.
Imports System.IO
Imports Microsoft.Win32
Imports System.Text
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Microsoft.Office.Interop


Module Module1
    ''' <summary>
    ''' Path of the active log file. Only PrepareLogFile assigns it, after writing the header, and
    ''' LogOut reads it on every call.
    ''' </summary>
    Public _sLOGfile As String
    ''' <summary>
    ''' Win32 INI reader used by ReadFromINI. It copies at most nSize characters of the value into
    ''' the StringBuilder and falls back to lpDefault when the section or key is missing.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Assembly version followed by a fixed build label in parentheses; it is reused in the log
    ''' header, the window titles and the about box.
    ''' </summary>
    Public _appVersion As String = String.Format("{0} ({1})", My.Application.Info.Version.ToString, "2020_12_21")
    ''' <summary>
    ''' The full and short window titles used for message boxes, dialogs and the popup.
    ''' </summary>
    Public _sTitle As String = String.Format("{0} ({1}) - Ver.:{2}", My.Application.Info.Title, My.Application.Info.CompanyName, _appVersion)
    Public _sTitleShort As String = String.Format("{0} - Ver.:{1}", My.Application.Info.Title, _appVersion)
    Public _exeDirectory As String = My.Application.Info.DirectoryPath
    Public _exeFileFullPath As String = System.Windows.Forms.Application.ExecutablePath
    Public _exeFileName As String = Path.GetFileName(System.Windows.Forms.Application.ExecutablePath)
    ''' <summary>
    ''' Base name of the exe without its extension; it names the companion log, INI, workbook and
    ''' text files.
    ''' </summary>
    Public _fileName As String = Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath)
    ''' <summary>
    ''' Gate for LogOut. While it is False every log call returns at once, so nothing is written.
    ''' </summary>
    Public _bLogON As Boolean = False
    ''' <summary>
    ''' Single Excel COM object shared by Main, OpenWorkbook and CallExcelMacro. It must be assigned
    ''' before either of the latter two is called.
    ''' </summary>
    Public _objExcelApp As Excel.Application = Nothing
    ''' <summary>
    ''' Fallback folder for the log and home of the workaround parameter file; Main creates it if it
    ''' is missing.
    ''' </summary>
    Public _sIxraRixPublicDir = "c:\Users\Public\Documents\IxraRix"

    ''' <summary>
    ''' An existing file is deleted and rewritten, so every run starts a fresh log that holds only
    ''' the header line. When the file is absent and bUseThisFileOnlyIfAlreadyExists is True,
    ''' nothing is created; Main's first call therefore keeps a log beside the exe only if one is
    ''' already there. Returns False and leaves _sLOGfile unchanged if the delete or the write
    ''' fails.
    ''' </summary>
    Public Function PrepareLogFile(ByVal sFileName As String, ByVal bUseThisFileOnlyIfAlreadyExists As Boolean) As Boolean
        If System.IO.File.Exists(sFileName) Then
            Try
                Kill(sFileName)
            Catch ex As Exception
                Return False
            End Try
        Else
            If bUseThisFileOnlyIfAlreadyExists Then
                Return False
            End If
        End If
        Try
            ' LogOut also uses file number 1. Both open and close it within one call, so the
            ' number is never held open between calls.
            FileOpen(1, sFileName, OpenMode.Output)
            PrintLine(1, "--- Ativity log of " + _exeFileName + String.Format(" Version {0}", _appVersion) + " --- (Now: " + DateTime.Now.ToString() + ")")
            PrintLine(1, "")
            FileClose(1)
            _sLOGfile = sFileName
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Sub Main()
        Dim sDir As New List(Of String)
        Dim sArgsList As New List(Of String)
        Dim iniFileName As String
        Dim xlsFileName As String
        Dim txtFileName As String
        Dim sMessage As String

        ' The three companion files share the exe's base name, e.g. Tool.exe looks for Tool.ini,
        ' Tool.xlsm and Tool.txt.
        iniFileName = _fileName + ".ini"
        xlsFileName = _fileName + ".xlsm"
        txtFileName = _fileName + ".txt"

        Dim bShowApp As Boolean = False
        Dim bSkipExcelAppUsing As Boolean = False
        Dim mySplashScreen As New SplashScreen1

        mySplashScreen.Version.Text = String.Format(mySplashScreen.Version.Text, My.Application.Info.Title, My.Application.Info.Version.ToString)
        mySplashScreen.Show()

        ' Create empty log file
        If Not Directory.Exists(_sIxraRixPublicDir) Then
            LogOut(String.Format("Directory doesn't exist, creating a new one: {0}", _sIxraRixPublicDir))
            Directory.CreateDirectory(_sIxraRixPublicDir)
        End If
        ' An existing log beside the exe is preferred; otherwise a new one is created in the
        ' public folder. If both attempts fail, logging stays off for the whole run.
        If PrepareLogFile(Path.Combine(_exeDirectory, _fileName + ".log"), True) Then
            _bLogON = True
        Else
            If PrepareLogFile(Path.Combine(_sIxraRixPublicDir, _fileName + ".log"), False) Then
                _bLogON = True
            Else
                _bLogON = False
            End If
        End If


        ' Log
        On Error GoTo Catch_Error
        ' From here on, a runtime error anywhere in Main is logged by Catch_Error and execution
        ' continues with the following statement instead of ending the program.
        LogOut("exeDirectory=" + _exeDirectory)
        LogOut("FileName=" + _fileName)
        LogOut("CommandLineArgs=" + Microsoft.VisualBasic.Command())
        LogOut("My.Application.CommandLineArgs.Count=" & My.Application.CommandLineArgs.Count.ToString)
        LogOut("Running with Admin access privileges: " & IsThisAppRunningAsAdmin.ToString)


        ' Check if no other instance of this application is running already, if then one of them will end itself.
        Dim myProcess As Process = System.Diagnostics.Process.GetCurrentProcess()
        Dim myProcessName As String = myProcess.ProcessName
        ' GetProcessesByName includes the current process, so a length above 1 means at least one
        ' other copy is running.
        Dim myRunningProcessArr As Process() = System.Diagnostics.Process.GetProcessesByName(myProcessName)
        If myRunningProcessArr.Length > 1 Then
            LogOut(String.Format("Detected another instance of {0} already running", myProcessName))
            For Each proc As Process In myRunningProcessArr
                ' Only copies that started earlier are asked to close, and each gets up to 500 ms
                ' to exit. When two copies race, the newer one survives: a copy started at
                ' 10:00:05 closes one started at 10:00:01.
                If proc.StartTime < myProcess.StartTime Then
                    proc.CloseMainWindow()
                    proc.WaitForExit(500)
                    LogOut(String.Format("Process of {0} ended.", proc.ProcessName))
                End If
            Next
        End If
        ' Counting again after the close requests catches copies that ignored CloseMainWindow or
        ' were still exiting. This copy then shows a popup that dismisses itself after two seconds
        ' and ends.
        If System.Diagnostics.Process.GetProcessesByName(myProcessName).Length > 1 Then
            mySplashScreen.Close()
            CreateObject("WScript.Shell").Popup(String.Format("Another instance of {0} is running already, can not continue.", myProcessName), 2, _sTitleShort)
            GoTo EndApp
        End If


        ' Check default location of XLSM file
        xlsFileName = Path.Combine(_exeDirectory, xlsFileName)
        ' A macro-enabled workbook beside the exe enables the shell-open fallback used when Excel
        ' automation fails. The same flag later suppresses the "Excel not available" dialog in
        ' GetExcelAppObject.
        If File.Exists(xlsFileName) Then
            LogOut(String.Format("File exists: {0}", xlsFileName))
            bSkipExcelAppUsing = True
        Else
            LogOut(String.Format("File doesn't exist: {0}", xlsFileName))
        End If
        LogOut(String.Format("(COM) bSkipExcelAppUsing={0}", bSkipExcelAppUsing))


        ' Get Excel App object
        If CheckIfExcelInstalled() Then
            ' bShowApp comes back True when a new Excel instance was started or when an attached
            ' instance had no workbooks open. EndApp uses it to choose between quitting Excel and
            ' showing it.
            _objExcelApp = GetExcelAppObject(_sTitle, bShowApp, mySplashScreen, bSkipExcelAppUsing)
            If _objExcelApp Is Nothing Then
                If bSkipExcelAppUsing Then
                    LogOut("ExcelApp object is Nothing, will be used workaround to bypass using COM")
                Else
                    LogOut("ExcelApp object is Nothing")
                End If
            Else
                LogOut(String.Format("Detected Excel {0}", GetExcelVersion(_objExcelApp)))
            End If
        Else
            mySplashScreen.Close()
            sMessage = "It seems like Excel is not instaled on this PC"
            MsgBox(sMessage, MsgBoxStyle.Information, _sTitleShort)
        End If


        ' Check if input files are defined
        If My.Application.CommandLineArgs.Count < 2 Then
            ' With fewer than two arguments, the INI file is the only source of paths, so a single
            ' argument on its own is ignored.
            LogOut(String.Format("Command Line Arguments count is less than 2 so let's try to check if {0} file exists next to this {1}", iniFileName, _exeFileName))
            ' Try to read from INI
            iniFileName = Path.Combine(_exeDirectory, iniFileName)
            LogOut("iniFileName=" + iniFileName)
            If File.Exists(iniFileName) Then
                LogOut("(iniFileName) exists, so let's read it")
                ' The INI route always yields four entries, in the same order as positional
                ' arguments. A missing key becomes an empty string, so the list count is 4
                ' whichever keys exist, and that count later selects the four-argument macro call.
                sArgsList.Add(ReadFromINI(iniFileName, "xls_Template_filename"))
                sArgsList.Add(ReadFromINI(iniFileName, "d_xml_filename"))
                sArgsList.Add(ReadFromINI(iniFileName, "xls_Result_filename"))
                sArgsList.Add(ReadFromINI(iniFileName, "xla_Generator_filename"))
            Else
                LogOut("(iniFileName) doesn't exist")
                sMessage = String.Format("{0}{0}" &
                    "Two parameters are obligatory (the third one is optional) to make this {1}.exe possible to run Excel macro:{0}" &
                    """*.xls_TemplateFullFileName"" ""d.xml_FullFileName"" (""*.xls_ResultFullFileName""){0}" &
                    "(quotation marks must be used){0}{0}" &
                    "To start logging processes of this application, please create an empty text file named {1}.log and place it into the same folder as this {1}.exe file. " &
                    "Then you can try to run this {1}.exe again and check the {1}.log content.", vbNewLine, _fileName)
                LogOut(sMessage)
                mySplashScreen.Close()
                Dim myDialog As New AboutBox1(_appVersion, sMessage)
                myDialog.ShowDialog()
                GoTo EndApp
            End If
        Else
            LogOut(String.Format("Command Line Arguments count is >= 3, so let's read them all", _fileName))
            ' Read input files from Command Line arguments
            For Each argu As String In My.Application.CommandLineArgs
                ' Arguments are taken in order: template, XML, optional result, optional add-in.
                ' Only the first four are copied into sDir.
                sArgsList.Add(argu)
                LogOut(String.Format("Command Line Argument read: {0}", argu))
            Next
        End If


        ' Set parameters of files who are wanted to feed Macro with
        If _objExcelApp Is Nothing And Not bSkipExcelAppUsing Then
            GoTo EndApp
        Else
                ' Check Input files
                For iArgumentNumber As Integer = 0 To sArgsList.Count() - 1
                    ' Eliminate " in all Arguments
                    sArgsList(iArgumentNumber) = Trim(Replace(sArgsList(iArgumentNumber), """", ""))
                    LogOut("sArgsList.Item(" + iArgumentNumber.ToString + ")=" + sArgsList(iArgumentNumber))

                    ' If relative path is given convert it to absolut one
                    If InStr(1, sArgsList(iArgumentNumber), ":\") = 0 Then
                        LogOut(String.Format("Detected relative path item({0}): {1}", iArgumentNumber.ToString, sArgsList(iArgumentNumber)))
                        If Left(sArgsList(iArgumentNumber), 1) = "\" Then
                            sArgsList(iArgumentNumber) = My.Application.Info.DirectoryPath + sArgsList(iArgumentNumber)
                        Else
                            sArgsList(iArgumentNumber) = My.Application.Info.DirectoryPath + "\" + sArgsList(iArgumentNumber)
                        End If
                        LogOut(String.Format("Converted to absolut path item({0}): {1}", iArgumentNumber.ToString, sArgsList(iArgumentNumber)))
                    End If
                Next

                ' Fewer than two entries would leave no XML path to pass to the macro.
                If sArgsList.Count < 2 Then
                    sMessage = String.Format("These three parameters must be used with this {2}.exe to run Excel macro: {0}" &
                    "%ToolSheetTemplateFullPath% %d.xml_FileFullPath% %FinallDocumentFullPath%{0}{0}" &
                    "But you have defined: {1}", vbNewLine, Microsoft.VisualBasic.Command(), _fileName)
                    LogOut(sMessage)
                    mySplashScreen.Close()
                    MsgBox(sMessage, MsgBoxStyle.Exclamation, _sTitleShort)
                Else
                    ' Make sure the used culture uses the same settings for Decimal Separator etc
                    ' otherwise values like 192,2 will be read as 1922 etc.
                    Dim originalCulture = System.Threading.Thread.CurrentThread.CurrentCulture
                    ' From here sDir is built with exactly four entries in fixed positions: 0
                    ' template, 1 XML, 2 result or empty, 3 add-in path or empty. CallExcelMacro
                    ' and the fallback file both rely on these positions. originalCulture is
                    ' restored once the macro and the fallback have finished, before Excel is
                    ' shown or quit.
                    System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")

                    ' xls_Template_filename
                    sDir.Add(sArgsList.Item(0))
                    LogOut(String.Format("{0}={1}", "xls_Template_filename", sDir(sDir.Count - 1)))

                    ' d_xml_filename
                    sDir.Add(sArgsList.Item(1))
                    LogOut(String.Format("{0}={1}", "d_xml_filename", sDir(sDir.Count - 1)))

                    ' xls_Result_filename
                    If sArgsList.Count >= 3 Then
                        sDir.Add(sArgsList.Item(2))
                        LogOut(String.Format("{0}={1}", "xls_Result_filename", sDir(sDir.Count - 1)))
                    Else
                        sDir.Add("")
                    End If

                    ' xla_Generator_filename
                    If sArgsList.Count >= 4 Then
                        sDir.Add(sArgsList.Item(3))
                        LogOut(String.Format("{0}={1}", "xla_filename", sDir(sDir.Count - 1)))
                    Else
                        ' Try to find XLA in the same folder as given XLSX template 
                        Dim xlaPath As String = ""
                        ' The search stops at the first file that exists, in this order: beside
                        ' the template, in the exe's Files subfolder, at the path stored in a text
                        ' file on C:\, then under numbered Program Files folders.
                        If xlaPath = "" Then
                            xlaPath = Path.Combine(Path.GetDirectoryName(sDir(0)), "IxraRix_ToolSheet.xla")
                            If Not File.Exists(xlaPath) Then
                                xlaPath = ""
                            End If
                        End If

                        ' Try to find the last version of XLA as given/developed on the same folder as this .exe belongs to
                        If xlaPath = "" Then
                            xlaPath = Path.Combine(_exeDirectory, "Files\IxraRix_ToolSheet.xla")
                            If Not File.Exists(xlaPath) Then
                                xlaPath = ""
                            End If
                        End If

                        ' Try to find last XLA version in C:\
                        If xlaPath = "" Then
                            Dim xlaPathFile As String = "C:\XLA__LastVersionForTesting.txt"
                            If File.Exists(xlaPathFile) Then
                                ' The text file holds a full add-in path, which is used only if
                                ' that path exists.
                                xlaPath = File.ReadAllText(xlaPathFile)
                                If Not File.Exists(xlaPath) Then
                                    xlaPath = ""
                                End If
                            End If
                        End If

                        ' Try to find last XLA version in C:\Program Files\IxraRix2050\...
                        If xlaPath = "" Then
                            ' Numbers run from 2050 down to 2013, so the highest installed number
                            ' wins. For each number, two folder names are tried before moving on,
                            ' and xlaPath is cleared when neither exists, so it is empty if the
                            ' loop ends without a match.
                            For versionNumber As Integer = 2050 To 2013 Step -1
                                ' First try IxraRix name
                                xlaPath = "c:\Program Files\IxraRix" + versionNumber.ToString() + "\Ixrarix\_XmlDoc\Files\IxraRix_ToolSheet.xla"
                                If File.Exists(xlaPath) Then
                                    Exit For
                                End If

                                ' Then try InventorCAM name
                                xlaPath = "c:\Program Files\InventorCAM" + versionNumber.ToString() + "\Ixrarix\_XmlDoc\Files\IxraRix_ToolSheet.xla"
                                If File.Exists(xlaPath) Then
                                    Exit For
                                End If
                                xlaPath = ""
                            Next
                        End If

                        ' An empty add-in path is passed on as it is.
                        sDir.Add(xlaPath)
                    End If

                    ' Run Excel macro
                    Dim bFailed As Boolean = False
                    ' Reaching this point with no Excel object means bSkipExcelAppUsing is True,
                    ' so only the shell-open fallback remains.
                    If _objExcelApp Is Nothing Then
                        LogOut("_objExcelApp Is Nothing")
                        bFailed = True
                    Else
                        LogOut("_objExcelApp IsNot Nothing")
                        LogOut("Starting Macro")
                        Dim bMacroWasFinishOk As Boolean = False
                        ' The raw argument count is passed rather than sDir's, because it chooses
                        ' the argument set for the later macro attempts. With INI input it is
                        ' always 4.
                        bMacroWasFinishOk = CallExcelMacro(sArgsList.Count, sDir, _sTitleShort, mySplashScreen)
                        If bMacroWasFinishOk Then
                            LogOut("CallExcelMacro returned True")
                            LogOut("Macro finished")
                            bFailed = False
                        Else
                            LogOut("CallExcelMacro returned Flase")
                            ' The splash is shown again because CallExcelMacro closes it before
                            ' every macro call.
                            mySplashScreen.Show()
                            bFailed = True
                        End If
                    End If
                    ' bFailed is True when there was no Excel object or when every macro attempt
                    ' failed.
                    LogOut(String.Format("bDoWorkaround ={0}", bFailed))

                    If bFailed Then
                        If bSkipExcelAppUsing Then
                            ' If Excel automation is not usable, but .exe is really needed, we can allow to run this .exe using workaround.
                            ' Then the macro parameters will be written to a file in the public documents directory, from where
                            ' the IxraRix Tool Sheet macro workbook reads them when it is opened.
                            ' This hack will probably include problem if more that one user will run Tool Sheet macro in the same time from the same macro file,
                            ' but this problem is accepted as minor one, as this workaround is just temporary.
                            '  0. Check/delete existing file
                            '  1. Write command in a file
                            '  2. Make the File to open as soon as finished. Here will be appropriate macro defined to be run by hitting any hotkey
                            '  3. The File will run the Macro from the hotkey
                            '  4. The File will close itself and delete the previously created .txt file next to him, so that it is prepared for the next run.
                            txtFileName = Path.Combine(_sIxraRixPublicDir, txtFileName)
                            If File.Exists(txtFileName) Then
                                LogOut(String.Format("(workaround) Deleting existing old file {0}", txtFileName))
                                Kill(txtFileName)
                            End If
                            LogOut(String.Format("(workaround) Writing new file {0}", txtFileName))
                            ' File number 2 keeps clear of number 1, which LogOut uses. Exactly
                            ' four lines are written, with empty lines for missing entries, so the
                            ' reader always finds each value on a fixed line.
                            FileOpen(2, txtFileName, OpenMode.Output)
                            For iLoop As Integer = 0 To 3
                                If sDir.Count > iLoop Then
                                    PrintLine(2, sDir(iLoop))
                                Else
                                    PrintLine(2, "")
                                End If
                            Next
                            FileClose(2)
                            Dim myProc As New System.Diagnostics.Process()
                            LogOut(String.Format("(workaround) Openning file {0}", xlsFileName))
                            ' Opening the workbook through the shell starts whatever application
                            ' is associated with .xlsm files, with no COM involved. The process
                            ' object is disposed at once, and the exe does not wait for it.
                            myProc.StartInfo.FileName = xlsFileName
                            myProc.StartInfo.UseShellExecute = True
                            myProc.StartInfo.RedirectStandardOutput = False
                            myProc.Start()
                            myProc.Dispose()
                            mySplashScreen.Close()
                        Else
                            mySplashScreen.Close()
                            ' In this case nothing is shown to the user; the repair hint goes only
                            ' to the log.
                            LogOut(String.Format("Seems like Excel installation is corrupted and needs to be repaired: {0}" & "https://support.microsoft.com/en-us/office/repair-an-office-application-7821d4b6-7c1d-4205-aa0e-a6b40c5bb88b?ui=en-us&rs=en-us&ad=us", vbNewLine))
                        End If
                    End If

                    System.Threading.Thread.CurrentThread.CurrentCulture = originalCulture
                    ' With no workbook left open, the Excel instance has nothing to show and is
                    ' quit. Otherwise it is made visible so the user sees the result.
                    If _objExcelApp IsNot Nothing Then
                        If _objExcelApp.Workbooks.Count = 0 Then
                            LogOut("No Workbooks are open so Excel will be quit (for instance this can be case of .pdf ).")
                            _objExcelApp.Quit()
                            _objExcelApp = Nothing
                        Else
                            LogOut("Making ExcelApp visable (can caused error but that's OK in this step, this execution will be Resumed)")
                            _objExcelApp.Visible = True
                        End If
                    End If
                    LogOut("CleanUp memory (objWorkBook, objExcelApp)")
                    _objExcelApp = Nothing
                    If _objExcelApp IsNot Nothing Then
                        LogOut("Making ExcelApp visable")
                        _objExcelApp.Visible = True
                        If _objExcelApp.Workbooks.Count = 0 Then
                            LogOut("No Workbooks are open so Excel will be quit (for instance this can be case of .pdf ).")
                            _objExcelApp.Quit()
                        End If
                    End If
                    LogOut("Applicaton exit")
                    mySplashScreen.Close()
                    Exit Sub
                End If
            End If

EndApp:
        ' EndApp is reached by the early exits. A new or empty Excel instance (bShowApp True) is
        ' quit, while an instance that already held the user's workbooks is made visible and left
        ' running.
        If _objExcelApp IsNot Nothing Then
            If bShowApp Then
                _objExcelApp.Visible = True
                _objExcelApp.Quit()
                _objExcelApp = Nothing
            Else
                LogOut("Making ExcelApp visable")
                _objExcelApp.Visible = True
            End If
        End If
        LogOut("Execution of this applicaton was terminated.")
        mySplashScreen.Close()
        Exit Sub

Catch_Error:
        ' Err.Number, Err.Source and Err.Description fill placeholders 1 to 3, and placeholder 0
        ' is a line break. Resume Next then continues Main with the statement after the one that
        ' failed, so later steps run even when earlier ones raised errors.
        LogOut(String.Format("Error #{1} was generated by: {2}{0}Error description: {3}", vbNewLine, Err.Number.ToString, Err.Source, Err.Description))
        LogOut("Resume Next")
        Resume Next

    End Sub


    ''' <summary>
    ''' Returns the opened workbook or Nothing. Nothing comes back when the file is missing (after a
    ''' message box) or when Excel throws while opening (after Dialog1 shows the exe path). It
    ''' relies on _objExcelApp already being set, and callers must check for Nothing.
    ''' </summary>
    Private Function OpenWorkbook(ByVal sFileName As String, ByVal sTitle As String) As Excel.Workbook
        Try
            If System.IO.File.Exists(sFileName) Then
                LogOut(String.Format("Trying open Excel workbook: {0}", sFileName))
                Return _objExcelApp.Workbooks.Open(sFileName)
            Else
                Dim sMessage As String = String.Format("Given file {0} doesn't exist", sFileName)
                LogOut(sMessage)
                LogOut(sMessage)
                If MsgBox(sMessage, MsgBoxStyle.Exclamation, sTitle) Then
                End If
                Return Nothing
            End If
        Catch ex As Exception
            LogError(ex)
            Dim myDialog As New Dialog1
            myDialog.Text = sTitle
            myDialog.SetLable(_exeFileFullPath)
            LogOut("myDialog.ShowDialog()")
            myDialog.ShowDialog()
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns True when one macro attempt runs without throwing. sDir must hold at least four
    ''' entries, which Main always provides, and iArgsListCount affects only the second and third
    ''' attempts. The template workbook is opened at most once, reused between those attempts and
    ''' closed without saving before returning.
    ''' </summary>
    Private Function CallExcelMacro(ByVal iArgsListCount As Integer,
                                    ByRef sDir As List(Of String),
                                    ByVal sTitleShort As String,
                                    ByRef splashScreen As SplashScreen1) As Boolean
        Dim sMacro As String = ""
        Dim objWorkBook As Excel.Workbook = Nothing
        Dim bFailed As Boolean = False

        LogOut("CallExcelMacro subrutine started.")

        ' Check Input files
        Dim toolSheetTemplateFilePath As String = sDir(0)
        LogOut("toolSheetTemplateFilePath=" + toolSheetTemplateFilePath)
        Dim d_xml_FilePath As String = sDir(1)
        LogOut("d_xml_FilePath=" + d_xml_FilePath)
        Dim finallDocFilePath As String = sDir(2)
        LogOut("finallDocFilePath=" + finallDocFilePath)
        Dim xlaFilePath As String = sDir(3)
        LogOut("xlaFilePath=" + xlaFilePath)

        ' With no Excel object no attempt is made, and the caller takes its fallback path.
        If _objExcelApp Is Nothing Then
            LogOut("_objExcelApp is nothing.")
            Return False
        End If


        ' Run macro
        Dim xlaFileName = System.IO.Path.GetFileName(xlaFilePath)
        LogOut(String.Format("Checking if {0} already open by Excel.", xlaFileName))
        Dim objWorkBookAlreadyOpen As Excel.Workbook
        Try
            ' Workbooks(name) throws when no workbook of that name is open, so the exception
            ' simply means "not open".
            objWorkBookAlreadyOpen = _objExcelApp.Workbooks(xlaFileName)
        Catch ex As Exception
            objWorkBookAlreadyOpen = Nothing
        End Try
        If objWorkBookAlreadyOpen Is Nothing Then
            LogOut(String.Format("No {0} file detected.", xlaFileName))
        Else
            LogOut(String.Format("The {0} file is already open by Excel.", xlaFileName))
            ' When the add-in is already loaded, its FullName replaces the path. Both the macro
            ' reference and the later close loop then target the loaded copy, even one opened from
            ' another folder.
            xlaFileName = objWorkBookAlreadyOpen.FullName()
            xlaFilePath = xlaFileName
            LogOut(String.Format("xlaFileName changed to: {0} (the part of already open file).", xlaFileName))
        End If


        ' There are three attempts, each using a different macro location: 0 calls a macro in the
        ' add-in with the XML, result and template paths; 1 calls a macro in the template
        ' workbook; 2 calls a ThisWorkbook-qualified macro. The first attempt that does not throw
        ' ends the sequence.
        For iLoop As Integer = 0 To 2
            LogOut(String.Format("iLoop={0}", iLoop))
            Select Case iLoop
                Case 0
                    LogOut("Trying a new way (used since 2020_06_16)...")
                    Try
                        LogOut("_objExcelApp.WindowState = Excel.XlWindowState.xlMinimized")
                        ' Excel is hidden and alerts are suppressed while the macro runs; each
                        ' failure path below restores DisplayAlerts and Visible.
                        _objExcelApp.WindowState = Excel.XlWindowState.xlMinimized
                        LogOut("_objExcelApp.Visible = False")
                        _objExcelApp.Visible = False
                        LogOut("_objExcelApp.DisplayAlerts = False")
                        _objExcelApp.DisplayAlerts = False
                    Catch ex As Exception
                        _objExcelApp.DisplayAlerts = True
                        _objExcelApp.Visible = True
                        LogError(ex)
                    End Try
                    bFailed = False
                    Try
                        splashScreen.Close()
                        ' The quoted file path followed by "!" tells Application.Run which
                        ' workbook holds the macro, e.g.
                        ' 'C:\Tools\addin.xla'!ModuleMain.CreateFinalToolSheet_external.
                        sMacro = "'" + xlaFilePath + "'!ModuleMain.CreateFinalToolSheet_external"
                        LogOut(String.Format("objExcelApp.Run(""" + sMacro + """, {0}, {1}, {2})", d_xml_FilePath, finallDocFilePath, toolSheetTemplateFilePath))
                        _objExcelApp.Run(sMacro, d_xml_FilePath, finallDocFilePath, toolSheetTemplateFilePath)
                    Catch ex As Exception
                        _objExcelApp.DisplayAlerts = True
                        _objExcelApp.Visible = True
                        LogError(ex)
                        bFailed = True
                    End Try
                    If bFailed Then
                        LogOut("This failed, so will try older ways of how to run the macro (following)")
                        ' Clearing bFailed here leaves the final result to the later attempts.
                        bFailed = False
                    Else
                        ' Close current XLA and make the Excel workbook malcro-enabled
                        Try
                            ' Only the add-in workbook is closed; Saved = True plus Close(False)
                            ' discard its changes without a prompt. The result workbook produced
                            ' by the macro stays open, and Excel is shown maximised.
                            For Each aWorkbook As Excel.Workbook In _objExcelApp.Workbooks
                                If aWorkbook.FullName = xlaFilePath Then
                                    aWorkbook.Saved = True
                                    aWorkbook.Close(False)
                                    Exit For
                                End If
                            Next
                            _objExcelApp.DisplayAlerts = True
                            _objExcelApp.WindowState = Excel.XlWindowState.xlMaximized
                            _objExcelApp.Visible = True
                        Catch ex As Exception
                            LogError(ex)
                        End Try
                        Return True
                    End If

                Case 1
                    LogOut("Trying another new way (used since 2020_04_24)...")
                    ' The reference uses only the template's file name, which resolves because the
                    ' template is opened in this Excel instance before the call below.
                    sMacro = "'" + System.IO.Path.GetFileName(toolSheetTemplateFilePath) + "'!IxraRix_TS_TestTab.CreateFinalToolSheet_external"

                Case Else
                    LogOut("Trying a old way...")
                    sMacro = "ThisWorkbook.CreateFinalToolSheet_external"

            End Select
            ' Attempts 1 and 2 need the template open. If it cannot be opened there is nothing to
            ' run, and False is returned at once.
            If iLoop > 0 Then
                splashScreen.Close()
                If objWorkBook Is Nothing Then
                    LogOut("Trying to open Excel workbook with TS template definition:")
                    LogOut(String.Format("objExcelApp.Workbooks.Open({0})", sDir(0)))
                    Try
                        objWorkBook = OpenWorkbook(toolSheetTemplateFilePath, sTitleShort)
                        LogOut("TS template opened successfuly")
                    Catch ex As Exception
                        LogOut("TS template opening failed")
                        objWorkBook = Nothing
                    End Try
                    If objWorkBook Is Nothing Then
                        LogOut("objWorkBook Object Is Nothing - therefore it's not possible to run the Macro")
                        Return False
                    End If
                End If
                bFailed = False
                ' The argument count chooses what is passed. A count of 3 gives the XML and result
                ' paths. A count of 4 gives the XML, result and add-in paths, retrying with just
                ' XML and result if that throws. Any other count, e.g. 2, passes only the XML
                ' path.
                Select Case iArgsListCount
                    Case 3
                        Try
                            LogOut(String.Format("objExcelApp.Run(""" + sMacro + """, {0}, {1})", d_xml_FilePath, finallDocFilePath))
                            splashScreen.Close()
                            _objExcelApp.Run(sMacro, d_xml_FilePath, finallDocFilePath)
                            Exit For
                        Catch ex As Exception
                            LogError(ex)
                            bFailed = True
                        End Try

                    Case 4
                        Try
                            LogOut(String.Format("objExcelApp.Run(""" + sMacro + """, {0}, {1}, {2})", d_xml_FilePath, finallDocFilePath, xlaFilePath))
                            splashScreen.Close()
                            _objExcelApp.Run(sMacro, d_xml_FilePath, finallDocFilePath, xlaFilePath)
                            Exit For
                        Catch ex As Exception
                            LogError(ex)
                            Try
                                LogOut(String.Format("objExcelApp.Run(""" + sMacro + """, {0}, {1})", d_xml_FilePath, finallDocFilePath))
                                splashScreen.Close()
                                _objExcelApp.Run(sMacro, d_xml_FilePath, finallDocFilePath)
                                Exit For
                            Catch ex2 As Exception
                                LogError(ex2)
                                bFailed = True
                            End Try
                        End Try

                    Case Else
                        Try
                            LogOut(String.Format("objExcelApp.Run(""" + sMacro + """, {0})", d_xml_FilePath))
                            splashScreen.Close()
                            _objExcelApp.Run(sMacro, d_xml_FilePath)
                            Exit For
                        Catch ex As Exception
                            LogError(ex)
                            bFailed = True
                        End Try

                End Select
            End If
        Next

        ' Close current XLA and make the Excel workbook malcro-enabled
        If objWorkBook IsNot Nothing Then
            ' This runs after the third attempt or after a successful Exit For. The template is
            ' closed unsaved, so the run leaves it unchanged on disk.
            LogOut("Closing template workbook")
            objWorkBook.Saved = True
            objWorkBook.Close(False)
        End If

        ' bFailed reflects only the last attempt made: either the one that succeeded or the third.
        Return Not bFailed
    End Function


    ''' <summary>
    ''' Attaches to a running Excel first and starts a new one only when none is found.
    ''' bStartedNewInstance is set True for a new instance or for a running one with no workbooks;
    ''' otherwise it is left as passed. When no Excel can be obtained, the splash is closed, Dialog1
    ''' is shown unless bSkipMessage is True, and Nothing is returned.
    ''' </summary>
    Public Function GetExcelAppObject(ByVal sTitle As String, ByRef bStartedNewInstance As Boolean, ByRef splashScreen As SplashScreen1, ByRef bSkipMessage As Boolean) As Excel.Application
        Dim bFailed As Boolean = False

        Dim objExcelApp As Excel.Application = Nothing
        Try
            LogOut("Trying to create a reference to the currently running Excel application: GetExcelObject(""Excel.Application"")")
            objExcelApp = GetExcelObject("Excel.Application")
            If objExcelApp Is Nothing Or bFailed Then
                LogOut("No instance of Excel is available so let's try to run a new instance")
                LogOut("Attempt to start new instance of Excel: CreateExcelObject(""Excel.Application"")")
                objExcelApp = CreateExcelObject("Excel.Application")
                If objExcelApp Is Nothing Or bFailed Then
                    LogOut("CreateExcelObject returned Nothing.")
                    If splashScreen IsNot Nothing Then
                        splashScreen.Close()
                    End If
                    If Not bSkipMessage Then
                        Dim myDialog As New Dialog1
                        myDialog.Text = sTitle
                        myDialog.SetLable(_exeFileFullPath)
                        LogOut("myDialog.ShowDialog()")
                        myDialog.ShowDialog()
                    End If
                    Return Nothing
                Else
                    LogOut("CreateExcelObject returned an Excel object.")
                    bStartedNewInstance = True
                    Return objExcelApp
                End If
            Else
                If objExcelApp IsNot Nothing Then
                    If objExcelApp.Workbooks.Count = 0 Then
                        bStartedNewInstance = True
                    End If
                End If
                LogOut("Detected already running instance of Excel")
                Return objExcelApp
            End If

        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tries to create and then delete a file in the root of drive C:, which normally needs
    ''' elevated rights. Any exception, including an access denial, gives False; Main uses the
    ''' result only in the log.
    ''' </summary>
    Public Function IsThisAppRunningAsAdmin() As Boolean
        Dim filePath = "c://testAdmin.txt"
        Try
            Dim wtrFile As New StreamWriter(filePath, True)
            wtrFile.Close()
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function CheckIfExcelInstalled() As Boolean
        Try
            Dim progID As String = "Excel.Application"
            Dim server As String = "localhost"
            ' GetTypeFromProgID returns Nothing rather than throwing when the ProgID is not
            ' registered. The explicit Throw routes that case to the Catch, where it is logged and
            ' turned into False.
            Dim progType As Type = Type.GetTypeFromProgID(progID, server)
            If progType Is Nothing Then
                Throw New Exception(String.Format("Can't find HKEY_CLASSES_ROOT\{0} key. Excel probably not installed or its installation is not complete.", progID))
            Else
                LogOut("According registry entry, Excel is intalled.")
                Return True
            End If
        Catch ex As Exception
            LogError(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Returns "Version x, Build y", or an empty string if reading fails. When passed Nothing, it
    ''' starts a temporary Excel just for the query and releases it in Finally, which runs before
    ''' either return.
    ''' </summary>
    Public Function GetExcelVersion(ByVal excel As Excel.Application) As String
        Dim excelVersion = ""
        Dim tempInstance As Boolean = False
        Dim excelBuild As Integer = 0
        Try
            If excel Is Nothing Then
                excel = CreateObject("Excel.Application")
                tempInstance = True
            End If
            excelVersion = excel.Version
            excelBuild = excel.Build
            Return String.Format("Version {0}, Build {1}", excelVersion, excelBuild.ToString())
        Catch ex As Exception
            LogError(ex)
        Finally
            If (tempInstance) Then
                Try : Marshal.ReleaseComObject(excel) : Catch : End Try
                GC.Collect()
                excel = Nothing
            End If
        End Try
        Return ""
    End Function


    Public Sub LogError(ByRef ex As Exception)
        ' Each exception is logged as its source, message and full stack trace in a single entry.
        LogOut(String.Concat("An exception occurred.", vbCrLf,
                 String.Format("  Source: {0}", ex.Source.ToString()), vbCrLf,
                 String.Format("  Error description: {0}", ex.Message.ToString()), vbCrLf,
                 String.Format("  Stack:{0}{1}", vbCrLf, ex.StackTrace)))
    End Sub


    ' Function to get an instance of an EXCEL object
    Public Function GetExcelObject(ByVal className As String) As Excel.Application
        Dim excelObject As Excel.Application
        Try
            LogOut(String.Format("Trying: GetObject({0})", className))
            ' Omitting the path makes GetObject attach to an already running instance. When none
            ' is running it throws, so the ordinary "Excel not running" case also leaves an
            ' exception entry in the log.
            excelObject = GetObject(, className)
            Return excelObject
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function


    ' Function to create a running instance of an EXCEL object
    Public Function CreateExcelObject(ByVal className As String) As Excel.Application
        Dim excelObject As Excel.Application
        Try
            ' CreateObject starts a separate Excel process, which stays invisible until Visible is
            ' set.
            excelObject = CreateObject(className)
            LogOut("New instance of Excel started successfuly")
            Return excelObject
        Catch ex As Exception
            LogError(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Reads from the "Options" section only, using a 500-character buffer. A missing key or file
    ''' yields an empty string, and longer values are cut to fit the buffer.
    ''' </summary>
    Public Function ReadFromINI(strINI_filename As String, strParameter As String) As String
        Dim result As New StringBuilder(500)
        LogOut(String.Format("From (iniFileName) attempt to read parameter {0}", strParameter))
        GetPrivateProfileString("Options", strParameter, "", result, result.Capacity, strINI_filename)
        LogOut(String.Format("{0} read value is: {1}", strParameter, result.ToString))
        Return result.ToString
    End Function

    ''' <summary>
    ''' The log is opened in append mode and closed after every entry, so earlier lines stay on disk
    ''' even if the program stops abruptly. Each entry is a blank line, a time stamp and the text;
    ''' the time is not zero-padded, so 9:05:03 prints as 9:5:3. Any I/O error is skipped by Resume
    ''' Next, so logging never interrupts the caller.
    ''' </summary>
    Sub LogOut(ByVal lineToPrint As String)
        If Not _bLogON Then
            Exit Sub
        End If
        On Error GoTo Catch_Error
        FileOpen(1, _sLOGfile, OpenMode.Append)  ' <- Open and save
        PrintLine(1, "")
        PrintLine(1, "-> (" + DateTime.Now.Hour.ToString + ":" + DateTime.Now.Minute.ToString + ":" + DateTime.Now.Second.ToString + ")")
        PrintLine(1, lineToPrint)
        FileClose(1)

        On Error GoTo 0
        Exit Sub

Catch_Error:
        Resume Next
    End Sub

End Module
