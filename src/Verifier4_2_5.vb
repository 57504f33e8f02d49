' Checks the comments of the worked document. There must be exactly two comments. The first
' paragraph of the second comment must contain an annotation reference mark, and that comment's
' whole text must equal AnswerText. No entry in the extended comments part may be marked done.
Imports System.Linq
Imports System.Linq.Expressions
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Compared by Equals with the second comment's entire InnerText, so every character and space
    ''' must match.
    ''' </summary>
    Private Const AnswerText As String = "変更なしになりました"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workComments = Me.WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart

        ' 個数は2であること
        If workComments.Comments.Count() <> 2 Then Return False

        Dim workCommentText = workComments.Comments.ElementAtOrDefault(0).Elements(Of Paragraph)().First()
        Dim workCommentMark = workCommentText.Descendants(Of AnnotationReferenceMark)().FirstOrDefault()
        Dim workCommentMark2 = workCommentMark.Descendants(Of AnnotationReferenceMark)().FirstOrDefault()

        If workCommentMark2 IsNot Nothing Then Return False

        ' Only the first paragraph of the second comment is searched for the annotation reference
        ' mark.
        Dim workCommentText2 = workComments.Comments.ElementAtOrDefault(1).Elements(Of Paragraph)().First()
        Dim workCommentMark3 = workCommentText2.Descendants(Of AnnotationReferenceMark)().FirstOrDefault()

        If workCommentMark3 Is Nothing Then Return False
        If Not workComments.Comments.ElementAtOrDefault(1).InnerText.Equals(AnswerText) Then Return False

        'Office2013拡張部分に核スが
        Dim extendWorkComments = Me.WorkDocument.Document.MainDocumentPart.WordprocessingCommentsExPart.CommentsEx

        ' Any extended comment entry with Done set rejects the document; Done is read through
        ' Value, so each entry is expected to carry that attribute.
        For Each commentEx As DocumentFormat.OpenXml.Office2013.Word.CommentEx In extendWorkComments
            If commentEx.Done.Value Then Return False
        Next commentEx

        Return True
    End Function
End Class
