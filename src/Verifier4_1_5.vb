Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Passes when the misspelled word no longer appears in any paragraph.
''' </summary>
Public Class Verifier4_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const AnswerText As String = "アイスクリーム"
    Private Const TargetText As String = "アイスクリム"

    Protected Overrides Function VerifyInner() As Boolean
        ' Any paragraph in the work document that still contains the target text fails the check
        ' at once.
        If Me.WorkDocument.GetParagraphs(TargetText, True, False, True).Count() > 0 Then
            Return False
        End If
        ' The work document must hold as many paragraphs with the answer text as the answer
        ' document does, so removing the target text without adding the answer text also fails.
        If Not Me.WorkDocument.GetParagraphs(AnswerText, True, False, True).Count() = Me.AnswerDocument.GetParagraphs(AnswerText, True, False, True).Count() Then
            Return False
        End If

        Return True
    End Function
End Class
