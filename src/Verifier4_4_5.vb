' Checks the list of figure entries that follows the paragraph holding MokujiText. The run of
' hyperlink paragraphs after that paragraph is collected in both documents, the two counts must
' match, and each pair must agree on paragraph-mark bold, caps, small caps and size and on tab
' stops. In Home mode each entry's text must equal the answer's; otherwise the first four entries
' must contain the figure captions in a fixed order. GetMokujiParagraphs supplies both lists and
' IsSameTabs compares tab stops.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_4_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MokujiText As String = "画像の一覧"

    Protected Overrides Function VerifyInner() As Boolean
        ' The list starts at the paragraph after the heading; NextSibling(Of Paragraph) skips
        ' siblings that are not paragraphs, such as tables.
        Dim workMokujiStartParagraph As Paragraph = Me.WorkDocument.GetParagraph(MokujiText, False, False, True). _
            NextSibling(Of Paragraph)()
        Dim answerMokujiStartParagraph As Paragraph = Me.AnswerDocument.GetParagraph(MokujiText, False, False, True). _
            NextSibling(Of Paragraph)()

        If workMokujiStartParagraph Is Nothing Then Return False

        Dim workMokujiParagraphs As IEnumerable(Of Paragraph) = _
            Me.GetMokujiParagraphs(workMokujiStartParagraph)
        Dim answerMokujiParagraphs As IEnumerable(Of Paragraph) = _
            Me.GetMokujiParagraphs(answerMokujiStartParagraph)
        ' Equal counts ensure that ElementAtOrDefault(i) below finds an answer paragraph for every
        ' index of the work list.
        If Not workMokujiParagraphs.Count() = answerMokujiParagraphs.Count() Then Return False

        ' Pairs are matched by position: entry i of the work list is compared with entry i of the
        ' answer list.
        For i As Integer = 0 To workMokujiParagraphs.Count() - 1
            Dim workMokujiParagraph As Paragraph = workMokujiParagraphs.ElementAtOrDefault(i)
            Dim workMokujiParagraphProperties As ParagraphProperties = workMokujiParagraph.ParagraphProperties
            ' Formatting is read from the paragraph mark (rPr inside pPr), not from the entry's
            ' runs.
            Dim workMokujiParagraphMarkRunProperties As ParagraphMarkRunProperties = workMokujiParagraphProperties.ParagraphMarkRunProperties

            Dim answerMokujiParagraph As Paragraph = answerMokujiParagraphs.ElementAtOrDefault(i)
            Dim answerMokujiParagraphProperties As ParagraphProperties = answerMokujiParagraph.ParagraphProperties
            Dim answerMokujiParagraphMarkRunProperties As ParagraphMarkRunProperties = answerMokujiParagraphProperties.ParagraphMarkRunProperties

            '太字
            If Not Me.IsSameVal_OpenXmlLeafElement(workMokujiParagraphMarkRunProperties.GetFirstChild(Of Bold)(), answerMokujiParagraphMarkRunProperties.GetFirstChild(Of Bold)()) Then Return False
            '太字 (コンプレックス スクリプト用)
            If Not Me.IsSameVal_OpenXmlLeafElement(workMokujiParagraphMarkRunProperties.GetFirstChild(Of BoldComplexScript)(), answerMokujiParagraphMarkRunProperties.GetFirstChild(Of BoldComplexScript)()) Then Return False
            '英大文字
            If Not Me.IsSameVal_OpenXmlLeafElement(workMokujiParagraphMarkRunProperties.GetFirstChild(Of Caps)(), answerMokujiParagraphMarkRunProperties.GetFirstChild(Of Caps)()) Then Return False
            '小型英大文字
            If Not Me.IsSameVal_OpenXmlLeafElement(workMokujiParagraphMarkRunProperties.GetFirstChild(Of SmallCaps)(), answerMokujiParagraphMarkRunProperties.GetFirstChild(Of SmallCaps)()) Then Return False
            'フォントサイズ
            If Not Me.IsSameVal_OpenXmlLeafElement(workMokujiParagraphMarkRunProperties.GetFirstChild(Of FontSize)(), answerMokujiParagraphMarkRunProperties.GetFirstChild(Of FontSize)()) Then Return False

            'タブの種類とリーダー
            If Not Me.IsSameTabs(workMokujiParagraphProperties.Tabs, answerMokujiParagraphProperties.Tabs) Then Return False

            ' Each entry's text comes from its first direct Hyperlink child through GetText.
            Dim workMokujiHyperlink As String = Me.GetText(workMokujiParagraph.GetFirstChild(Of Hyperlink)())
            Dim answerMokujiHyperlink As String = Me.GetText(answerMokujiParagraph.GetFirstChild(Of Hyperlink)())
            ' The test mode selects the rule: Home mode needs an exact text match with the answer,
            ' while any other mode checks only the order of captions.
            If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Home Then
                If Not workMokujiHyperlink.Equals(answerMokujiHyperlink) Then Return False
            Else
                '図の順番が正しいこと
                Select Case i
                    ' Indexes 0 to 3 must contain captions 1 to 4 in that order, so if the second
                    ' and third figures are swapped, index 1 fails; entries past index 3 get only
                    ' the formatting checks.
                    Case 0
                        If Not workMokujiHyperlink.Contains("図 1：お茶の木") Then Return False
                    Case 1
                        If Not workMokujiHyperlink.Contains("図 2：お茶農家の年間の作業") Then Return False
                    Case 2
                        If Not workMokujiHyperlink.Contains("図 3：生成後のお茶の木") Then Return False
                    Case 3
                        If Not workMokujiHyperlink.Contains("図 4：お茶の入れ方") Then Return False
                End Select
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 目次の段落を返します。
    ''' </summary>
    ''' <param name="startParagraph">開始段落</param>
    ''' <returns>目次の段落コレクション</returns>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        ' With three linked entries followed by a plain body paragraph, the list holds just those
        ' three.
        Dim mokujiParagraphs As New List(Of Paragraph)()

        Dim currentParagraph As Paragraph = startParagraph
        ' Collection stops at the first paragraph with no direct Hyperlink child, or after the
        ' last paragraph, so a start paragraph without one gives an empty list.
        While currentParagraph IsNot Nothing AndAlso currentParagraph.GetFirstChild(Of Hyperlink)() IsNot Nothing
            mokujiParagraphs.Add(currentParagraph)
            currentParagraph = currentParagraph.NextSibling(Of Paragraph)()
        End While

        Return mokujiParagraphs
    End Function

    ''' <summary>
    ''' Both sides absent counts as equal, and only one side having tabs fails. Otherwise the tab
    ''' stops must match in count, then pairwise in order on alignment and leader. For example, a
    ''' right tab with a dot leader against a right tab with a hyphen leader fails at the leader
    ''' comparison.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
        If work Is Nothing AndAlso answer Is Nothing Then Return True
        If work Is Nothing OrElse answer Is Nothing Then Return False

        Dim workTabStops As IEnumerable(Of TabStop) = work.Elements(Of TabStop)()
        Dim answerTabStops As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)()

        If Not workTabStops.Count() = answerTabStops.Count() Then Return False

        For i As Integer = 0 To workTabStops.Count() - 1
            Dim workTabStop As TabStop = workTabStops.ElementAtOrDefault(i)
            Dim answerTabStop As TabStop = answerTabStops.ElementAtOrDefault(i)

            'タブの種類
            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Val, answerTabStop.Val) Then Return False
            'リーダー
            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Leader, answerTabStop.Leader) Then Return False
        Next

        Return True
    End Function
End Class
