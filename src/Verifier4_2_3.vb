' Passes only when the work document yields a paragraph for each of three search strings that
' combine merge-field instruction text with displayed text. The first string without a paragraph
' fails the check, and the answer document is not consulted.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    '=====================↓↓↓各ドキュメントに対する固有引数↓↓↓========================
    '検索文字列設定
    'テスト文書の検索文字列
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String)(New String() {" MERGEFIELD 棟番号 ウエスト棟 MERGEFIELD 部屋番号 904号室", " MERGEFIELD 姓 山田 MERGEFIELD 名 太郎　様", " MERGEFIELD 年度 第3期理事会開催のお知らせ"})

    Protected Overrides Function VerifyInner() As Boolean

        'テストの中にある目的の文字列の中にあるフィールド(合成文書の差し込みフィールドをすべて取得する
        For Each targetText As String In TargetTexts
            Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(targetText, True, False, True)
            If workParagraph Is Nothing Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
