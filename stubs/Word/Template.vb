' Stand-in for the normal template and its macro modules, as the word processor's automation
' interface reaches them (Template.VBProject.VBComponents(...).CodeModule); see Application.vb.
' Recording a macro appends its source to the "NewMacros" module, which is there from the start.

Public Class Template
    Public ReadOnly Property VBProject As New VBProject()
End Class

Public Class VBProject
    Public ReadOnly Property VBComponents As New VBComponents()
End Class

Public Class VBComponents
    Implements IEnumerable(Of VBComponent)

    Private ReadOnly components As New List(Of VBComponent) From {New VBComponent("NewMacros")}

    Default Public ReadOnly Property Item(name As String) As VBComponent
        Get
            Return components.First(Function(c) c.Name = name)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of VBComponent) Implements IEnumerable(Of VBComponent).GetEnumerator
        Return components.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
End Class

Public Class VBComponent
    Public ReadOnly Property Name As String
    Public ReadOnly Property CodeModule As New CodeModule()

    Friend Sub New(name As String)
        Me.Name = name
    End Sub
End Class

Public Class CodeModule
    Private ReadOnly source As New List(Of String)

    Public ReadOnly Property CountOfLines As Integer
        Get
            Return source.Count
        End Get
    End Property

    ''' <summary>The lines from startLine (1-based), joined with CRLF.</summary>
    Public ReadOnly Property Lines(startLine As Integer, count As Integer) As String
        Get
            Return String.Join(vbCrLf, source.Skip(startLine - 1).Take(count))
        End Get
    End Property

    Public Sub AddFromString(code As String)
        Dim added = code.Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Console.WriteLine("Word: AddFromString {0} lines", added.Length)
        source.AddRange(added)
    End Sub
End Class
