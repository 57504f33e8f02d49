' Checks that the work document holds exactly one comment whose first paragraph reads the same as
' the answer's. It also checks that the comment is anchored at the same positions inside the
' paragraph that follows the 以上 paragraph. Finally, the tenth run of that paragraph must carry a
' fixed closing text. The work and answer documents are read in parallel, and each check returns
' False at the first difference.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_2
   Inherits AbstractWordprocessingDocumentVerifier

   '以上 の後のコメント
   Private Const TargetBeforeText As String = "以上"
   Private Const TargetRunText As String = "新年１月９日 "

   Protected Overrides Function VerifyInner() As Boolean

      ' コメントパートにコメントが挿入されているか。
      Dim WorkWordprocessingCommentsPart As WordprocessingCommentsPart = WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart

      ' コメントパートにコメントが挿入されているか。
      If WorkWordprocessingCommentsPart Is Nothing OrElse WorkWordprocessingCommentsPart.Comments.Count <> 1 Then
         Return False
      End If
      ' Only the comment's first paragraph is compared; any later paragraphs are ignored.
      Dim WorkFirstParagraph As Paragraph = WorkWordprocessingCommentsPart.Comments.FirstOrDefault().Elements(Of Paragraph)().First()


      ' コメントの文字列が「プレゼン資料完成後、新年１月９日 までに出欠をお知らせください。」であるか。
      Dim AnswerWordprocessingCommentsPart As WordprocessingCommentsPart = AnswerDocument.Document.MainDocumentPart.WordprocessingCommentsPart
      Dim AnswerFirstParagraph As Paragraph = AnswerWordprocessingCommentsPart.Comments.FirstOrDefault().Elements(Of Paragraph)().First()
      ' InnerText joins the text of every run in the paragraph, so split runs still compare equal,
      ' but the comparison is ordinal and exact.
      If String.Equals(WorkFirstParagraph.InnerText, AnswerFirstParagraph.InnerText) = False Then
         Return False
      End If

      ' コメントは範囲選択にコメントが添付されているか。
      Dim WorkComment As Comment = WorkWordprocessingCommentsPart.Comments.Descendants(Of Comment).FirstOrDefault()
      Dim AnswerComment As Comment = AnswerWordprocessingCommentsPart.Comments.Descendants(Of Comment).FirstOrDefault()

      ' NextSibling is the element right after the anchor paragraph. The CType requires that
      ' element to be a Paragraph.
      Dim WorkPara As Paragraph = CType(WorkDocument.GetParagraph(TargetBeforeText, True, True, True).NextSibling(), Paragraph)
      Dim AnswerPara As Paragraph = CType(AnswerDocument.GetParagraph(TargetBeforeText, True, True, True).NextSibling(), Paragraph)
      Dim WorkCommentRangeStart As CommentRangeStart = WorkPara.Descendants(Of CommentRangeStart).FirstOrDefault()
      Dim WorkCommentRangeEnd As CommentRangeEnd = WorkPara.Descendants(Of CommentRangeEnd).FirstOrDefault()
      Dim AnswerCommentRangeStart As CommentRangeStart = AnswerPara.Descendants(Of CommentRangeStart).FirstOrDefault()
      Dim AnswerCommentRangeEnd As CommentRangeEnd = AnswerPara.Descendants(Of CommentRangeEnd).FirstOrDefault()
      ' IndexOf gives each marker's position among the paragraph's direct children. For example,
      ' start at 2 and end at 5 in both documents means the comment range covers the same child
      ' elements.
      Dim workStartIndex As Integer = WorkPara.IndexOf(WorkCommentRangeStart)
      Dim workEndIndex As Integer = WorkPara.IndexOf(WorkCommentRangeEnd)
      Dim answerStartIndex As Integer = AnswerPara.IndexOf(AnswerCommentRangeStart)
      Dim answerEndIndex As Integer = AnswerPara.IndexOf(AnswerCommentRangeEnd)

      If workStartIndex.Equals(answerStartIndex) = False Then

         Return False
      End If

      If workEndIndex.Equals(answerEndIndex) = False Then

         Return False
      End If
      ' １行程度の範囲を選択しているか。
      Dim workRuns As IEnumerable(Of Run) = WorkPara.Descendants(Of Run)()
      Dim answerRuns As IEnumerable(Of Run) = AnswerPara.Descendants(Of Run)()

      ' ElementAtOrDefault(9) is the tenth run, counting from zero. With fewer than ten runs, ?.
      ' yields Nothing and the comparison fails.
      If String.Equals(workRuns.ElementAtOrDefault(9)?.InnerText, "までに出欠をお知らせください。") = False Then
         Return False
      End If

      Return True
   End Function

End Class
