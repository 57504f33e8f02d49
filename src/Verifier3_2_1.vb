' Finds the paragraph holding the prompt text アイテムを選択してください。 and requires the first inline content
' control inside it to carry a lock whose value is exactly SdtLocked.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier3_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "アイテムを選択してください。"

    Protected Overrides Function VerifyInner() As Boolean

        Dim wtp = WorkDocument.GetParagraph(TargetText, True, False, True)
        If wtp Is Nothing Then
            Return False
        End If

        Dim wSdtRun = wtp.Descendants(Of SdtRun).FirstOrDefault
        If wSdtRun Is Nothing Then
            Return False
        End If
        Dim wsp = wSdtRun.SdtProperties
        Dim wl = wsp.Elements(Of Lock).FirstOrDefault

        If wl Is Nothing Then
            Return False
        End If

        ' Other lock values such as ContentLocked or SdtContentLocked fail, as does a control with
        ' no lock element.
        If wl.Val.Value <> LockingValues.SdtLocked Then
            Return False
        End If

        Return True

    End Function

End Class
