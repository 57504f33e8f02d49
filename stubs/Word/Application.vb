' Stand-in for the word processor's automation interface (Microsoft.Office.Interop.Word).
' There is no word processor here: this holds the state that src/ and stubs/Core read and write
' in memory, and writes one line to standard output for each call that changes it, so that a run
' shows what the word processor was asked to do. Only the members that are called are here.

''' <summary>The word processor itself: one document and one window at a time.</summary>
Public Class Application
    Public ReadOnly Property Documents As New Documents(Me)
    Public ReadOnly Property NormalTemplate As New Template()
    Public Property ActiveDocument As Document
    Public ReadOnly Property ActiveWindow As New Window()
End Class

Public Class Documents
    Private ReadOnly owner As Application

    Friend Sub New(owner As Application)
        Me.owner = owner
    End Sub

    Public Function Open(FileName As Object) As Document
        Console.WriteLine("Word: Open {0}", FileName)
        owner.ActiveDocument = New Document(CStr(FileName))
        Return owner.ActiveDocument
    End Function
End Class

Public Class Document
    Public ReadOnly Property FullName As String
    Public ReadOnly Property MailMerge As New MailMerge()

    Friend Sub New(fullName As String)
        Me.FullName = fullName
    End Sub

    Public Sub Close()
        Console.WriteLine("Word: Close {0}", FullName)
    End Sub
End Class

Public Class Window
    Public ReadOnly Property View As New View()
End Class

Public Class View
    Public ReadOnly Property RevisionsFilter As New RevisionsFilter()
End Class

Public Class RevisionsFilter
    Private _markup As WdRevisionsMarkup = WdRevisionsMarkup.wdRevisionsMarkupSimple
    Private _view As WdRevisionsView = WdRevisionsView.wdRevisionsViewFinal

    Public Property Markup As WdRevisionsMarkup
        Get
            Return _markup
        End Get
        Set(value As WdRevisionsMarkup)
            Console.WriteLine("Word: RevisionsFilter.Markup {0}", value)
            _markup = value
        End Set
    End Property

    Public Property View As WdRevisionsView
        Get
            Return _view
        End Get
        Set(value As WdRevisionsView)
            Console.WriteLine("Word: RevisionsFilter.View {0}", value)
            _view = value
        End Set
    End Property
End Class
