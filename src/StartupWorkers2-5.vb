' Prepares the active Word document for a mail merge task by attaching a list file from the
' document's resources as its data source. Three of the four workers do this for certain projects
' and tasks; StartupWorker3 only returns to the Home tab. SetDataSource checks that the file
' exists, makes the document a form-letter main document, then starts InteropDialogMethod together
' with a thread that sends Enter to the table selection dialog. InteropDialogMethod looks up the
' file again and calls OpenDataSource. After a link, InitializeStartup brings Office to the front
' and pauses 50 ms, and every InitializeStartup ends with BackToHomeTab. StartupWorker4 also
' filters records and turns on results preview for its later tasks, and RollbackStartup does
' nothing in any worker.
Imports System.IO

Imports DocumentFormat.OpenXml

Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports System
Imports System.Linq
Imports System.Linq.Expressions

Imports Zalrovan.Mos.Mos2016.Core


''' <summary>
''' 会員向けメール送信の会員向けメール.xlsxを作成し、フィールドを差し込む
''' </summary>
Public Class StartupWorker2
    Inherits AbstractWordStartupWorker

    ''' <summary>
    ''' SetDataSource and InteropDialogMethod each look this file up through
    ''' FileUtility.ResourceFileInDocument. When it does not exist, both return early, so the
    ''' document is left without a data source.
    ''' </summary>
    Private Const ListFileName As String = "得意先リスト_bp.xlsx"

    ''' <summary>
    ''' Caption of the dialog the close thread waits for; CloseDialogTypes.SendEnter makes that
    ''' thread answer it by sending Enter.
    ''' </summary>
    Private Const InteropDialogCaption As String = "テーブルの選択"

    Public Overrides Sub InitializeStartup()
        ' Only practice mode links the list in this worker. It does so for project "9" when the
        ' task number, turned into text, is not less than "2" in string comparison.
        If (TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice) Then
            Dim practice = CType(TestManager.Instance.CurrentTestContent, PracticeTestContent)
            Dim projectId = practice.CurrentTask.ProjectId.ToString
            Dim taskNo = practice.CurrentTask.Number.ToString
            Dim taskId = practice.CurrentTaskId.ToString
            If (projectId = "9" And taskNo >= "2") Then
                SetDataSource()

                OfficeManager.BringToFront()
                System.Threading.Thread.Sleep(50)
            End If
        Else
            ' In exam mode this worker reads the project id but links nothing; only BackToHomeTab
            ' follows.
            Dim test = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
            Dim projectId = test.CurrentProjectId.ToString
        End If
        ' Runs on every path, linked or not, so the task starts from the Home tab.
        BackToHomeTab()
    End Sub

    ''' <summary>
    ''' Nothing set up by InitializeStartup is undone here.
    ''' </summary>
    Public Overrides Sub RollbackStartup()
    End Sub

    Protected Sub SetDataSource()
        ' A missing file ends the method before the main document type is changed or the dialog
        ' thread starts.
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        ' The document becomes a form-letter main document before InteropDialogMethod attaches the
        ' list to it.
        mailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

        ' OpenDataSource itself runs in InteropDialogMethod. This call starts that method
        ' together with the thread that answers the table selection dialog.
        StartInteropDialogCloseThread(InteropDialogCaption, CloseDialogTypes.SendEnter)
    End Sub

    ''' <summary>
    ''' Started through StartInteropDialogCloseThread and given no arguments, so it resolves the
    ''' list file again and returns without opening anything if the file is gone.
    ''' </summary>
    Protected Overrides Sub InteropDialogMethod()
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        ' The full path is passed; the table selection dialog this can raise is the one the close
        ' thread answers with Enter.
        mailMerge.OpenDataSource(target.FullName)
    End Sub
End Class

''' <summary>
''' 会員向けメール送信の配布先メール.msgを作成し、フィールドを差し込む
''' </summary>
Public Class StartupWorker3
    Inherits AbstractWordStartupWorker

    ''' <summary>
    ''' Access database used as this worker's list; only SetDataSource and InteropDialogMethod read
    ''' it.
    ''' </summary>
    Private Const ListFileName As String = "配布先リスト_bp.mdb"

    Private Const InteropDialogCaption As String = "テーブルの選択"

    ''' <summary>
    ''' In both modes the ids are read but SetDataSource is not called here, so this worker only
    ''' switches back to the Home tab.
    ''' </summary>
    Public Overrides Sub InitializeStartup()
        If (TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice) Then
            Dim practice = CType(TestManager.Instance.CurrentTestContent, PracticeTestContent)
            Dim projectId = practice.CurrentTask.ProjectId.ToString
            Dim taskNo = practice.CurrentTask.Number.ToString
            Dim taskId = practice.CurrentTaskId.ToString
        Else
            Dim test = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
            Dim projectId = test.CurrentProjectId.ToString
        End If
        BackToHomeTab()
    End Sub

    Public Overrides Sub RollbackStartup()
    End Sub

    ''' <summary>
    ''' Same steps as StartupWorker2.SetDataSource, with the Access list file.
    ''' </summary>
    Protected Sub SetDataSource()
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        mailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

        StartInteropDialogCloseThread(InteropDialogCaption, CloseDialogTypes.SendEnter)
    End Sub

    ''' <summary>
    ''' Opens the Access list once the dialog thread is running; a missing file returns without
    ''' opening.
    ''' </summary>
    Protected Overrides Sub InteropDialogMethod()
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        mailMerge.OpenDataSource(target.FullName)
    End Sub
End Class

''' <summary>
''' 2015年度の「理事于名簿_20XX.mdb」に「期」を追加する
''' </summary>
Public Class StartupWorker4
    Inherits AbstractWordStartupWorker

    ''' <summary>
    ''' Access database linked for project 17 in both modes.
    ''' </summary>
    Private Const ListFileName As String = "理事名簿_bp.mdb"

    Private Const InteropDialogCaption As String = "テーブルの選択"

    Public Overrides Sub InitializeStartup()
        If (TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice) Then
            Dim practice = CType(TestManager.Instance.CurrentTestContent, PracticeTestContent)
            Dim projectId = practice.CurrentTask.ProjectId.ToString
            Dim taskNo = practice.CurrentTask.Number.ToString
            Dim taskId = practice.CurrentTaskId.ToString
            ' In practice mode, the list is linked for project 17. The later tasks also switch
            ' on the results preview. The exam branch links the list for project 17 without
            ' preview or filter.
            If (projectId = "17" And taskNo >= 1) Then
                ' taskNo is text, and compared with the integer literals 1 and 4 it is converted
                ' to a number; task 5, for example, passes both checks and also gets PreviewOn.
                SetDataSource()

                OfficeManager.BringToFront()
                System.Threading.Thread.Sleep(50)

                If (projectId = "17" And taskNo >= 4) Then
                    ' PreviewOn comes after BringToFront because SendKeys types into whichever
                    ' window is in the foreground.
                    Me.PreviewOn()
                End If
            End If
        Else
            Dim test = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
            Dim projectId = test.CurrentProjectId.ToString
            ' Exam mode links on the project id alone; no task number is checked.
            If (projectId = "17") Then
                SetDataSource()

                OfficeManager.BringToFront()
                System.Threading.Thread.Sleep(50)
            End If
        End If
        BackToHomeTab()
    End Sub

    Public Overrides Sub RollbackStartup()
    End Sub

    ''' <summary>
    ''' Same steps as the other workers, with this worker's Access list.
    ''' </summary>
    Protected Sub SetDataSource()
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        mailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

        StartInteropDialogCloseThread(InteropDialogCaption, CloseDialogTypes.SendEnter)
    End Sub

    Protected Overrides Sub InteropDialogMethod()
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        mailMerge.OpenDataSource(target.FullName)

        ' The mode and ids are read again here because this method receives nothing from
        ' SetDataSource or InitializeStartup.
        If (TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice) Then
            Dim practice = CType(TestManager.Instance.CurrentTestContent, PracticeTestContent)
            Dim projectId = practice.CurrentTask.ProjectId.ToString
            Dim taskNo = practice.CurrentTask.Number.ToString
            Dim taskId = practice.CurrentTaskId.ToString
            ' The later project 17 practice tasks limit the records to rows whose 年度 is 第3期.
            ' The query is set after OpenDataSource, so that a data source is already attached
            ' to the main document.
            If (projectId = "17" And taskNo >= 4) Then
                ' Same project and task condition as PreviewOn in InitializeStartup, so those
                ' tasks get both the filter and the preview. Backticks quote the table and column
                ' names in the query.
                mailMerge.DataSource.QueryString = "SELECT * FROM `Office_Address_List`  WHERE `年度` = '第3期'"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Presses Alt, then m, then p as key tips in the foreground window. SendKeys.Send returns
    ''' before the keys are handled, so DoEvents runs before and after each key to process them one
    ''' at a time.
    ''' </summary>
    Protected Sub PreviewOn()
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.SendKeys.Send("%") ' Altキー
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.SendKeys.Send("m")
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.SendKeys.Send("p")
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class

''' <summary>
''' 生徒向けのメールを送信するフォルダー内の生徒名簿.xlsxを作成し、フィールドを差し込む
''' </summary>
Public Class StartupWorker5
    Inherits AbstractWordStartupWorker

    ''' <summary>
    ''' Excel list of students, linked for practice project 25.
    ''' </summary>
    Private Const ListFileName As String = "生徒名簿_bp.xlsx"

    Private Const InteropDialogCaption As String = "テーブルの選択"

    Public Overrides Sub InitializeStartup()
        If (TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice) Then
            Dim practice = CType(TestManager.Instance.CurrentTestContent, PracticeTestContent)
            Dim projectId = practice.CurrentTask.ProjectId.ToString
            Dim taskNo = practice.CurrentTask.Number.ToString
            Dim taskId = practice.CurrentTaskId.ToString
            ' As in StartupWorker2, both values are compared as text: project "25" and a task
            ' number string not less than "5".
            If (projectId = "25" And taskNo >= "5") Then
                SetDataSource()

                OfficeManager.BringToFront()
                System.Threading.Thread.Sleep(50)
            End If
        Else
            ' Exam mode links nothing for this worker.
            Dim test = CType(TestManager.Instance.CurrentTestContent, RealTestContent)
            Dim projectId = test.CurrentProjectId.ToString
        End If
        BackToHomeTab()
    End Sub

    Public Overrides Sub RollbackStartup()
    End Sub

    ''' <summary>
    ''' Same steps as StartupWorker2.SetDataSource, with the student list.
    ''' </summary>
    Protected Sub SetDataSource()
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        mailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

        StartInteropDialogCloseThread(InteropDialogCaption, CloseDialogTypes.SendEnter)
    End Sub

    ''' <summary>
    ''' Runs through the dialog thread, and re-checks the file because it is not given the one
    ''' SetDataSource found.
    ''' </summary>
    Protected Overrides Sub InteropDialogMethod()
        Dim target = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName))
        If (Not target.Exists) Then
            Return
        End If

        Dim manager = CType(Me.OfficeManager, Word16Manager)
        Dim document = manager.Application.ActiveDocument

        Dim mailMerge = document.MailMerge
        mailMerge.OpenDataSource(target.FullName)
    End Sub
End Class
