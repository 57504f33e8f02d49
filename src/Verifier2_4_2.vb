Imports DocumentFormat.OpenXml.Office2013.Word
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_4_2
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' Every extended comment entry must be marked done; one without the done attribute is not.
    ''' A part with no entries passes; a document without the part fails.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workCommentExPart = Me.WorkDocument.Document.MainDocumentPart.WordprocessingCommentsExPart
        If workCommentExPart Is Nothing Then
            Return False
        End If

        For Each workComment As CommentEx In workCommentExPart.CommentsEx
            If workComment.Done Is Nothing OrElse workComment.Done.Value = False Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
