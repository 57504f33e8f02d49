' Start Word tasks through interop and close the modal dialogs that an interop call opens.
' AbstractWordStartupWorker runs InteropDialogMethod on the calling thread while a second thread
' polls for a window with a given caption and dismisses it. It aborts that thread once the call
' returns. Both threads share the instance's dialogHandles list under lockObject. StartupWorker1
' uses this to attach a resource database as the mail merge data source when the current project
' is "3", and then sends the BackToHomeTab keystrokes.
Option Strict On

Imports Zalrovan.Mos.Mos2016.Core

Imports System.Reflection
Imports Zalrovan.Mos.Mos2016.Core.FileUtility
Imports Zalrovan.Mos.Mos2016.Core.User32APIUtility

Public MustInherit Class AbstractWordStartupWorker
    Inherits AbstractStartupWorker

    ''' <summary>
    ''' ｌｏｃｋオブジェクト
    ''' </summary>
    ''' <remarks></remarks>
    Private lockObject As New Object()
    ''' <summary>
    ''' Handles already acted on by a watcher, read and changed only under lockObject. A handle
    ''' stays listed after a successful close, so the same window is never sent a second key or
    ''' message.
    ''' </summary>
    Private dialogHandles As New Generic.List(Of IntPtr)()

    Public ReadOnly Property Word16Manager As Word16Manager
        Get
            ' DirectCast throws InvalidCastException if OfficeManager is not a Word16Manager.
            Return DirectCast(Me.OfficeManager, Word16Manager)
        End Get
    End Property

    Protected Property RevisionsMarkup As Microsoft.Office.Interop.Word.WdRevisionsMarkup
        Get
            ' Both properties read and write through whichever Word window is active at the time
            ' of the call.
            Return Word16Manager.Application.ActiveWindow.View.RevisionsFilter.Markup
        End Get
        Set(value As Microsoft.Office.Interop.Word.WdRevisionsMarkup)
            Word16Manager.Application.ActiveWindow.View.RevisionsFilter.Markup = value
        End Set
    End Property

    Protected Property RevisionsView As Microsoft.Office.Interop.Word.WdRevisionsView
        Get
            Return Word16Manager.Application.ActiveWindow.View.RevisionsFilter.View
        End Get
        Set(value As Microsoft.Office.Interop.Word.WdRevisionsView)
            Word16Manager.Application.ActiveWindow.View.RevisionsFilter.View = value
        End Set
    End Property

    Protected Sub BackToHomeTab()
        ' Sends Alt, h, Alt to the window that has focus. SendKeys.Send does not wait for each key
        ' to be processed, so the DoEvents calls between keys pump messages and keep them in
        ' order.
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.SendKeys.Send("%")
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.SendKeys.Send("h")
        System.Windows.Forms.Application.DoEvents()
        System.Windows.Forms.SendKeys.Send("%")
        System.Windows.Forms.Application.DoEvents()

    End Sub

    ''' <summary>
    ''' The watcher starts before InteropDialogMethod, because that call blocks until the dialog is
    ''' closed.
    ''' </summary>
    Protected Sub StartInteropDialogCloseThread(ByVal caption As String, ByVal closeDialogType As CloseDialogTypes)
        Try
            ' Thread.Start passes a single object, so the caption and the close type travel
            ' together in one parameter.
            Dim checkAndCloseThread = New Threading.Thread(AddressOf CheckAndCloseDialog)
            checkAndCloseThread.Start(New CheckAndCloseDialogParameter(
                caption,
                closeDialogType))

            InteropDialogMethod()

            ' The watcher keeps polling even after it has closed the dialog, so it is normally
            ' still alive here and is aborted. It exits by itself only after its timeout of about
            ' ten seconds.
            If checkAndCloseThread.IsAlive Then
                checkAndCloseThread.Abort()
                LogUtility.WriteEntry(MethodBase.GetCurrentMethod, "CheckAndCloseDialog Aborted", Diagnostics.TraceEventType.Information)
            End If
        Catch ex As Exception
            ' Exceptions from starting the thread, from InteropDialogMethod or from the abort are
            ' logged and not rethrown, so the caller carries on either way.
            LogUtility.WriteException(ex, Diagnostics.TraceEventType.Error, "Interop同期ダイアログを終了時例外")
        End Try
    End Sub

    ''' <summary>
    ''' InteropDialogCloseを呼びだしたクラスでオーバーライドしますの処理内容を定義
    ''' WindowsフォームのダイアログメソッドかInteropライブラリの同期メソッドを実行します
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub InteropDialogMethod()

    End Sub

    ''' <summary>
    ''' Word用パラマータークラス
    ''' </summary>
    ''' <remarks></remarks>
    Private Class CheckAndCloseDialogParameter
        Public ReadOnly Caption As String
        Public ReadOnly CloseDialogType As CloseDialogTypes
        Public Sub New(ByVal caption As String, ByVal closeDialogType As CloseDialogTypes)
            Me.Caption = caption
            Me.CloseDialogType = closeDialogType
        End Sub
    End Class

    ''' <summary>
    ''' SendEnter presses Enter in the dialog. Any other value, Close included, sends message 16
    ''' through SendMessage instead.
    ''' </summary>
    Protected Enum CloseDialogTypes
        Close = 1
        SendEnter = 2
    End Enum

    <Diagnostics.DebuggerStepThrough()>
    Private Sub CheckAndCloseDialog(ByVal parameterObject As Object)
        ' The cast expects a CheckAndCloseDialogParameter, as passed by
        ' StartInteropDialogCloseThread.
        Dim parameter = DirectCast(parameterObject, CheckAndCloseDialogParameter)
        Dim elapsedCheckTime = 0
        ' Word's own main window handle. A match on the caption that turns out to be Word itself
        ' is skipped.
        Dim parentHandle = New IntPtr(OfficeManager.HWnd)

        Try
            While True
                ' elapsedCheckTime grows by 100 before each 100 ms sleep, so this test first
                ' passes at 10100, after 101 polls, or about 10.1 seconds.
                If elapsedCheckTime > 10000 Then
                    Exit While
                End If
                elapsedCheckTime += 100
                Threading.Thread.Sleep(100)

                Dim dialogHandle As IntPtr = IntPtr.Zero
                SyncLock lockObject
                    If dialogHandle.ToInt32 = 0 Then
                        ' With no class name, FindWindow matches any top-level window by its
                        ' caption. It returns zero when no window matches.
                        dialogHandle = FindWindow(Nothing, parameter.Caption)
                    End If
                    If dialogHandles.Contains(dialogHandle) Then
                        dialogHandle = IntPtr.Zero
                    End If
                    ' Continue While inside SyncLock still releases the lock before the next poll.
                    If dialogHandle.ToInt32 = parentHandle.ToInt32 Then
                        Continue While
                    End If

                    If dialogHandles.Contains(dialogHandle) Then
                        dialogHandle = IntPtr.Zero
                    End If
                    If dialogHandle.ToInt32 = 0 Then
                        Continue While
                    End If
                    ' The handle is claimed inside the lock, so two watchers on the same instance
                    ' never act on one window.
                    dialogHandles.Add(dialogHandle)
                End SyncLock

                ' ダイアログを前面にして
                If Not SetForegroundWindow(dialogHandle) Then
                    ' Dropped from dialogHandles so a later poll can retry it.
                    SyncLock lockObject
                        dialogHandles.Remove(dialogHandle)
                    End SyncLock
                    Continue While
                End If

                ' Enter を送るか、WM_CLOSE によりキャンセルを被せる

                System.Windows.Forms.Application.DoEvents()
                ' SendWait blocks until Enter has been processed, unlike the SendKeys.Send calls
                ' in BackToHomeTab.
                If parameter.CloseDialogType = CloseDialogTypes.SendEnter Then
                    System.Windows.Forms.SendKeys.SendWait("{Enter}")
                Else
                    SendMessage(dialogHandle, 16, IntPtr.Zero, IntPtr.Zero)
                End If
                System.Windows.Forms.Application.DoEvents()

                ' A window that still has a child window is taken as not closed. It is dropped
                ' from the list so the next poll can try it again.
                If Not IntPtr.Zero.Equals(GetWindow(dialogHandle, GetWindow_Cmd.GW_CHILD)) Then
                    LogUtility.WriteEntry(MethodBase.GetCurrentMethod, String.Format("Not Closed {0}", dialogHandle.ToInt32.ToString), Diagnostics.TraceEventType.Information)

                    SyncLock lockObject
                        dialogHandles.Remove(dialogHandle)
                    End SyncLock
                End If
            End While
        Catch ex As Threading.ThreadAbortException
            ' This is the expected exit when StartInteropDialogCloseThread aborts the thread.
            Debug.WriteLine("ダイアログ終了監視スレッドを停止")
        Catch ex As Exception
            ' Any other error ends the polling after it is logged.
            LogUtility.WriteException(ex, Diagnostics.TraceEventType.Error, "ダイアログ終了監視スレッド実行中例外")
        End Try
    End Sub
