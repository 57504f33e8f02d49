' The exam program's part, and no more: it runs one task of the plug-in the way the exam program
' does, from the settings workers to the verifier's verdict.
Imports System.IO
Imports System.Reflection
Imports Zalrovan.Mos.Mos2016.Core

Module Program
    Private Const Usage As String =
        "usage: Example.exe EXAM PROJECT TASK WORK.docx ANSWER.docx [MODE]" & vbLf &
        "  Runs the verifier VerifierEXAM_PROJECT_TASK on WORK.docx against ANSWER.docx, with the" & vbLf &
        "  settings and startup workers of that exam and task around it. MODE is a TestMode name" & vbLf &
        "  (Practice when left out). Prints OK or NG; the exit code is 0 for OK, 1 for NG."

    ''' <summary>
    ''' Returns 2 for bad arguments or an unknown verifier. Otherwise it returns 0 or 1 from the
    ''' verdict, and the settings are restored whether verification succeeds or throws.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim plugin = GetType(Zalrovan.Mos.Word2016Ex.SettingsWorkerBase).Assembly
        Dim exam, project, task As Integer
        Dim mode = TestMode.Practice
        ' With five arguments the mode stays Practice. A sixth must parse as a TestMode name, and
        ' this Enum.TryParse overload is case-sensitive.
        If args.Length < 5 OrElse args.Length > 6 OrElse Not Integer.TryParse(args(0), exam) OrElse
            Not Integer.TryParse(args(1), project) OrElse Not Integer.TryParse(args(2), task) OrElse
            Not File.Exists(args(3)) OrElse Not File.Exists(args(4)) OrElse
            (args.Length = 6 AndAlso Not [Enum].TryParse(args(5), mode)) Then
            Console.Error.WriteLine(Usage)
            Return 2
        End If
        ' For example, exam 5, project 3 and task 4 give "5_3_4", so the verifier looked up is
        ' Verifier5_3_4.
        Dim name = String.Format("{0}_{1}_{2}", exam, project, task)
        Dim verifierType = FindType(plugin, "Verifier" & name)
        If verifierType Is Nothing Then
            Console.Error.WriteLine("There is no Verifier{0}.", name)
            Console.Error.WriteLine(Usage)
            Return 2
        End If

        ' 1. The test content of the task.
        Dim projectRow As New ProjectRow With {.Id = (exam - 1) * 5 + project}
        ' The project Id flattens exam and project. For example, exam 5 and project 3 give (5 - 1)
        ' * 5 + 3 = 23.
        Dim taskRow As New TaskRow With {.ProjectRow = projectRow, .Number = task}
        Dim content As TestContent
        If mode = TestMode.Practice Then
            content = New PracticeTestContent With {.CurrentTask = taskRow}
        Else
            content = New RealTestContent With {.CurrentProjectId = projectRow.Id}
        End If
        content.TestMode = mode
        content.WorkDocumentFile = New FileInfo(args(3))
        ' The content must be set on the shared TestManager before any worker runs, because the
        ' startup workers read TestMode and the current task from it.
        TestManager.Instance.CurrentTestContent = content

        ' 2. The user's settings are saved and the task's are set.
        Dim workers = {FindType(plugin, "SettingsWorker" & exam), FindType(plugin, "SettingsWorker" & name)}.
            Where(Function(t) t IsNot Nothing).Select(Function(t) CType(Activator.CreateInstance(t), AbstractSettingsWorker)).ToList()
        ' The exam-wide worker comes before the task-specific one, for example SettingsWorker5 and
        ' then SettingsWorker5_3_4. Names with no type were dropped by the filter above.
        For Each worker In workers
            worker.BackupSettings(AbstractSettingsWorker.RestoreMode.User)
            worker.RemoveSettings()
        Next
        ' The Try begins only after every backup, so the Finally never restores settings that were
        ' not saved.
        Try
            ' 3. The work document is opened and the exam's startup worker runs.
            Dim manager As New Word16Manager()
            manager.OpenDocument(content.WorkDocumentFile)
            Dim startupType = FindType(plugin, "StartupWorker" & exam)
            If startupType IsNot Nothing Then
                Dim startup = CType(Activator.CreateInstance(startupType), AbstractStartupWorker)
                ' OfficeManager must be set before InitializeStartup, since startup workers cast
                ' it to Word16Manager.
                startup.OfficeManager = manager
                startup.InitializeStartup()
            End If

            ' 4. The user does the task.
            Console.WriteLine("Do the task in {0}, save it and press Enter.", content.WorkDocumentFile.FullName)
            ' The verifier reads the file on disk, so unsaved edits are not judged.
            Console.ReadLine()

            ' 5. The document is closed and verified.
            manager.CloseDocument()
            Dim realContent = TryCast(content, RealTestContent)
            ' In real mode, the manager's last status is recorded for this project before
            ' verifying.
            If realContent IsNot Nothing Then realContent.LastStatuses(projectRow) = manager.LastStatus
            Dim verifier = CType(Activator.CreateInstance(verifierType), AbstractWordprocessingDocumentVerifier)
            Dim passed As Boolean
            Using work As New WordprocessingDocument(args(3)), answer As New WordprocessingDocument(args(4))
                passed = verifier.Verify(work, answer, taskRow, manager)
            End Using
            Console.WriteLine("Verifier{0}: {1}", name, If(passed, "OK", "NG"))
            Return If(passed, 0, 1)
        Finally
            ' 6. The user's settings are put back.
            For Each worker In workers
                ' Every restore runs before any backup is removed. Removing a snapshot first would
                ' make the restore skip its registry writes.
                worker.RestoreSettings(AbstractSettingsWorker.RestoreMode.User)
            Next
            For Each worker In workers
                worker.RemoveBackupSettings(AbstractSettingsWorker.RestoreMode.User)
            Next
        End Try
    End Function

    Private Function FindType(plugin As Assembly, name As String) As Type
        ' Assembly.GetType returns Nothing when no such type exists, and the callers test for
        ' that.
        Return plugin.GetType("Zalrovan.Mos.Word2016Ex." & name)
    End Function
End Module
