' Checks that the work document's body holds no tracked insertions or deletions and that both
' expected sentences are present as paragraphs. Revisions are checked first, so any leftover
' revision fails before the text is examined.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly AnswerTexts As New List(Of String)({ _
        "さて、本日開催の当社第５０期定時株主総会において、下記のとおり報告ならびに決議されましたのでご通知申し上げます。", _
        "本件は、上記の各内容を報告いたしました。"
    })

    Protected Overrides Function VerifyInner() As Boolean
        '変更履歴が残らないこと
        Dim deleted As IEnumerable(Of DeletedRun) = _
            Me.WorkDocument.Body.Descendants(Of DeletedRun)()
        If deleted.Count() <> 0 Then Return False
        Dim inserted As IEnumerable(Of InsertedRun) = Me.WorkDocument.Body.Descendants(Of InsertedRun)()
        If inserted.Count() <> 0 Then Return False

        '文章が正しいこと
        For Each answerText As String In AnswerTexts
            ' Each answer sentence must be found by GetParagraph; one missing sentence fails the
            ' whole check.
            Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(answerText, False, True, True)
            If workParagraph Is Nothing Then Return False
        Next

        Return True
    End Function

End Class
