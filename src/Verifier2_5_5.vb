' Passes only when the work body holds no inserted or deleted runs, meaning every tracked
' insertion and deletion was resolved, and when its count of run-property change records equals
' the answer's.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' $2_5_5 変更履歴の記録の承諾(記録をすべて承諾するマクロの記録未対応)
''' </summary>
''' <remarks>
''' </remarks>
Public Class Verifier2_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim workInsertedRuns = WorkDocument.Body.Descendants(Of InsertedRun)
        If workInsertedRuns.Count <> 0 Then Return False
        Dim workDeletedRuns = WorkDocument.Body.Descendants(Of DeletedRun)
        If workDeletedRuns.Count <> 0 Then Return False

        Dim workrpcs = WorkDocument.Body.Descendants(Of RunPropertiesChange)
        Dim ansrpcs = AnswerDocument.Body.Descendants(Of RunPropertiesChange)
        If workrpcs.Count <> ansrpcs.Count Then Return False

        Return True
    End Function

End Class
