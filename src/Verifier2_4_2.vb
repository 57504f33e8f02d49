Imports DocumentFormat.OpenXml.Office2013.Word
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_4_2
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' Every extended comment entry must be marked done. A part with no entries passes.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        Dim workCommentEx = Me.WorkDocument.Document.MainDocumentPart.WordprocessingCommentsExPart.CommentsEx

        For Each workComment As CommentEx In workCommentEx
            If workComment.Done.Value = False Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
