Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Microsoft.Win32
Imports Mono.Data.Sqlite
Imports Zalrovan.Mos.Mos2016.Core
Imports W = DocumentFormat.OpenXml.Wordprocessing

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Documents, resource files and the user's state for the tests.</summary>
Public Module TestSupport
    Public Const Namespaces As String =
        "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" " &
        "xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"" " &
        "xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" " &
        "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
        "xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" " &
        "xmlns:mc=""http://schemas.openxmlformats.org/markup-compatibility/2006"" " &
        "xmlns:wps=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape"" " &
        "xmlns:v=""urn:schemas-microsoft-com:vml"" xmlns:o=""urn:schemas-microsoft-com:office:office"" " &
        "xmlns:w14=""http://schemas.microsoft.com/office/word/2010/wordml"" " &
        "xmlns:w15=""http://schemas.microsoft.com/office/word/2012/wordml"""

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ZalrovanMosWord2016Ex.Tests", Guid.NewGuid().ToString())
    Private count As Integer

    ''' <summary>Writes a .docx, each in a folder of its own, from WordprocessingML snippets; returns its path.</summary>
    Public Function Docx(body As String, Optional styles As String = Nothing, Optional settings As String = Nothing,
                         Optional more As Action(Of MainDocumentPart) = Nothing) As String
        count += 1
        Dim file = Path.Combine(Directory.CreateDirectory(Path.Combine(Root, count.ToString())).FullName, "work.docx")
        Using document = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim main = document.AddMainDocumentPart()
            main.Document = New W.Document(Wrap("document", "<w:body>" & body & "</w:body>"))
            If styles IsNot Nothing Then main.AddNewPart(Of StyleDefinitionsPart)().Styles = New W.Styles(Wrap("styles", styles))
            If settings IsNot Nothing Then main.AddNewPart(Of DocumentSettingsPart)().Settings = New W.Settings(Wrap("settings", settings))
            If more IsNot Nothing Then more(main)
        End Using
        Return file
    End Function

    ''' <summary>The outer XML of a w: root element with that content, for the SDK's part roots.</summary>
    Public Function Wrap(root As String, content As String) As String
        Return String.Format("<w:{0} {1}>{2}</w:{0}>", root, Namespaces, content)
    End Function

    ''' <summary>Sets the test content as the exam program does: practice, or a real test in another mode.</summary>
    Public Function StartTask(work As String, Optional mode As TestMode = TestMode.Practice, Optional projectId As Integer = 0, Optional number As Integer = 0) As TaskRow
        Dim task As New TaskRow With {.ProjectRow = New ProjectRow With {.Id = projectId}, .Number = number}
        Dim content As TestContent = If(mode = TestMode.Practice,
            New PracticeTestContent With {.CurrentTask = task},
            New RealTestContent With {.CurrentProjectId = projectId})
        content.TestMode = mode
        content.WorkDocumentFile = New FileInfo(work)
        TestManager.Instance.CurrentTestContent = content
        Return task
    End Function

    ''' <summary>Runs the verifier through its public entry, as the example does.</summary>
    Public Function Verify(Of T As {AbstractWordprocessingDocumentVerifier, New})(work As String, Optional answer As String = Nothing,
            Optional mode As TestMode = TestMode.Practice, Optional manager As Word16Manager = Nothing) As Boolean
        Dim task = StartTask(work, mode)
        If manager IsNot Nothing AndAlso mode <> TestMode.Practice Then
            CType(TestManager.Instance.CurrentTestContent, RealTestContent).LastStatuses(task.ProjectRow) = manager.LastStatus
        End If
        Using workDocument As New WordprocessingDocuments.WordprocessingDocument(work),
              answerDocument As New WordprocessingDocuments.WordprocessingDocument(If(answer, work))
            Return New T().Verify(workDocument, answerDocument, task, manager)
        End Using
    End Function

    ''' <summary>Verify, failing the test when a check threw (the entry logs it and counts it as NG).</summary>
    Public Function VerifyWithoutError(Of T As {AbstractWordprocessingDocumentVerifier, New})(work As String, Optional answer As String = Nothing,
            Optional mode As TestMode = TestMode.Practice, Optional manager As Word16Manager = Nothing) As Boolean
        Using log As New StringWriter(), listener As New TextWriterTraceListener(log)
            Trace.Listeners.Add(listener)
            Try
                Return Verify(Of T)(work, answer, mode, manager)
            Finally
                Trace.Listeners.Remove(listener)
                listener.Flush()
                Xunit.Assert.DoesNotContain("Exception", log.ToString())
            End Try
        End Using
    End Function

    ''' <summary>Opens the work document in the word processor, lets the user change it, and closes it, keeping its status.</summary>
    Public Sub WorkInWord(manager As Word16Manager, work As String, Optional userAction As Action(Of Microsoft.Office.Interop.Word.Application) = Nothing)
        manager.OpenDocument(New FileInfo(work))
        If userAction IsNot Nothing Then userAction(manager.Application)
        manager.CloseDocument()
    End Sub

    ''' <summary>Makes an SQLite database, which the OleDb stand-in reads as a .mdb.</summary>
    Public Sub Database(file As String, ParamArray statements As String())
        Using connection As New SqliteConnection("Data Source=" & file)
            connection.Open()
            For Each statement In statements
                Using command = connection.CreateCommand()
                    command.CommandText = statement
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>%APPDATA%\Microsoft\..., the user's profile folders that the workers and verifiers use.</summary>
    Public Function Profile(ParamArray parts As String()) As String
        Return Path.Combine({Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft"}.Concat(parts).ToArray())
    End Function

    ''' <summary>Writes a file, with the folders it needs.</summary>
    Public Sub Touch(file As String, Optional content As String = "x")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, content)
    End Sub
End Module

''' <summary>
''' Saves the word processor's registry values and the user's profile folder when made, and puts
''' both back when disposed.
''' </summary>
Public Class SavedUserState
    Implements IDisposable

    Private Shared ReadOnly Keys As String() = (From version In {"15.0", "16.0"}, key In {"Options", "Security"}
                                                Select String.Format("Software\Microsoft\Office\{0}\Word\{1}", version, key)).ToArray()
    Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, Object))
    Private ReadOnly profileCopy As String = Path.Combine(Path.GetTempPath(), "ZalrovanMosWord2016Ex.Profile", Guid.NewGuid().ToString())

    Public Sub New()
        For Each key In Keys
            Using registryKey = Registry.CurrentUser.CreateSubKey(key)
                values(key) = registryKey.GetValueNames().ToDictionary(Function(n) n, Function(n) registryKey.GetValue(n))
            End Using
        Next
        If Directory.Exists(Profile()) Then FileIO.FileSystem.CopyDirectory(Profile(), profileCopy)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each key In Keys
            Using registryKey = Registry.CurrentUser.CreateSubKey(key)
                For Each name In registryKey.GetValueNames()
                    registryKey.DeleteValue(name)
                Next
                For Each value In values(key)
                    registryKey.SetValue(value.Key, value.Value)
                Next
            End Using
        Next
        If Directory.Exists(Profile()) Then Directory.Delete(Profile(), True)
        If Directory.Exists(profileCopy) Then FileIO.FileSystem.MoveDirectory(profileCopy, Profile())
    End Sub
End Class
