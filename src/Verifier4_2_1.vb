' For each target text, the run style references in the work paragraph found for it must match the
' answer paragraph's, both in number and, in document order, in style id. The first difference
' fails the check.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String)(New String() {"4月10日", "電話番号00-1234-xxxx"})

    Protected Overrides Function VerifyInner() As Boolean

        For Each targetText As String In TargetTexts
            Dim workRunStyles As IEnumerable(Of RunStyle) = WorkDocument.GetParagraph( _
                targetText, True, False, True).Descendants(Of RunStyle)()

            If workRunStyles Is Nothing Then
                Return False
            End If

            Dim answerRunStyles As IEnumerable(Of RunStyle) = AnswerDocument.GetParagraph( _
                targetText, True, False, True).Descendants(Of RunStyle)()

            If workRunStyles.Count <> answerRunStyles.Count Then
                Return False
            End If

            ' Runs are paired by position, so styles applied to different runs fail even when the
            ' same set of styles is used.
            For index As Integer = 0 To answerRunStyles.Count - 1
                If answerRunStyles IsNot Nothing Then
                    If Not IsSameVal_OpenXmlSimpleType(workRunStyles(index).Val, answerRunStyles(index).Val, Nothing) Then
                        Return False
                    End If
                End If
            Next
        Next

        Return True
    End Function


End Class
