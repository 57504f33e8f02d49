' Part of the working replacement of the framework assembly (see Registry.vb): the test the exam
' program is running, which it sets before the plug-in's workers and verifiers run.
Imports System.IO

Public Class TestManager
    Public Shared ReadOnly Property Instance As New TestManager()

    Public Property CurrentTestContent As TestContent
End Class

''' <summary>How the exam program runs the tasks.</summary>
Public Enum TestMode
    Test = 0
    Practice = 1
    EvaluateTool
    Review
    M68
    Med
    Ver_1000
    Home
    EditModeJudge
    DoNotTrack
    Quizzes
End Enum

Public MustInherit Class TestContent
    Public Property TestMode As TestMode
    ''' <summary>The document the task is worked in; its resource files lie beside it.</summary>
    Public Property WorkDocumentFile As FileInfo
End Class

''' <summary>One task at a time, chosen by the user.</summary>
Public Class PracticeTestContent
    Inherits TestContent

    Public Property CurrentTask As TaskRow

    Public ReadOnly Property CurrentTaskId As Integer
        Get
            Return CurrentTask.Id
        End Get
    End Property
End Class

''' <summary>A timed test through the tasks of a project.</summary>
Public Class RealTestContent
    Inherits TestContent

    Public Property CurrentProjectId As Integer
    ''' <summary>The word processor's status when each project's document was closed.</summary>
    Public ReadOnly Property LastStatuses As New Dictionary(Of ProjectRow, Word16Manager.Word15Status)
End Class

''' <summary>A project: one document with several tasks.</summary>
Public Class ProjectRow
    Public Property Id As Integer
End Class

Public Class TaskRow
    Public Property Id As Integer
    Public Property ProjectRow As ProjectRow
    ''' <summary>The task's number within its project.</summary>
    Public Property Number As Integer

    Public ReadOnly Property ProjectId As Integer
        Get
            Return ProjectRow.Id
        End Get
    End Property
End Class
