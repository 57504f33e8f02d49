' Finds the paragraph containing TargetText in both documents and requires the work paragraph to
' hold a simple field. That field's displayed text and instruction must equal those of the first
' simple field in the answer paragraph.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier1_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText = "文：Hanako tanaka"
    Public Sub New()

    End Sub
    Protected Overrides Function VerifyInner() As Boolean


        Dim wPg = WorkDocument.GetParagraph(TargetText, True, False, True)
        If wPg Is Nothing Then
            Return False
        End If

        Dim aPg = AnswerDocument.GetParagraph(TargetText, True, False, True)
        Dim wFldSim = wPg.Descendants(Of SimpleField).FirstOrDefault()
        If wFldSim Is Nothing Then
            Return False
        End If

        ' The answer paragraph and its field are used without null checks, so the answer document
        ' must contain both.
        Dim aFldSim = aPg.Descendants(Of SimpleField).FirstOrDefault()
        If Not wFldSim.InnerText.Equals(aFldSim.InnerText) Then
            Return False
        End If

        ' The instruction is compared as plain text, so differences in spacing or switch order
        ' cause a mismatch.
        If Not wFldSim.Instruction.InnerText.Equals(aFldSim.Instruction.InnerText) Then
            Return False
        End If

        Return True

    End Function

End Class
