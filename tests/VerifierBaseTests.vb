Imports DocumentFormat.OpenXml
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class VerifierBaseTests
    ''' <summary>A verifier whose check is the test's, to reach the shared comparisons through the public entry.</summary>
    Private Class Probe
        Inherits AbstractWordprocessingDocumentVerifier
        ''' <summary>
        ''' Shared so the Probe that Verify builds can reach the check; Run sets it before each
        ''' call, which holds only because test parallelization is disabled.
        ''' </summary>
        Public Shared Check As Func(Of Probe, Boolean)

        Protected Overrides Function VerifyInner() As Boolean
            Return Check(Me)
        End Function

        ''' <summary>
        ''' Leaf and Simple expose the protected comparisons so a check can call them.
        ''' </summary>
        Public Function Leaf(work As OpenXmlLeafElement, answer As OpenXmlLeafElement) As Boolean
            Return IsSameVal_OpenXmlLeafElement(work, answer)
        End Function

        Public Function Simple(work As StringValue, answer As StringValue, Optional defaultValue As StringValue = Nothing) As Boolean
            Return IsSameVal_OpenXmlSimpleType(work, answer, defaultValue)
        End Function
    End Class

    ''' <summary>
    ''' Verifies a one-paragraph document against itself in practice mode, so the result is what the
    ''' check returns.
    ''' </summary>
    Private Shared Function Run(check As Func(Of Probe, Boolean)) As Boolean
        Probe.Check = check
        Return Verify(Of Probe)(Docx("<w:p/>"))
    End Function

    <Fact>
    Public Sub ComparisonsPassWhenBothLackTheElementAndFailWhenOneDoes()
        Assert.True(Run(Function(p) p.Leaf(Nothing, Nothing) AndAlso p.Simple(Nothing, Nothing)))
        Assert.False(Run(Function(p) p.Leaf(New W.Bold(), Nothing)))
        Assert.False(Run(Function(p) p.Leaf(Nothing, New W.Bold())))
        Assert.False(Run(Function(p) p.Simple("a", Nothing)))
        Assert.False(Run(Function(p) p.Simple(Nothing, "a")))
        Assert.True(Run(Function(p) p.Simple(Nothing, "a", "a")))
    End Sub

    <Fact>
    Public Sub ComparisonsOfPresentElementsCompareEveryAttribute()
        Assert.True(Run(Function(p) p.Leaf(New W.Color() With {.Val = "FF0000", .ThemeColor = W.ThemeColorValues.Accent1},
                                           New W.Color() With {.ThemeColor = W.ThemeColorValues.Accent1, .Val = "FF0000"})))
        Assert.False(Run(Function(p) p.Leaf(New W.Color() With {.Val = "FF0000"}, New W.Color() With {.Val = "FF0000", .ThemeTint = "99"})))
        Assert.False(Run(Function(p) p.Leaf(New W.Indentation() With {.Left = "10"}, New W.Indentation() With {.Left = "20"})))
        Assert.False(Run(Function(p) p.Simple("a", "b")))
    End Sub

    <Fact>
    Public Sub CheckThatThrowsCountsAsNotPassed()
        ' The check throws NullReferenceException; the entry catches it and reports not passed
        ' instead of letting it out.
        Assert.False(Run(Function(p) CType(Nothing, W.Paragraph).InnerText = ""))
    End Sub

    <Fact>
    Public Sub ParagraphsAreFoundByWholeOrPartialTextWithOrWithoutFieldCode()
        ' The first paragraph holds a TITLE field and a deleted run; the second sits in a table
        ' cell.
        Dim file = Docx("<w:p><w:r><w:t>テーマ：</w:t></w:r><w:r><w:fldChar w:fldCharType=""begin""/></w:r>" &
            "<w:r><w:instrText xml:space=""preserve""> TITLE </w:instrText></w:r><w:r><w:fldChar w:fldCharType=""separate""/></w:r>" &
            "<w:r><w:t>変遷</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r><w:del><w:r><w:delText>旧</w:delText></w:r></w:del></w:p>" &
            "<w:tbl><w:tr><w:tc><w:p><w:r><w:t>表の変遷</w:t></w:r></w:p></w:tc></w:tr></w:tbl>")
        Using document As New WordprocessingDocument(file)
            Dim first = document.GetParagraphs().First()
            ' With the third argument True the field instruction is left out, so only the result
            ' text counts; with False the instruction text " TITLE " is part of the paragraph's
            ' text.
            Assert.Same(first, document.GetParagraph("テーマ：変遷", False, True, True))
            Assert.Same(first, document.GetParagraph("テーマ： TITLE 変遷", False, False, True))
            ' With the second argument False a prefix alone does not match; True finds both
            ' paragraphs, and deleted text is never matched.
            Assert.Null(document.GetParagraph("テーマ：", False, True, True))
            Assert.Equal(2, document.GetParagraphs("変遷", True, True, True).Count())
            Assert.Empty(document.GetParagraphs("旧", True, True, True))
            ' GetParagraphs includes table cell paragraphs in document order, so the cell
            ' paragraph is at index 1.
            Assert.Equal(1, document.GetParagraphs().IndexOf(document.GetParagraph("表の変遷", False, True, True)))
            Assert.Equal(-1, document.GetParagraphs().IndexOf(Nothing))
        End Using
    End Sub
End Class
