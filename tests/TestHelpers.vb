<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Presses Return, as a user would, on each window whose title matches a pattern, until disposed.
''' Needs xdotool and a display (Xvfb).
''' </summary>
Public NotInheritable Class WindowCloser
    Implements IDisposable

    Public ReadOnly Titles As New List(Of String)
    Private ReadOnly m_Stop As New System.Threading.ManualResetEvent(False)
    Private ReadOnly m_Thread As System.Threading.Thread

    Public Sub New(ByVal sTitlePattern As String)
        m_Thread = New System.Threading.Thread(
            Sub()
                Do Until m_Stop.WaitOne(300)
                    For Each sId As String In Xdotool("search --name """ & sTitlePattern & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        SyncLock Titles
                            Titles.Add(Xdotool("getwindowname " & sId).Trim())
                        End SyncLock
                        Xdotool("windowfocus " & sId & " key Return")
                    Next
                Loop
            End Sub)
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    Private Shared Function Xdotool(ByVal sArguments As String) As String
        Dim info As New ProcessStartInfo("xdotool", sArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using proc As Process = Process.Start(info)
            Dim sOut As String = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return sOut
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Stop.Set()
        m_Thread.Join()
    End Sub
End Class

Public Module TestHelpers
    ' Titles of the program's message boxes and of its About box.
    Public Const ProgramWindows As String = "^(About RunExcelMacro|RunExcelMacro - Ver.*)$"

    Public Function NewFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "RunExcelMacroTest_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>
    ''' A new folder holding a copy of the built program, as a user would install it.
    ''' </summary>
    Public Function NewExeFolder() As String
        Dim sDir As String = NewFolder()
        For Each sFile As String In {"RunExcelMacro.exe", "Stubs.dll", "libkernel32.so", "System.Resources.Extensions.dll",
                                     "System.Memory.dll", "System.Buffers.dll", "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile), Path.Combine(sDir, sFile))
        Next
        Return sDir
    End Function

    ''' <summary>
    ''' Starts the program under Mono in its folder and answers its windows until it ends; returns
    ''' the titles of the windows that were answered.
    ''' </summary>
    Public Function RunExe(ByVal sDir As String, ByVal sArguments As String) As List(Of String)
        Dim info As New ProcessStartInfo("mono", "RunExcelMacro.exe " & sArguments) With {.UseShellExecute = False, .WorkingDirectory = sDir}
        Using closer As New WindowCloser(ProgramWindows), proc As Process = Process.Start(info)
            If Not proc.WaitForExit(60000) Then
                proc.Kill()
                Throw New TimeoutException("RunExcelMacro.exe did not end within 60 s.")
            End If
            Assert.Equal(0, proc.ExitCode)
            Return closer.Titles
        End Using
    End Function

    ''' <summary>
    ''' The hand-off file; "c:\Users\Public\Documents\IxraRix" is a folder of that literal name here.
    ''' </summary>
    Public Function HandOffFile(ByVal sWorkingDir As String) As String
        Return Path.Combine(sWorkingDir, "c:\Users\Public\Documents\IxraRix", "RunExcelMacro.txt")
    End Function
End Module
