' Compares the second paragraph containing the target phrase in the work and answer documents,
' then fails if any work run whose first Text is exactly that phrase has a Languages element
' anywhere inside it.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetRunText = "Programme for International Student Assessment"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workparagraphs = WorkDocument.GetParagraphs(TargetRunText, True, False, True)
        Dim answerparagraphs = AnswerDocument.GetParagraphs(TargetRunText, True, False, True)


        ' Index 1 picks the second matching paragraph in each document, so at least two matches
        ' are expected on both sides.
        Dim iworkruns = workparagraphs(1).Descendants(Of Run)()
        Dim ianswerruns = answerparagraphs(1).Descendants(Of Run)

        ' The work paragraph must have as many runs as the answer's before any run is examined.
        If iworkruns.Count <> ianswerruns.Count Then
            Return False
        End If

        For Each run In workparagraphs(1).Descendants(Of Run)()
            Dim text = run.Descendants(Of Text)().FirstOrDefault
            If text IsNot Nothing AndAlso text.InnerText.Equals(TargetRunText) Then
                For Each language In run.Descendants(Of Languages)()
                    If language IsNot Nothing Then
                        Return False
                    End If
                Next
            End If

        Next


        Return True

    End Function
End Class
