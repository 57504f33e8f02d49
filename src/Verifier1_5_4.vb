' Requires the work document to hold exactly three comments, each with the same InnerText as the
' answer document's comment at the same position.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier1_5_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "ドリュールとは何ですか。"

    Protected Overrides Function VerifyInner() As Boolean
        'ワークDOCのコメント数は3である
        'ワークDOCとアドバイスDOCに存在する各コメントについて以下が一致している
        'innerTextの値
        Dim workWC = WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart
        If workWC Is Nothing Then
            Return False
        End If

        Dim workC = workWC.Comments
        ' Count counts the child elements of the comments root, so any number other than three
        ' fails.
        If workC Is Nothing Or workC.Count <> 3 Then
            Return False
        End If
        Dim answerC = AnswerDocument.Document.MainDocumentPart.WordprocessingCommentsPart.Comments
        Dim i As Integer = 0
        ' Comments are paired by index i, so the same texts in another order fail.
        For Each workCe As Comment In workC
            'innerTextの値
            Dim answerCe = CType(answerC.ElementAtOrDefault(i), Comment)
            If Not workCe.InnerText = answerCe.InnerText Then
                Return False
            End If

            i += 1
        Next

        Return True
    End Function
End Class
