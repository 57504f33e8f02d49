' Checks Word's revision display state: the markup filter must be "all", the view must be "final",
' and the registry value RevModeBalloons must be 1. VerifyInner reads the filter state from
' WorkOfficeManager.LastStatus. VerifyRealInner applies the same three checks to the status stored
' for this task's project row in the current real test content.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier1_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    Public Sub New()

    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        If WorkOfficeManager.LastStatus.RevisionsFilterMarkup <> Microsoft.Office.Interop.Word.WdRevisionsMarkup.wdRevisionsMarkupAll Then
            Return False
        End If

        If WorkOfficeManager.LastStatus.RevisionsFilterView <> Microsoft.Office.Interop.Word.WdRevisionsView.wdRevisionsViewFinal Then
            Return False
        End If

        '再既定の校閲モードであることを確認
        Dim oBalloons = WordRegistry(Of Integer).RevModeBalloons.GetRegistoryInfo()
        ' The balloon mode comes from the registry, not the document, so it reflects Word's
        ' settings at the time of the check.
        If oBalloons.Value <> 1 Then
            Return False
        End If

        Return True
    End Function

    Protected Overrides Function VerifyRealInner() As Boolean

        Dim content = TryCast(TestManager.Instance.CurrentTestContent, RealTestContent)
        ' The status is looked up by TaskRow.ProjectRow and cast to Word15Status to reach the
        ' revision filter properties.
        Dim lastStatus = TryCast(content.LastStatuses(TaskRow.ProjectRow), Word16Manager.Word15Status)

        If lastStatus.RevisionsFilterMarkup <> Microsoft.Office.Interop.Word.WdRevisionsMarkup.wdRevisionsMarkupAll Then
            Return False
        End If

        If lastStatus.RevisionsFilterView <> Microsoft.Office.Interop.Word.WdRevisionsView.wdRevisionsViewFinal Then
            Return False
        End If

        '再既定の校閲モードであることを確認
        Dim oBalloons = WordRegistry(Of Integer).RevModeBalloons.GetRegistoryInfo()
        If oBalloons.Value <> 1 Then
            Return False
        End If

        Return True
    End Function
End Class
