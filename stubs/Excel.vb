' Stand-in for Microsoft Excel and its interop assembly Microsoft.Office.Interop.Excel, neither of which
' is to be had here: only the members RunExcelMacro calls. CreateObject("Excel.Application") finds
' Application by its ProgId. Workbooks are files on disk; a macro run is written to standard output.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlWindowState
        xlMaximized = -4137
        xlMinimized = -4140
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Public ReadOnly Property Workbooks As New Workbooks()
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean = True
        Public Property WindowState As XlWindowState

        ''' <summary>
        ''' The stand-in's own assembly version.
        ''' </summary>
        Public ReadOnly Property Version As String
            Get
                Dim v As System.Version = GetType(Application).Assembly.GetName().Version
                Return String.Format("{0}.{1}", v.Major, v.Minor)
            End Get
        End Property

        Public ReadOnly Property Build As Integer
            Get
                Return GetType(Application).Assembly.GetName().Version.Build
            End Get
        End Property

        ''' <summary>
        ''' "'X'!Module.Macro" runs in the open workbook named X, else in the file X, which is opened;
        ''' "ThisWorkbook.Macro" runs in the last opened workbook. Anything else cannot be found.
        ''' </summary>
        Public Function Run(ByVal Macro As Object, ParamArray Args() As Object) As Object
            Dim sMacro As String = CStr(Macro)
            Dim book As Workbook = Nothing
            Dim iEnd As Integer = sMacro.IndexOf("'!")
            If sMacro.StartsWith("'") AndAlso iEnd > 0 Then
                Dim sBook As String = sMacro.Substring(1, iEnd - 1)
                book = Workbooks.Find(sBook)
                If book Is Nothing AndAlso File.Exists(sBook) Then
                    book = Workbooks.Open(sBook)
                End If
            ElseIf sMacro.StartsWith("ThisWorkbook.") AndAlso Workbooks.Count > 0 Then
                book = Workbooks.Last()
            End If
            If book Is Nothing Then
                Throw New COMException(String.Format("Cannot run the macro '{0}'. The macro may not be available in this workbook or all macros may be disabled.", sMacro))
            End If
            ' Unlike Excel, no VBA code runs here, and Nothing is returned whatever the macro
            ' would give.
            Console.WriteLine("Run {0} in {1} ({2})", sMacro, book.FullName, String.Join(", ", Args))
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike Excel, whose Quit ends the application, this only closes the open workbooks and
        ''' leaves the object usable.
        ''' </summary>
        Public Sub Quit()
            For Each book As Workbook In Workbooks
                book.Close(False)
            Next
        End Sub
    End Class

    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly m_Books As New List(Of Workbook)

        Public ReadOnly Property Count As Integer
            Get
                Return m_Books.Count
            End Get
        End Property

        ''' <summary>
        ''' Index is always looked up as a name here, whereas Excel's Workbooks also accepts a
        ''' 1-based position.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Workbook
            Get
                Dim book As Workbook = Find(CStr(Index))
                If book Is Nothing Then
                    Throw New COMException(String.Format("No open workbook is named {0}.", Index))
                End If
                Return book
            End Get
        End Property

        Public Function Open(ByVal Filename As String) As Workbook
            If Not File.Exists(Filename) Then
                Throw New COMException(String.Format("'{0}' could not be found.", Filename))
            End If
            Dim book As Workbook = Find(Filename)
            If book Is Nothing Then
                book = New Workbook(Me, Filename)
                m_Books.Add(book)
            End If
            Return book
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Books.ToArray().GetEnumerator()
        End Function

        ' A workbook is named by its file name; its full path names it too.
        Friend Function Find(ByVal sName As String) As Workbook
            Return m_Books.Find(Function(b) String.Equals(Path.GetFileName(b.FullName), sName, StringComparison.OrdinalIgnoreCase) OrElse
                                    String.Equals(b.FullName, sName, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function Last() As Workbook
            Return m_Books(m_Books.Count - 1)
        End Function

        Friend Sub Remove(ByVal book As Workbook)
            m_Books.Remove(book)
        End Sub
    End Class

    Public Class Workbook
        Private ReadOnly m_Owner As Workbooks

        Friend Sub New(ByVal owner As Workbooks, ByVal sFullName As String)
            m_Owner = owner
            FullName = sFullName
        End Sub

        Public ReadOnly Property FullName As String
        Public Property Saved As Boolean = True

        ''' <summary>
        ''' SaveChanges is ignored and nothing is ever saved, where Excel saves or asks about
        ''' unsaved changes.
        ''' </summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            m_Owner.Remove(Me)
        End Sub
    End Class

End Namespace
