' Checks that the word terra-cotta in the work document has its proofing language set to it-IT,
' the Italian (Italy) tag.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 問題3.5.1の検証
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_5_1
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' 校閲言語を変更する対象の単語
    ''' </summary>
    ''' <remarks></remarks>
    Const TargetRunText As String = "terra-cotta"

    ''' <summary>
    ''' 検証の実施
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim targetParagraphs As IEnumerable(Of Paragraph) = WorkDocument.GetParagraphs(TargetRunText, True, False, True)
        If Not targetParagraphs.Any() Then Return False

        ' Only the first matching paragraph is examined, and the run's first Text child must equal
        ' the whole word, so a run holding more text fails.
        Dim dstRuns As IEnumerable(Of Run) = targetParagraphs(0).Descendants(Of Run)()
        Dim dstRun As Run = dstRuns.Where(Function(r) r.Elements(Of Text)().FirstOrDefault() IsNot Nothing AndAlso _
                                                          TargetRunText.Equals(r.Elements(Of Text)().FirstOrDefault().Text)).FirstOrDefault()


        If dstRun Is Nothing Then Return False

        Dim lang As Languages = dstRun.Descendants(Of Languages)().FirstOrDefault()

        If lang Is Nothing Then Return False

        ' The first Languages element found in the run is used, and a missing Val fails.
        If lang.Val Is Nothing OrElse Not lang.Val.Value.Equals("it-IT") Then Return False

        Return True
    End Function

End Class
