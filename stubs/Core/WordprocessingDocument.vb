' Part of the working replacement of the framework assembly (see Registry.vb): a .docx opened
' read-only for the verifiers, with the look-ups they share.
' The types sit in a module so that a file importing both this namespace and
' DocumentFormat.OpenXml.Packaging still means the SDK's WordprocessingDocument by the simple name.
Imports System.Runtime.CompilerServices
Imports DocumentFormat.OpenXml
Imports P = DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Module WordprocessingDocuments
    Public Class WordprocessingDocument
        Implements IDisposable

        Public ReadOnly Property Document As P.WordprocessingDocument
        Public ReadOnly Property Settings As DocumentSettings

        Public Sub New(path As String)
            Document = P.WordprocessingDocument.Open(path, False)
            Dim settingsPart = Document.MainDocumentPart.DocumentSettingsPart
            Settings = New DocumentSettings(If(settingsPart Is Nothing, Nothing, settingsPart.Settings))
        End Sub

        Public ReadOnly Property Body As W.Body
            Get
                Return Document.MainDocumentPart.Document.Body
            End Get
        End Property

        Public ReadOnly Property StyleDefinitionsPart As P.StyleDefinitionsPart
            Get
                Return Document.MainDocumentPart.StyleDefinitionsPart
            End Get
        End Property

        Public ReadOnly Property Paragraphs As IEnumerable(Of DocumentParagraph)
            Get
                Return GetParagraphs().Select(Function(p) New DocumentParagraph(p))
            End Get
        End Property

        ''' <summary>Every paragraph of the body in document order, those in tables, content controls and text boxes too.</summary>
        Public Function GetParagraphs() As IEnumerable(Of W.Paragraph)
            Return Body.Descendants(Of W.Paragraph)()
        End Function

        ''' <summary>
        ''' The paragraphs whose text contains (partial) or equals the given text. The text is that of
        ''' the runs, with or without their field instructions, and with or without deleted text.
        ''' </summary>
        Public Function GetParagraphs(text As String, partialMatch As Boolean, withoutFieldCode As Boolean, withoutDeletedText As Boolean) As IEnumerable(Of W.Paragraph)
            Return GetParagraphs().Where(
                Function(p)
                    Dim paragraphText = GetParagraphText(p, withoutFieldCode, withoutDeletedText)
                    Return If(partialMatch, paragraphText.Contains(text), paragraphText = text)
                End Function)
        End Function

        ''' <summary>The first paragraph that GetParagraphs finds, or Nothing.</summary>
        Public Function GetParagraph(text As String, partialMatch As Boolean, withoutFieldCode As Boolean, withoutDeletedText As Boolean) As W.Paragraph
            Return GetParagraphs(text, partialMatch, withoutFieldCode, withoutDeletedText).FirstOrDefault()
        End Function

        ''' <summary>The style of the paragraph with that text, or Nothing when there is no such paragraph or it has no style.</summary>
        Public Function GetStyleByText(text As String, partialMatch As Boolean) As W.Style
            Dim paragraph = GetParagraph(text, partialMatch, True, True)
            If paragraph Is Nothing OrElse paragraph.ParagraphProperties Is Nothing OrElse
                paragraph.ParagraphProperties.ParagraphStyleId Is Nothing Then Return Nothing
            Return GetStyles().FirstOrDefault(Function(s) s.StyleId = paragraph.ParagraphProperties.ParagraphStyleId.Val)
        End Function

        ''' <summary>The style of that display name, or Nothing.</summary>
        Public Function GetStyleByName(name As String) As W.Style
            Return GetStyles().FirstOrDefault(Function(s) s.StyleName IsNot Nothing AndAlso s.StyleName.Val = name)
        End Function

        ''' <summary>The style of that id, else of that display name, or Nothing.</summary>
        Public Function GetStyle(style As String) As W.Style
            Return If(GetStyles().FirstOrDefault(Function(s) s.StyleId = style), GetStyleByName(style))
        End Function

        ''' <summary>The tables that are children of the body, in document order.</summary>
        Public Function GetTables() As IEnumerable(Of W.Table)
            Return Body.Elements(Of W.Table)()
        End Function

        ''' <summary>The first drawing whose drawing or picture name is that name, or Nothing.</summary>
        Public Function GetDrawing(name As String) As W.Drawing
            Return Body.Descendants(Of W.Drawing)().FirstOrDefault(
                Function(d) d.Descendants(Of Drawing.Wordprocessing.DocProperties)().Any(Function(n) n.Name = name) OrElse
                    d.Descendants(Of Drawing.Pictures.NonVisualDrawingProperties)().Any(Function(n) n.Name = name))
        End Function

        Private Function GetStyles() As IEnumerable(Of W.Style)
            If StyleDefinitionsPart Is Nothing Then Return Enumerable.Empty(Of W.Style)()
            Return StyleDefinitionsPart.Styles.Elements(Of W.Style)()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Document.Dispose()
        End Sub
    End Class

    ''' <summary>The paragraph's own text: what lies in it but not in a paragraph nested in it.</summary>
    Friend Function GetParagraphText(paragraph As W.Paragraph, withoutFieldCode As Boolean, withoutDeletedText As Boolean) As String
        Return String.Concat(paragraph.Descendants(Of OpenXmlLeafTextElement)().
            Where(Function(t) t.Ancestors(Of W.Paragraph)().First() Is paragraph AndAlso
                (TypeOf t Is W.Text OrElse
                 (TypeOf t Is W.FieldCode AndAlso Not withoutFieldCode) OrElse
                 (TypeOf t Is W.DeletedText AndAlso Not withoutDeletedText))).
            Select(Function(t) t.Text))
    End Function

    ''' <summary>The document's settings; each element is the first of its kind, or Nothing.</summary>
    Public Class DocumentSettings
        Public ReadOnly Property Base As W.Settings

        Public Sub New(base As W.Settings)
            Me.Base = base
        End Sub

        Public ReadOnly Property DocumentProtection As W.DocumentProtection
            Get
                Return GetFirst(Of W.DocumentProtection)()
            End Get
        End Property

        Public ReadOnly Property AutoFormatOverride As W.AutoFormatOverride
            Get
                Return GetFirst(Of W.AutoFormatOverride)()
            End Get
        End Property

        Public ReadOnly Property StyleLockThemesPart As W.StyleLockThemesPart
            Get
                Return GetFirst(Of W.StyleLockThemesPart)()
            End Get
        End Property

        Public ReadOnly Property StyleLockStylesPart As W.StyleLockStylesPart
            Get
                Return GetFirst(Of W.StyleLockStylesPart)()
            End Get
        End Property

        Private Function GetFirst(Of T As OpenXmlElement)() As T
            If Base Is Nothing Then Return Nothing
            Return Base.GetFirstChild(Of T)()
        End Function
    End Class

    Public Class DocumentParagraph
        Public ReadOnly Property Source As W.Paragraph

        Public Sub New(source As W.Paragraph)
            Me.Source = source
        End Sub
    End Class

    ''' <summary>The 0-based position of the first item that is this one, or -1.</summary>
    <Extension()>
    Public Function IndexOf(Of T)(source As IEnumerable(Of T), item As T) As Integer
        Dim index = 0
        For Each element In source
            If Object.Equals(element, item) Then Return index
            index += 1
        Next
        Return -1
    End Function
End Module
