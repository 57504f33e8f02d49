Imports System.IO
Imports Microsoft.Office.Interop.Word
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core

Public Class StartupWorkerTests
    ''' <summary>
    ''' The worker gets the manager before InitializeStartup, so the opened work document is there
    ''' when startup runs; the manager is returned so the caller can read ActiveDocument.
    ''' </summary>
    Private Shared Function Start(worker As AbstractStartupWorker, work As String) As Word16Manager
        Dim manager As New Word16Manager()
        manager.OpenDocument(New FileInfo(work))
        worker.OfficeManager = manager
        worker.InitializeStartup()
        Return manager
    End Function

    ''' <summary>
    ''' Rows give the worker, the list file it must find beside the work document, project id, task
    ''' number, mode and expected query; StartupWorker4 in project 17 adds a year filter for task 4
    ''' in practice but no query for task 1 in Test mode.
    ''' </summary>
    <Theory>
    <InlineData(GetType(StartupWorker1), "発送先リスト_bp.mdb", 3, 1, TestMode.Practice, Nothing)>
    <InlineData(GetType(StartupWorker1), "発送先リスト_bp.mdb", 3, 1, TestMode.Test, Nothing)>
    <InlineData(GetType(StartupWorker2), "得意先リスト_bp.xlsx", 9, 2, TestMode.Practice, Nothing)>
    <InlineData(GetType(StartupWorker4), "理事名簿_bp.mdb", 17, 1, TestMode.Test, Nothing)>
    <InlineData(GetType(StartupWorker4), "理事名簿_bp.mdb", 17, 4, TestMode.Practice, "SELECT * FROM `Office_Address_List`  WHERE `年度` = '第3期'")>
    <InlineData(GetType(StartupWorker5), "生徒名簿_bp.xlsx", 25, 5, TestMode.Practice, Nothing)>
    Public Sub WorkerLinksTheListBesideTheDocumentOnlyWhenItIsThere(type As Type, list As String, projectId As Integer, number As Integer, mode As TestMode, query As String)
        ' No list sits beside the document yet, so the first start must leave it an ordinary
        ' document with no data source.
        Dim work = Docx("<w:p/>")
        StartTask(work, mode, projectId, number)
        Dim document = Start(CType(Activator.CreateInstance(type), AbstractStartupWorker), work).Application.ActiveDocument
        Assert.Equal(WdMailMergeMainDocType.wdNotAMergeDocument, document.MailMerge.MainDocumentType)
        Assert.Null(document.MailMerge.DataSource)

        Dim file = Path.Combine(Path.GetDirectoryName(work), list)
        Touch(file)
        ' With the list touched, a new worker must link it as form letters, with the list's full
        ' path as data source name and the row's query.
        document = Start(CType(Activator.CreateInstance(type), AbstractStartupWorker), work).Application.ActiveDocument
        Assert.Equal(WdMailMergeMainDocType.wdFormLetters, document.MailMerge.MainDocumentType)
        Assert.Equal(file, document.MailMerge.DataSource.Name)
        Assert.Equal(query, document.MailMerge.DataSource.QueryString)
    End Sub

    ''' <summary>
    ''' All four lists exist, but no row's project and task are ones its worker links, for example
    ''' StartupWorker2 with 9/1 against its linking row 9/2, so no data source is attached.
    ''' </summary>
    <Theory>
    <InlineData(GetType(StartupWorker1), 4, 1)>
    <InlineData(GetType(StartupWorker2), 9, 1)>
    <InlineData(GetType(StartupWorker3), 13, 1)>
    <InlineData(GetType(StartupWorker4), 12, 1)>
    Public Sub WorkerLinksNothingForOtherTasks(type As Type, projectId As Integer, number As Integer)
        Dim work = Docx("<w:p/>")
        For Each list In {"発送先リスト_bp.mdb", "得意先リスト_bp.xlsx", "配布先リスト_bp.mdb", "理事名簿_bp.mdb"}
            Touch(Path.Combine(Path.GetDirectoryName(work), list))
        Next
        StartTask(work, TestMode.Practice, projectId, number)
        Dim document = Start(CType(Activator.CreateInstance(type), AbstractStartupWorker), work).Application.ActiveDocument
        Assert.Null(document.MailMerge.DataSource)
    End Sub

    ''' <summary>
    ''' CloseDocument records the markup filter as set, the view as Final though never set, and each
    ''' NewMacros macro by name, from Sub through End Sub without the trailing line break.
    ''' </summary>
    <Fact>
    Public Sub ClosingKeepsTheRevisionsFilterAndEachRecordedMacro()
        Dim manager As New Word16Manager()
        manager.OpenDocument(New FileInfo(Docx("<w:p/>")))
        manager.Application.ActiveWindow.View.RevisionsFilter.Markup = WdRevisionsMarkup.wdRevisionsMarkupAll
        manager.Application.NormalTemplate.VBProject.VBComponents("NewMacros").CodeModule.AddFromString(
            "Sub A()" & vbCrLf & "'" & vbCrLf & "End Sub" & vbCrLf & "Sub B()" & vbCrLf & "    Selection.Font.Bold = wdToggle" & vbCrLf & "End Sub" & vbCrLf)
        manager.CloseDocument()
        Assert.Equal(WdRevisionsMarkup.wdRevisionsMarkupAll, manager.LastStatus.RevisionsFilterMarkup)
        Assert.Equal(WdRevisionsView.wdRevisionsViewFinal, manager.LastStatus.RevisionsFilterView)
        Assert.Equal("Sub A()" & vbCrLf & "'" & vbCrLf & "End Sub", manager.LastStatus.MacroNamesAndBody("A"))
        Assert.Equal("Sub B()" & vbCrLf & "    Selection.Font.Bold = wdToggle" & vbCrLf & "End Sub", manager.LastStatus.MacroNamesAndBody("B"))
    End Sub
End Class
