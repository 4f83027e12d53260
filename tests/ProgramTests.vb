''' <summary>
''' The built program, started under Mono as a user would start it.
''' </summary>
Public Class ProgramTests

    <Fact>
    Public Sub UsageScreen_NoArgumentsAndNoIni_ShowsAboutBoxAfterUsageText()
        Dim sDir As String = NewExeFolder()
        ' An empty log beside the exe makes the program write its log there, where the assert
        ' below reads it.
        File.WriteAllText(Path.Combine(sDir, "RunExcelMacro.log"), "")

        Dim titles As List(Of String) = RunExe(sDir, "")

        Assert.Contains("About RunExcelMacro", titles)
        ' The usage text must be logged before the About box loads. With no values to pass on, no
        ' hand-off file is written.
        Assert.Matches("Two parameters are obligatory[\s\S]*RunExcelMacro\.log content\.\s+-> \([\d:]+\)\s+Dialog About loaded\.", File.ReadAllText(Path.Combine(sDir, "RunExcelMacro.log")))
        Assert.False(File.Exists(HandOffFile(sDir)))
    End Sub

    <Fact>
    Public Sub AboutBox_AppendsCallersTextToDescription()
        Using about As New AboutBox1("1.2.3.4 (2020_12_21)", vbNewLine & "usage text")
            about.Show()
            Assert.Equal("Version 1.2.3.4 (2020_12_21)", about.LabelVersion.Text)
            Assert.EndsWith(vbNewLine & "usage text", about.TextBoxDescription.Text)
        End Using
    End Sub

    <Fact>
    Public Sub HandOff_ArgumentsBesideXlsm_WritesFourAbsoluteValues()
        Dim sDir As String = NewExeFolder()
        File.WriteAllText(Path.Combine(sDir, "RunExcelMacro.xlsm"), "")
        ' The add-in is looked for under Files\ beside the exe, a file of that literal name here.
        File.WriteAllText(Path.Combine(sDir, "Files\IxraRix_ToolSheet.xla"), "")

        ' The second argument reaches the program as d.xml wrapped in quote marks, and the third
        ' holds a space and an apostrophe. The expected lines show the quotes stripped, each name
        ' made absolute under the working folder, and the add-in path as the fourth line.
        RunExe(sDir, "template.xlsx ""\""d.xml\"""" ""it's result.xlsx""")

        Assert.Equal({sDir & "\template.xlsx", sDir & "\d.xml", sDir & "\it's result.xlsx", Path.Combine(sDir, "Files\IxraRix_ToolSheet.xla")},
                     File.ReadAllLines(HandOffFile(sDir)))
    End Sub

    <Fact>
    Public Sub HandOff_IniBesideExe_WritesItsFourValues()
        Dim sDir As String = NewExeFolder()
        File.WriteAllText(Path.Combine(sDir, "RunExcelMacro.xlsm"), "")
        File.WriteAllText(Path.Combine(sDir, "RunExcelMacro.ini"),
                          "[Options]" & vbCrLf & "xls_Template_filename=t.xlsx" & vbCrLf & "d_xml_filename=d.xml" & vbCrLf &
                          "xls_Result_filename=r.xlsx" & vbCrLf & "xla_Generator_filename=g.xla" & vbCrLf)

        RunExe(sDir, "")

        ' Relative names from the ini are likewise resolved against the folder the program runs
        ' in.
        Assert.Equal({sDir & "\t.xlsx", sDir & "\d.xml", sDir & "\r.xlsx", sDir & "\g.xla"}, File.ReadAllLines(HandOffFile(sDir)))
    End Sub

End Class
