' Checks that the index built after the heading paragraph found by SakuinText matches the answer
' document's index. VerifyInner finds that heading in both documents and treats the paragraph
' right after it as the start of the index field. It first compares the joined field code text of
' that start paragraph, leaving out PAGEREF codes. GetSakuinParagraphs then collects the entry
' paragraphs that follow, and the two lists are compared by count and then pair by pair. Each pair
' is checked for paragraph-mark formatting, tab stops and text. The first difference returns
' False.
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_3_3
    Inherits AbstractWordprocessingDocumentVerifier


    Private Const SakuinText As String = "索引"

    Protected Overrides Function VerifyInner() As Boolean

        '索引見出しを検索
        Dim workSakuinHeadPar = Me.WorkDocument.GetParagraph(SakuinText, False, False, True)
        Dim answerSakuinHeadPar = Me.AnswerDocument.GetParagraph(SakuinText, False, False, True)

        '索引フィールド段落を抽出
        Dim workStartParagraph = workSakuinHeadPar.NextSibling(Of Paragraph)()

        Dim answerStartParagraph = answerSakuinHeadPar.NextSibling(Of Paragraph)()

        '見出し直後に索引フィールドがあるか？
        If workStartParagraph Is Nothing Then
            ' The heading is the last paragraph, so there is no paragraph that could hold the
            ' field.
            Return False
        End If

        '索引フィールドの構成が同一か？
        Dim workInstrText = GetCombinedInstrText(workStartParagraph)
        Dim answerInstrText = GetCombinedInstrText(answerStartParagraph)

        If workInstrText.Equals(answerInstrText) = False Then
            Return False
        End If

        '見出し構成範囲を取得
        Dim workSakuinParagraphs = GetSakuinParagraphs(workStartParagraph)
        Dim answerSakuinParagraphs = GetSakuinParagraphs(answerStartParagraph)

        '見出し構成があるか？
        If workSakuinParagraphs.Count = 0 Then
            Return False
        End If

        '見出し数が同一か？
        If workSakuinParagraphs.Count <> answerSakuinParagraphs.Count Then
            Return False
        End If

        ' Entries are paired by position, so the same entries in a different order fail even when
        ' each one exists in both lists.
        For i As Integer = 0 To workSakuinParagraphs.Count - 1
            Dim workSakuinParagraph = workSakuinParagraphs.ElementAtOrDefault(i)
            Dim workSakuinPPr = workSakuinParagraph.ParagraphProperties

            ' The formatting checks below look only at the paragraph-mark run properties, taking
            ' the first child of each type on both sides.
            Dim workSakuinMarkRPr = workSakuinPPr.ParagraphMarkRunProperties

            Dim answerSakuinParagraph = answerSakuinParagraphs.ElementAtOrDefault(i)
            Dim answerSakuinPPr = answerSakuinParagraph.ParagraphProperties

            Dim answerSakuinMarkRPr = answerSakuinPPr.ParagraphMarkRunProperties

            '段落記号書式が一致するか
            If IsSameVal_OpenXmlLeafElement(Of Bold)(workSakuinMarkRPr.GetFirstChild(Of Bold)(), answerSakuinMarkRPr.GetFirstChild(Of Bold)()) = False Then
                Return False
            End If

            If IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(workSakuinMarkRPr.GetFirstChild(Of BoldComplexScript)(), answerSakuinMarkRPr.GetFirstChild(Of BoldComplexScript)()) = False Then
                Return False
            End If

            If IsSameVal_OpenXmlLeafElement(Of Caps)(workSakuinMarkRPr.GetFirstChild(Of Caps)(), answerSakuinMarkRPr.GetFirstChild(Of Caps)()) = False Then
                Return False
            End If

            If IsSameVal_OpenXmlLeafElement(Of SmallCaps)(workSakuinMarkRPr.GetFirstChild(Of SmallCaps)(), answerSakuinMarkRPr.GetFirstChild(Of SmallCaps)()) = False Then
                Return False
            End If

            ' Only bold, complex-script bold, caps, small caps and font size are compared; other
            ' mark properties such as italic are not looked at.
            If IsSameVal_OpenXmlLeafElement(Of FontSize)(workSakuinMarkRPr.GetFirstChild(Of FontSize)(), answerSakuinMarkRPr.GetFirstChild(Of FontSize)()) = False Then
                Return False
            End If

            'タブ設定の比較
            If IsSameTabs(workSakuinPPr.Tabs, answerSakuinPPr.Tabs) = False Then
                Return False
            End If

            ' テキスト(ページ番号を除く)
            If String.Equals(GetText(workSakuinParagraph), GetText(answerSakuinParagraph)) = False Then
                Return False
            End If

        Next

        ' Reached only when every entry pair passed all of the checks above.
        Return True
    End Function

    ''' <summary>
    ''' Appends the InnerText of every FieldCode under rootNode in document order. An element with
    ''' no field codes gives an empty string, and two empty strings compare equal in the caller.
    ''' </summary>
    Private Function GetCombinedInstrText(rootNode As OpenXmlElement) As String
        Dim fieldCodes = rootNode.Descendants(Of FieldCode)()
        Dim str As New StringBuilder

        For Each targetFieldCode As FieldCode In fieldCodes
            'Page ref番号を除去
            If targetFieldCode.InnerText.Contains("PAGEREF") = False Then
                str.Append(targetFieldCode.InnerText)
            End If
        Next

        Return str.ToString()
    End Function


    ''' <summary>
    ''' The start paragraph itself is never included. The walk stops before the first paragraph
    ''' that has no Text, or whose first FieldChar is an end marker, or after the last paragraph.
    ''' </summary>
    Private Function GetSakuinParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim paragraphs As New List(Of Paragraph)
        Dim targetParagraph = startParagraph
        targetParagraph = targetParagraph.NextSibling(Of Paragraph)()


        ' For example, with a start paragraph followed by entries A and B and then a paragraph
        ' whose first FieldChar ends the field, the result is [A, B]. An entry whose first
        ' FieldChar is a begin marker is still kept.
        While targetParagraph IsNot Nothing AndAlso Not (targetParagraph.Descendants(Of Text)().FirstOrDefault() Is Nothing OrElse
              (targetParagraph.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso
              targetParagraph.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.[End]))

            paragraphs.Add(targetParagraph)
            targetParagraph = targetParagraph.NextSibling(Of Paragraph)()
        End While
        ' The result is a List, so the caller's Count and ElementAtOrDefault calls do not walk the
        ' siblings again.
        Return paragraphs
    End Function

    ''' <summary>
    ''' Both sides missing Tabs counts as equal, and one side missing counts as different.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
        'どちらもタブ設定なしならTrue
        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If
        If work Is Nothing OrElse answer Is Nothing Then
            Return False
        End If
        ' Only TabStop elements directly under Tabs are compared, by position. Each stop's
        ' alignment value and leader are checked, but its position is not.
        Dim workTabStops = work.Elements(Of TabStop)()
        Dim answerTabStops = answer.Elements(Of TabStop)()

        If workTabStops.Count <> answerTabStops.Count Then
            Return False
        End If

        For tabIdx = 0 To workTabStops.Count - 1
            Dim workTabStop = workTabStops.ElementAtOrDefault(tabIdx)
            Dim answerTabStop = answerTabStops.ElementAtOrDefault(tabIdx)

            If Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopValues))(workTabStop.Val, answerTabStop.Val, Nothing) = False Then
                Return False
            End If

            If Me.IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopLeaderCharValues))(workTabStop.Leader, answerTabStop.Leader, Nothing) = False Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