End Class

Public Class StartupWorker1
    Inherits AbstractWordStartupWorker

    Private Const ListFileName As String = "発送先リスト_bp.mdb"
    Private Const InteropDialogCaption As String = "テーブルの選択"
    Public Overrides Sub InitializeStartup()
        ' TestMode.Practice is handled as PracticeTestContent. Any other value is cast to
        ' RealTestContent.
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Practice Then
            Dim _pracContent As PracticeTestContent = DirectCast(TestManager.Instance.CurrentTestContent, PracticeTestContent)
            Dim ProjectId As String = _pracContent.CurrentTask.ProjectId.ToString
            Dim TaskNo As String = _pracContent.CurrentTask.Number.ToString
            Dim TaskId As String = _pracContent.CurrentTaskId.ToString

            ' Only project "3" attaches the data source. Other projects get only the keystrokes
            ' below.
            If ProjectId = "3" Then
                SetDataSource()
                OfficeManager.BringToFront()
                System.Threading.Thread.Sleep(50)
            End If
        Else
            Dim _realContent As RealTestContent = DirectCast(TestManager.Instance.CurrentTestContent, RealTestContent)
            Dim ProjectId As String = _realContent.CurrentProjectId.ToString()

            If ProjectId = "3" Then
                SetDataSource()
                OfficeManager.BringToFront()
                System.Threading.Thread.Sleep(50)
            End If
        End If
        ' Runs in every mode and project, so the keystrokes are sent even when no data source was
        ' set.
        BackToHomeTab()
    End Sub

    Public Overrides Sub RollbackStartup()

    End Sub


    Protected Sub SetDataSource()
        ' InteropDialogMethod resolves the same name again and repeats this existence check,
        ' because it runs as a separate step.
        Dim ListFileInfo As IO.FileInfo = ResourceFileInDocument(New IO.FileInfo(ListFileName))
        ' ListFileInfo.Exists = False の場合は、ファイル選択用のダイアログが表示されます。
        ' Cancelすると、メニューに戻ります。
        If Not ListFileInfo.Exists Then
            Return
        End If

        Dim _word16Manager = DirectCast(OfficeManager, Word16Manager)
        Dim _document As Microsoft.Office.Interop.Word.Document = _word16Manager.Application.ActiveDocument
        Dim _mailMerge As Microsoft.Office.Interop.Word.MailMerge = _document.MailMerge
        ' The document becomes a form-letter main document before OpenDataSource runs in
        ' InteropDialogMethod.
        _mailMerge.MainDocumentType = Microsoft.Office.Interop.Word.WdMailMergeMainDocType.wdFormLetters

        ' With SendEnter, the watcher presses Enter in the window titled InteropDialogCaption,
        ' choosing its default button while OpenDataSource waits.
        StartInteropDialogCloseThread(InteropDialogCaption, CloseDialogTypes.SendEnter)
    End Sub

    Protected Overrides Sub InteropDialogMethod()
        Dim ListFileInfo As IO.FileInfo = ResourceFileInDocument(New IO.FileInfo(ListFileName))
        ' ListFileInfo.Exists = False の場合は、ファイル選択用のダイアログが表示されます。
        ' Cancelすると、メニューに戻ります。
        If Not ListFileInfo.Exists Then
            Return
        End If

        Dim _word16Manager = DirectCast(OfficeManager, Word16Manager)
        Dim _document As Microsoft.Office.Interop.Word.Document = _word16Manager.Application.ActiveDocument
        Dim _mailMerge As Microsoft.Office.Interop.Word.MailMerge = _document.MailMerge

        ' OpenDataSource runs on this thread and waits while the dialog titled
        ' InteropDialogCaption is open. The watcher started in SetDataSource dismisses that
        ' dialog.
        _mailMerge.OpenDataSource(ListFileInfo.FullName)
        ' Advances the active record by one from wherever OpenDataSource left it.
        _mailMerge.DataSource.ActiveRecord = Microsoft.Office.Interop.Word.WdMailMergeActiveRecord.wdNextDataSourceRecord
    End Sub
End Class
