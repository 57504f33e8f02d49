' Part of the working replacement of the framework assembly (see Registry.vb): the base of the
' verifiers, which decide whether the user's saved document completes a task, and the
' comparisons they share.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public MustInherit Class AbstractWordprocessingDocumentVerifier
    Private _workDocument As WordprocessingDocuments.WordprocessingDocument
    Private _answerDocument As WordprocessingDocuments.WordprocessingDocument
    Private _workOfficeManager As Word16Manager
    Private _taskRow As TaskRow

    ''' <summary>The user's saved document.</summary>
    Protected ReadOnly Property WorkDocument As WordprocessingDocuments.WordprocessingDocument
        Get
            Return _workDocument
        End Get
    End Property

    ''' <summary>The model answer.</summary>
    Protected ReadOnly Property AnswerDocument As WordprocessingDocuments.WordprocessingDocument
        Get
            Return _answerDocument
        End Get
    End Property

    Protected ReadOnly Property WorkOfficeManager As Word16Manager
        Get
            Return _workOfficeManager
        End Get
    End Property

    Protected ReadOnly Property TaskRow As TaskRow
        Get
            Return _taskRow
        End Get
    End Property

    ''' <summary>
    ''' True when the work document completes the task. A real test runs VerifyRealInner, any other
    ''' VerifyInner; a check that throws counts as not passed, and is logged.
    ''' </summary>
    Public Function Verify(workDocument As WordprocessingDocuments.WordprocessingDocument, answerDocument As WordprocessingDocuments.WordprocessingDocument,
                           taskRow As TaskRow, workOfficeManager As Word16Manager) As Boolean
        _workDocument = workDocument
        _answerDocument = answerDocument
        _taskRow = taskRow
        _workOfficeManager = workOfficeManager
        Try
            If TypeOf TestManager.Instance.CurrentTestContent Is RealTestContent Then Return VerifyRealInner()
            Return VerifyInner()
        Catch ex As Exception
            LogUtility.WriteException(ex, TraceEventType.Error, Me.GetType().Name)
            Return False
        End Try
    End Function

    Protected MustOverride Function VerifyInner() As Boolean

    Protected Overridable Function VerifyRealInner() As Boolean
        Return VerifyInner()
    End Function

    ''' <summary>Both absent, or both present with the same attributes.</summary>
    Protected Function IsSameVal_OpenXmlLeafElement(Of T As OpenXmlLeafElement)(work As T, answer As T) As Boolean
        If work Is Nothing OrElse answer Is Nothing Then Return work Is Nothing AndAlso answer Is Nothing
        Dim attributes = Function(element As T) element.GetAttributes().
            Select(Function(a) a.NamespaceUri & " " & a.LocalName & "=" & a.Value).OrderBy(Function(a) a, StringComparer.Ordinal)
        Return attributes(work).SequenceEqual(attributes(answer))
    End Function

    ''' <summary>
    ''' Both absent, or both the same value. An absent side takes defaultValue when one is given.
    ''' </summary>
    Protected Function IsSameVal_OpenXmlSimpleType(Of T As OpenXmlSimpleType)(work As T, answer As T, Optional defaultValue As T = Nothing) As Boolean
        If work Is Nothing Then work = defaultValue
        If answer Is Nothing Then answer = defaultValue
        If work Is Nothing OrElse answer Is Nothing Then Return work Is Nothing AndAlso answer Is Nothing
        Return work.InnerText = answer.InnerText
    End Function

    Protected Function IsSameValue(work As StringValue, answer As StringValue) As Boolean
        Return IsSameVal_OpenXmlSimpleType(work, answer)
    End Function

    ''' <summary>The text of the element's runs, without field instructions or deleted text; "" for Nothing.</summary>
    Protected Function GetText(element As OpenXmlElement) As String
        If element Is Nothing Then Return ""
        Return String.Concat(element.Descendants(Of W.Text)().Select(Function(t) t.Text))
    End Function

    ''' <summary>True when a paragraph, run or table of the body (or of scope) has the style.</summary>
    Protected Function IsUsedStyle(document As WordprocessingDocuments.WordprocessingDocument, style As W.Style, Optional scope As OpenXmlElement = Nothing) As Boolean
        Return If(scope, document.Body).Descendants().Any(
            Function(e) (TypeOf e Is W.ParagraphStyleId OrElse TypeOf e Is W.RunStyle OrElse TypeOf e Is W.TableStyle) AndAlso
                e.GetAttributes().Any(Function(a) a.LocalName = "val" AndAlso a.Value = style.StyleId.Value))
    End Function

    ''' <summary>The header of that relationship id.</summary>
    Protected Function GetHeader(document As WordprocessingDocuments.WordprocessingDocument, relationshipId As String) As W.Header
        Return CType(document.Document.MainDocumentPart.GetPartById(relationshipId), HeaderPart).Header
    End Function
End Class
