' Checks the title paragraph's page-break settings. Its properties must include pageBreakBefore
' and its content a rendered page break. It must not carry keepNext, keepLines, widowControl or
' suppressAutoHyphens, and the checks stop at the first failure.
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "配当金のお支払いについてのお知らせ"

    Protected Overrides Function VerifyInner() As Boolean
        Dim work As Paragraph = Me.WorkDocument.GetParagraph(TargetText, False, True, True)

        'タイトル段落の段落で改ページを開始する
        '制御文字で改ページするのはＮＧ
        If work.ParagraphProperties.PageBreakBefore Is Nothing Then Return False

        ' Word writes lastRenderedPageBreak where it last laid out a page break, so its presence
        ' shows the paragraph started a page when saved.
        Dim lastRenderedPageBreak As LastRenderedPageBreak = work.Descendants(Of LastRenderedPageBreak)().FirstOrDefault()
        If lastRenderedPageBreak Is Nothing Then Return False

        '「次の段落と分離しない」のチェックを外す
        Dim keepNext As KeepNext = work.ParagraphProperties.Descendants(Of KeepNext)().FirstOrDefault()
        If keepNext IsNot Nothing Then Return False

        '「段落を分離しない」のチェックを外す
        Dim keepLines As KeepLines = work.ParagraphProperties.Descendants(Of KeepLines)().FirstOrDefault()
        If keepLines IsNot Nothing Then Return False

        '「最初の１行を残す／最後の１行を残す」
        Dim widowControl As WidowControl = work.ParagraphProperties.Descendants(Of WidowControl)().FirstOrDefault()
        ' Any widowControl element fails, whatever its val attribute.
        If widowControl IsNot Nothing Then Return False

        '「ハイフネーションを自動的に行う」
        Dim suppressAutoHyphens As SuppressAutoHyphens = work.ParagraphProperties.Descendants(Of SuppressAutoHyphens)().FirstOrDefault()
        If suppressAutoHyphens IsNot Nothing Then Return False

        Return True
    End Function

End Class
