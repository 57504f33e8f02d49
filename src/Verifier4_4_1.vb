' Checks the color and bold formatting of three target texts in the work document. For each text,
' every direct run of the matching paragraph whose text equals the whole target must have color
' 83992A and bold set.
Imports System.Collections.Generic
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String)(New String() {"日本茶についてあれこれ", "お茶を栽培するには、年間を通して作業が必要です。", "画像の一覧"})

    Protected Overrides Function VerifyInner() As Boolean
        For Each targetText As String In TargetTexts
            For Each workRun As Run In Me.WorkDocument.GetParagraph(targetText, False, True, True).Elements(Of Run)
                ' Runs whose text is only part of the target are skipped, so a paragraph whose
                ' text is split over several runs is never checked.
                If workRun.InnerText.Equals(targetText) Then
                    Dim workRunProperties As RunProperties = workRun.RunProperties
                    '色
                    If "83992A".Equals(workRunProperties.Color.Val.Value) <> True Then Return False
                    '太字
                    If workRunProperties.Bold Is Nothing Then Return False
                End If
            Next workRun
        Next targetText
        Return True
    End Function
End Class
