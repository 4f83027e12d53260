Imports System.Reflection

''' <summary>
''' Module1's functions, with Excel and kernel32 played by the stand-ins in stubs/.
''' </summary>
Public Class Module1Tests

    <Fact>
    Public Sub ReadFromINI_ReadsOptionsValues_EmptyForMissingKey()
        Dim sIni As String = Path.Combine(NewFolder(), "RunExcelMacro.ini")
        ' The [Other] section holds the same key with a wrong value, and the wanted section is
        ' written "[ options ]". So the asserts show that only the Options section is read, that
        ' section and key names match regardless of case and surrounding spaces, and that values
        ' are trimmed at the ends but not inside.
        File.WriteAllText(sIni, "[Other]" & vbLf & "d_xml_filename=wrong.xml" & vbLf &
                                "[ options ]" & vbLf & " XLS_Template_Filename = C:\t t.xlsx " & vbLf & "d_xml_filename=C:\d.xml" & vbLf &
                                "xls_Result_filename=C:\r.xlsx" & vbLf & "xla_Generator_filename=C:\g.xla" & vbLf)

        Assert.Equal("C:\t t.xlsx", ReadFromINI(sIni, "xls_Template_filename"))
        Assert.Equal("C:\d.xml", ReadFromINI(sIni, "d_xml_filename"))
        Assert.Equal("C:\r.xlsx", ReadFromINI(sIni, "xls_Result_filename"))
        Assert.Equal("C:\g.xla", ReadFromINI(sIni, "xla_Generator_filename"))
        ' A key not in the file and a file that does not exist both give an empty string rather
        ' than an error.
        Assert.Equal("", ReadFromINI(sIni, "missing_key"))
        Assert.Equal("", ReadFromINI(sIni & ".missing", "d_xml_filename"))
    End Sub

    <Fact>
    Public Sub PrepareLogFile_TakesExeFolderLogOnlyIfItExists_RestartsIt_LogOutAppends()
        Dim sDir As String = NewFolder()
        Dim sLog As String = Path.Combine(sDir, "RunExcelMacro.log")
        ' With the second argument True, a log that does not exist is refused and not created;
        ' with False, a new path is accepted.
        Assert.False(PrepareLogFile(sLog, True))
        Assert.False(File.Exists(sLog))
        Assert.True(PrepareLogFile(Path.Combine(sDir, "public.log"), False))

        File.WriteAllText(sLog, "old run")
        ' Once the file exists, it is taken and restarted: the header replaces the old run, and
        ' each LogOut call then adds to it in order.
        Assert.True(PrepareLogFile(sLog, True))
        ' Logging is switched on only for the two entries. The Finally turns it back off so later
        ' tests, which run one at a time, are not affected.
        _bLogON = True
        Try
            LogOut("first entry")
            LogOut("second entry")
        Finally
            _bLogON = False
        End Try

        Dim sText As String = File.ReadAllText(sLog)
        Assert.StartsWith("--- Ativity log of ", sText)
        Assert.DoesNotContain("old run", sText)
        Assert.Matches("first entry[\s\S]*second entry", sText)
    End Sub

    <Fact>
    Public Sub GetExcelAppObject_StartsNewExcel_GetExcelVersionReadsIt()
        Dim bStartedNewInstance As Boolean = False
        ' bStartedNewInstance is set through its ByRef argument, and the version text is built
        ' from the stub's Version and Build.
        Dim app As Excel.Application = GetExcelAppObject("title", bStartedNewInstance, Nothing, False)

        Assert.NotNull(app)
        Assert.True(bStartedNewInstance)
        Assert.Matches("^Version \d+\.\d+, Build \d+$", GetExcelVersion(app))
    End Sub

    <Fact>
    Public Sub CallExcelMacro_NoAddIn_RunsTemplateMacroWithXmlAndResult()
        Dim sDir As String = NewFolder()
        Dim sTemplate As String = Path.Combine(sDir, "template.xlsx")
        File.WriteAllText(sTemplate, "")
        Dim sOutput As String = ""

        ' An empty fourth value means no add-in. The macro is named by the template's bare file
        ' name, so the stub finds it only after CallExcelMacro has opened the template, and it
        ' gets the XML and result names.
        Assert.True(CallExcelMacro({sTemplate, "d.xml", "result.xlsx", ""}, sOutput))
        Assert.Equal("Run 'template.xlsx'!IxraRix_TS_TestTab.CreateFinalToolSheet_external in " & sTemplate & " (d.xml, result.xlsx)", sOutput.Trim())
        Assert.Equal(0, _objExcelApp.Workbooks.Count)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub CallExcelMacro_AddIn_RunsAddInMacroWithXmlResultTemplateAndClosesIt(ByVal bOpenFromElsewhere As Boolean)
        Dim sDir As String = NewFolder()
        Dim sTemplate As String = Path.Combine(sDir, "template.xlsx")
        Dim sAddIn As String = Path.Combine(sDir, "IxraRix_ToolSheet.xla")
        File.WriteAllText(sTemplate, "")
        File.WriteAllText(sAddIn, "")
        ' An add-in of that name already open in Excel is used in place of the given path.
        Dim sGivenAddIn As String = If(bOpenFromElsewhere, Path.Combine(sDir, "missing", "IxraRix_ToolSheet.xla"), sAddIn)
        Dim sOutput As String = ""

        ' When bOpenFromElsewhere is True, the add-in is opened first at its real path and the
        ' given path does not exist. Either way, the macro must run in the real file with the
        ' template as a third argument, and every workbook ends up closed.
        Assert.True(CallExcelMacro({sTemplate, "d.xml", "result.xlsx", sGivenAddIn}, sOutput, If(bOpenFromElsewhere, {sAddIn}, {})))
        Assert.Equal("Run '" & sAddIn & "'!ModuleMain.CreateFinalToolSheet_external in " & sAddIn & " (d.xml, result.xlsx, " & sTemplate & ")", sOutput.Trim())
        Assert.Equal(0, _objExcelApp.Workbooks.Count)
    End Sub

    <Fact>
    Public Sub CallExcelMacro_MissingTemplate_ReturnsFalse()
        Dim sOutput As String = ""

        ' A template that does not exist makes the call fail before any macro runs, so nothing is
        ' written.
        Assert.False(CallExcelMacro({Path.Combine(NewFolder(), "missing.xlsx"), "d.xml", "result.xlsx", ""}, sOutput))
        Assert.Equal("", sOutput)
    End Sub

    ''' <summary>
    ''' Calls the Private CallExcelMacro with three arguments on a new Excel, as Main does, and returns
    ''' what the macro runs wrote; a message box titled RunExcelMacroTest is answered with OK.
    ''' sOpenWorkbooks are open in Excel beforehand.
    ''' </summary>
    Private Function CallExcelMacro(ByVal sDir As String(), ByRef sOutput As String, ParamArray sOpenWorkbooks() As String) As Boolean
        ' CallExcelMacro is Private and, being in a module, Shared, so it is reached through
        ' reflection.
        Dim method As MethodInfo = GetType(RunExcelMacro.Module1).GetMethod("CallExcelMacro", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim writer As New StringWriter()
        Dim oldOut As TextWriter = Console.Out
        ' The module's _objExcelApp is replaced by a fresh stub, and the listed workbooks are
        ' opened in it to play ones already open in Excel.
        _objExcelApp = New Excel.Application()
        For Each sWorkbook As String In sOpenWorkbooks
            _objExcelApp.Workbooks.Open(sWorkbook)
        Next
        Console.SetOut(writer)
        Try
            ' The program's message boxes carry the title passed below, so the closer answers them
            ' and the call is not left waiting.
            Using closer As New WindowCloser("^RunExcelMacroTest$")
                Return CBool(method.Invoke(Nothing, New Object() {3, New List(Of String)(sDir), "RunExcelMacroTest", New SplashScreen1()}))
            End Using
        Finally
            ' The console is restored and the captured text is handed back even when Invoke
            ' throws.
            Console.SetOut(oldOut)
            sOutput = writer.ToString()
        End Try
    End Function

End Class
