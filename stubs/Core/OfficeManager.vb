' Part of the working replacement of the framework assembly (see Registry.vb): the word
' processor as the exam program drives it (through the stand-in of stubs/Word), and the base of
' the startup workers, which run once the task's document is open.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Interop.Word

Public MustInherit Class OfficeManager
    ''' <summary>The handle of the main window; the stand-in has none, so it is 0.</summary>
    Public Property HWnd As Integer

    Public Sub BringToFront()
        User32APIUtility.SetForegroundWindow(New IntPtr(HWnd))
    End Sub
End Class

Public Class Word16Manager
    Inherits OfficeManager

    Public ReadOnly Property Application As New Application()
    ''' <summary>The status kept when the work document was last closed.</summary>
    Public Property LastStatus As Word15Status

    Public Sub OpenDocument(file As FileInfo)
        Application.Documents.Open(file.FullName)
    End Sub

    Public Sub CloseDocument()
        LastStatus = New Word15Status(Application)
        Application.ActiveDocument.Close()
    End Sub

    ''' <summary>What the verifiers read of the word processor once the document is closed.</summary>
    Public Class Word15Status
        Public ReadOnly Property RevisionsFilterMarkup As WdRevisionsMarkup
        Public ReadOnly Property RevisionsFilterView As WdRevisionsView
        ''' <summary>Each Sub of the normal template's macro modules by its name, lines joined with CRLF.</summary>
        Public ReadOnly Property MacroNamesAndBody As New Dictionary(Of String, String)

        Public Sub New(application As Application)
            RevisionsFilterMarkup = application.ActiveWindow.View.RevisionsFilter.Markup
            RevisionsFilterView = application.ActiveWindow.View.RevisionsFilter.View
            For Each component As VBComponent In application.NormalTemplate.VBProject.VBComponents
                Dim code = component.CodeModule.Lines(1, component.CodeModule.CountOfLines)
                For Each macro As Match In Regex.Matches(code, "^Sub (\w+)\(.*?^End Sub(?=\r?$)", RegexOptions.Multiline Or RegexOptions.Singleline)
                    MacroNamesAndBody(macro.Groups(1).Value) = macro.Value
                Next
            Next
        End Sub
    End Class
End Class

Public MustInherit Class AbstractStartupWorker
    ''' <summary>The word processor, given by the exam program.</summary>
    Public Property OfficeManager As OfficeManager

    Public MustOverride Sub InitializeStartup()
    Public MustOverride Sub RollbackStartup()
End Class
