' Checks a set of Word tasks by inspecting the learner's work document and, where needed, a
' reference answer document and Word registry values. Each verifier overrides VerifyInner and
' returns False at the first failed condition, so True means every check passed. The
' table-of-figures verifier picks one of two paths depending on the current test mode: it either
' compares field-code entry paragraphs against the answer, or checks hyperlink entry paragraphs
' against fixed formatting. Several verifiers also read the TrackRevisions element from the
' document settings, whose required presence or absence differs between them.
Imports DocumentFormat.OpenXml.Packaging
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml

''' <summary>
''' 「表の一覧」の次の行に図表目次が挿入されている
''' </summary>
''' <remarks></remarks>
Public Class Verifier5_3_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Text of the heading paragraph to search for; the table-of-figures entries are expected to
    ''' begin on the paragraph after it.
    ''' </summary>
    Const MokujiText As String = "表の一覧"

    ''' <summary>
    ''' Finds the first entry paragraph in both documents, validates the entries according to the
    ''' test mode, then applies the TrackRevisions rule to the work document's settings.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim verifyResult As Boolean = False
        ' NextSibling(Of Paragraph) returns the next sibling that is a paragraph, so any
        ' non-paragraph element between the heading and the entries is stepped over.
        Dim workMokujiStartParagraph As Paragraph = WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)  ' 「表の一覧」の次の行が目次部分
        Dim answerMokujiStartParagraph As Paragraph = AnswerDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)
        '_結果ファイルの目次
        If workMokujiStartParagraph Is Nothing Then Return False
        '目次が入っているもの
        '_目次_DoNotTrack対象
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.DoNotTrack Then
            ' Only this path uses the answer document's entries; the work entries must match them
            ' one to one.
            If IsSame_DoNotTrackFormatting(workMokujiStartParagraph, answerMokujiStartParagraph) = False Then Return False
        Else
            ' Outside DoNotTrack mode the work entries are judged against hard-coded expectations,
            ' without the answer document.
            If IsSame_normal(workMokujiStartParagraph) = False Then Return False
        End If

        Dim settings As Settings = WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
        ' A settings part with no Settings element counts as a failure.
        If settings Is Nothing Then Return False

        Dim trackRevisions As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault

        ' In DoNotTrack mode revision tracking must still be switched on in the work document; in
        ' any other mode this element is not examined here.
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.DoNotTrack AndAlso trackRevisions Is Nothing Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Pairs work and answer entries by position and compares paragraph-mark formatting, tab stops
    ''' and, for the first two entries, the entry text.
    ''' </summary>
    Private Function IsSame_DoNotTrackFormatting(workMokujiStartParagraph As Paragraph, answerMokujiStartParagraph As Paragraph) As Boolean
        Dim workMokujiParagraphs As IEnumerable(Of Paragraph) = GetMokujiParagraphs_DoNotTrack(workMokujiStartParagraph)
        Dim answerMokujiParagraphs As IEnumerable(Of Paragraph) = GetMokujiParagraphs_DoNotTrack(answerMokujiStartParagraph)
        ' Counts must agree before the loop so that index i refers to matching entries, for
        ' example 3 work entries against 2 answer entries fails here.
        If Not (workMokujiParagraphs.Count = answerMokujiParagraphs.Count) Then Return False

        For i As Integer = 0 To workMokujiParagraphs.Count - 1
            Dim workParagraph As Paragraph = workMokujiParagraphs(i)
            Dim workParagraphProperties As ParagraphProperties = workParagraph.ParagraphProperties
            ' The null-conditional operators mean a paragraph without properties passes Nothing
            ' for each formatting element, and the comparison helper then receives Nothing for
            ' that side.
            Dim workParagraphMarkRunProperties As ParagraphMarkRunProperties = workParagraphProperties?.ParagraphMarkRunProperties

            Dim answerParagraph As Paragraph = answerMokujiParagraphs(i)
            Dim answerParagraphProperties As ParagraphProperties = answerParagraph.ParagraphProperties
            Dim answerParagraphMarkRunProperties As ParagraphMarkRunProperties = answerParagraphProperties?.ParagraphMarkRunProperties

            '太字
            If Not IsSameVal_OpenXmlLeafElement(Of Bold)(workParagraphMarkRunProperties?.GetFirstChild(Of Bold), answerParagraphMarkRunProperties?.GetFirstChild(Of Bold)) Then Return False
            'すべて太字
            If Not IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(workParagraphMarkRunProperties?.GetFirstChild(Of BoldComplexScript), answerParagraphMarkRunProperties?.GetFirstChild(Of BoldComplexScript)) Then Return False
            '大文字
            If Not IsSameVal_OpenXmlLeafElement(Of Caps)(workParagraphMarkRunProperties?.GetFirstChild(Of Caps), answerParagraphMarkRunProperties?.GetFirstChild(Of Caps)) Then Return False
            '小文字
            If Not IsSameVal_OpenXmlLeafElement(Of SmallCaps)(workParagraphMarkRunProperties?.GetFirstChild(Of SmallCaps), answerParagraphMarkRunProperties?.GetFirstChild(Of SmallCaps)) Then Return False
            'サイズ
            If Not IsSameVal_OpenXmlLeafElement(Of FontSize)(workParagraphMarkRunProperties?.GetFirstChild(Of FontSize), answerParagraphMarkRunProperties?.GetFirstChild(Of FontSize)) Then Return False

            ' Tab stops are compared on count, alignment and leader character, which is where the
            ' dot leaders of a table of figures live.
            If Not IsSameTabs(workParagraphProperties?.Tabs, answerParagraphProperties?.Tabs) Then Return False

            Dim workString As String = workParagraph.InnerText
            Dim answerString As String = answerParagraph.InnerText
            ' Only entries 0 and 1 have their text fixed; any later entries are checked for
            ' formatting alone.
            Select Case i
                Case 0
                    ' InnerText joins run text with field instruction text, so the caption must be
                    ' followed directly by a PAGEREF field that points at a _Toc bookmark; IsMatch
                    ' searches anywhere in the string, so text before the caption is allowed.
                    If Regex.IsMatch(workString, "表 1海外のおもな株式市場 PAGEREF _Toc") = False Then Return False
                Case 1
                    If Regex.IsMatch(workString, "表 2国内株の取引手数料の例 PAGEREF _Toc") = False Then Return False
            End Select

        Next

        Return True
    End Function

    ''' <summary>
    ''' Requires exactly two hyperlink entries, each with bold and complex-script bold, no caps or
    ''' small caps, and a size of 21 on its paragraph mark.
    ''' </summary>
    Private Function IsSame_normal(workMokujiStartParagraph As Paragraph) As Boolean
        Dim workMokujiParagraphs As IEnumerable(Of Paragraph) = GetMokujiParagraphs_normal(workMokujiStartParagraph)
        ' An empty result, such as when the start paragraph has no hyperlink, fails here as well
        ' as a list of three entries.
        If Not (workMokujiParagraphs.Count = 2) Then Return False

        For i As Integer = 0 To workMokujiParagraphs.Count - 1
            Dim workParagraph As Paragraph = workMokujiParagraphs(i)
            Dim workParagraphProperties As ParagraphProperties = workParagraph.ParagraphProperties
            Dim workParagraphMarkRunProperties As ParagraphMarkRunProperties = workParagraphProperties?.ParagraphMarkRunProperties
            ' Bold is mandatory below, so a paragraph with no mark run properties cannot pass and
            ' is rejected early.
            If workParagraphMarkRunProperties Is Nothing Then Return False

            ' Descendants searches at any depth, and only the first element of each kind is
            ' considered.
            Dim BoldRPr As Bold = workParagraphMarkRunProperties.Descendants(Of Bold).FirstOrDefault
            Dim BoldComplexScriptRPr As BoldComplexScript = workParagraphMarkRunProperties.Descendants(Of BoldComplexScript).FirstOrDefault
            Dim CapsRPr As Caps = workParagraphMarkRunProperties.Descendants(Of Caps).FirstOrDefault
            Dim smallCapsRPr As SmallCaps = workParagraphMarkRunProperties.Descendants(Of SmallCaps).FirstOrDefault
            Dim fontsizeRPr As FontSize = workParagraphMarkRunProperties.Descendants(Of FontSize).FirstOrDefault

            '太字
            If BoldRPr Is Nothing Then Return False
            'すべて太字
            If BoldComplexScriptRPr Is Nothing Then Return False
            '大文字
            If CapsRPr IsNot Nothing Then Return False
            '小文字
            If smallCapsRPr IsNot Nothing Then Return False
            'フォントサイズ「10.5pt」
            If fontsizeRPr Is Nothing OrElse Not "21".Equals(fontsizeRPr.Val.Value) Then Return False

            If Not IsSameTabs(workParagraphProperties.Tabs, workParagraphProperties.Tabs) Then Return False

            Dim workString As String = workParagraph.InnerText
            Select Case i
                Case 0
                    If Regex.IsMatch(workString, "表 1海外のおもな株式市場 PAGEREF _Toc") = False Then Return False
                Case 1
                    If Regex.IsMatch(workString, "表 2国内株の取引手数料の例 PAGEREF _Toc") = False Then Return False
            End Select

        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects consecutive paragraphs from the start as long as each has a Hyperlink child,
    ''' stopping at the first one without.
    ''' </summary>
    Private Function GetMokujiParagraphs_normal(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim results As New List(Of Paragraph)

        Dim currentParagraph As Paragraph = startParagraph
        While currentParagraph IsNot Nothing AndAlso currentParagraph.GetFirstChild(Of Hyperlink) IsNot Nothing
            results.Add(currentParagraph)
            currentParagraph = currentParagraph.NextSibling(Of Paragraph)
        End While

        Return results
    End Function
    ''' <summary>
    ''' Same walk as the normal variant, but an entry is recognised by the HYPERLINK field
    ''' instruction appearing in its text rather than by a Hyperlink element. If neither document
    ''' has such a paragraph, both lists are empty and the count check passes.
    ''' </summary>
    Private Function GetMokujiParagraphs_DoNotTrack(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim results As New List(Of Paragraph)

        Dim currentParagraph As Paragraph = startParagraph
        While currentParagraph IsNot Nothing AndAlso currentParagraph.InnerText.Contains("HYPERLINK \l ")
            results.Add(currentParagraph)
            currentParagraph = currentParagraph.NextSibling(Of Paragraph)
        End While

        Return results
    End Function

    ''' <summary>
    ''' Two missing tab collections are treated as equal, and exactly one missing as different;
    ''' otherwise tab stops are compared pairwise in document order.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
        If work Is Nothing AndAlso answer Is Nothing Then Return True
        If work Is Nothing OrElse answer Is Nothing Then Return False

        Dim workTabStops = work.Elements(Of TabStop)
        Dim answerTabStops = answer.Elements(Of TabStop)
        If Not (workTabStops.Count = answerTabStops.Count) Then Return False
        For i As Integer = 0 To workTabStops.Count - 1
            Dim workTabStop As TabStop = workTabStops(i)
            Dim answerTabStop As TabStop = answerTabStops(i)

            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopValues))(workTabStop.Val, answerTabStop.Val, Nothing) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopLeaderCharValues))(workTabStop.Leader, answerTabStop.Leader, Nothing) Then Return False
        Next

        Return True
    End Function
End Class

''' <summary>
''' トラスト センターのマクロの設定(VBAWarnings)が 1 になっている
''' </summary>
''' <remarks></remarks>
Public Class Verifier5_3_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The registry value for macro warnings must equal 1, and the same TrackRevisions rule as the
    ''' table-of-figures task applies.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim vbaInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo
        If Not vbaInfo.Value = 1 Then Return False

        Dim settings As Settings = WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
        If settings Is Nothing Then Return False

        Dim trackRevisions As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault

        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.DoNotTrack AndAlso trackRevisions Is Nothing Then Return False

        Return True
    End Function

End Class

''' <summary>
''' 変更履歴がすべて処理され、変更履歴の記録が無効になっている
''' </summary>
''' <remarks></remarks>
Public Class Verifier5_3_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Any leftover revision markup of the five kinds checked fails the task: inserted runs,
    ''' insertion marks, deleted runs, deleted text and run formatting changes. Only the main
    ''' document part is searched.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim pInsertedRun As IEnumerable(Of InsertedRun) = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of InsertedRun)()
        If pInsertedRun.Count > 0 Then Return False

        Dim pInserted As IEnumerable(Of Inserted) = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of Inserted)()
        If pInserted.Count > 0 Then Return False

        Dim pDeletedRun As IEnumerable(Of DeletedRun) = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of DeletedRun)()
        If pDeletedRun.Count > 0 Then Return False

        Dim pDeletedText As IEnumerable(Of DeletedText) = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of DeletedText)()
        If pDeletedText.Count > 0 Then Return False

        Dim pRunPropertiesChange As IEnumerable(Of RunPropertiesChange) = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of RunPropertiesChange)()
        If pRunPropertiesChange.Count > 0 Then Return False

        Dim settings As Settings = WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
        If settings Is Nothing Then Return False

        Dim trackRevisions As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault

        ' Unlike the DoNotTrack checks, this task requires the TrackRevisions element to be absent
        ' whatever the test mode.
        If trackRevisions IsNot Nothing Then Return False

        Return True

    End Function

End Class

''' <summary>
'''  コメントの解決済み設定ができている
''' </summary>
''' <remarks></remarks>
Public Class Verifier5_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Every comment extension entry must be marked done; a collection with no entries passes.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim doneVal As Boolean

        Dim commentsEx As Office2013.Word.CommentsEx = WorkDocument.Document.MainDocumentPart.WordprocessingCommentsExPart.CommentsEx
        For Each child As Office2013.Word.CommentEx In commentsEx
            doneVal = child.Done.Value
            If Not doneVal Then
                Return False
            End If

        Next

        Return True
    End Function
End Class

''' <summary>
'''  スタイルの修正ができている
''' </summary>
''' <remarks></remarks>
Public Class Verifier5_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Heading 1 is checked fully before heading 2, and the first failing check ends verification.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        If IsValidStyle1("heading 1") = False Then Return False
        If IsValidStyle2("heading 1") = False Then Return False
        If IsValidStyle1("heading 2") = False Then Return False
        If IsValidStyle2("heading 2") = False Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The work style must exist and carry a PrimaryStyle element. Its paragraph and run properties
    ''' are compared with the answer's as serialized XML strings, so a difference in attribute order
    ''' or an extra empty element fails even when the formatting is equivalent.
    ''' </summary>
    Private Function IsValidStyle1(StyleName As String) As Boolean
        Dim workHeadingStyle As Style = WorkDocument.GetStyleByName(StyleName)
        If workHeadingStyle Is Nothing Then Return False
        Dim answerHeadingStyle As Style = AnswerDocument.GetStyleByName(StyleName)

        '個別にチェックする必要アリ
        If workHeadingStyle.PrimaryStyle Is Nothing Then Return False
        '「制約事項」から、OuterXmlチェック
        If Not workHeadingStyle.StyleParagraphProperties.OuterXml.Equals(answerHeadingStyle.StyleParagraphProperties.OuterXml) Then Return False
        If Not workHeadingStyle.StyleRunProperties.OuterXml.Equals(answerHeadingStyle.StyleRunProperties.OuterXml) Then Return False

        Return True
    End Function
    ''' <summary>
    ''' Compares the style's based-on style, next paragraph style, UI priority and unhide-when-used
    ''' flag through the shared helper, then applies the same serialized property comparison.
    ''' </summary>
    Private Function IsValidStyle2(StyleName As String) As Boolean
        Dim workHeadingStyle As Style = WorkDocument.GetStyleByName(StyleName)
        If workHeadingStyle Is Nothing Then Return False
        Dim answerHeadingStyle As Style = AnswerDocument.GetStyleByName(StyleName)

        If Not IsSameVal_OpenXmlLeafElement(Of BasedOn)(workHeadingStyle.BasedOn, answerHeadingStyle.BasedOn) Then Return False
        If Not IsSameVal_OpenXmlLeafElement(Of NextParagraphStyle)(workHeadingStyle.NextParagraphStyle, answerHeadingStyle.NextParagraphStyle) Then Return False
        If Not IsSameVal_OpenXmlLeafElement(Of UIPriority)(workHeadingStyle.UIPriority, answerHeadingStyle.UIPriority) Then Return False
        If Not IsSameVal_OpenXmlLeafElement(Of UnhideWhenUsed)(workHeadingStyle.UnhideWhenUsed, answerHeadingStyle.UnhideWhenUsed) Then Return False
        '「制約事項」から、OuterXmlチェック
        If Not workHeadingStyle.StyleParagraphProperties.OuterXml.Equals(answerHeadingStyle.StyleParagraphProperties.OuterXml) Then Return False
        If Not workHeadingStyle.StyleRunProperties.OuterXml.Equals(answerHeadingStyle.StyleRunProperties.OuterXml) Then Return False

        Return True
    End Function

End Class

''' <summary>
''' バックステージメニューのオプションのセーブ設定ができている
''' </summary>
''' <remarks></remarks>
Public Class Verifier5_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Reads two Word options from the registry: the keep-unsaved-changes value must be 0 and the
    ''' autosave interval must be non-zero.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        '保存していない文書を常に残すのチェックを外す
        Dim keepunsavedinfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo
        ' Any non-zero value, meaning the option was left enabled, fails.
        If keepunsavedinfo.Value <> 0 Then Return False

        '指定間隔でデータを保存する
        Dim autosaveinfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo
        ' Only an interval of 0 fails; any other stored value passes.
        If autosaveinfo.Value = 0 Then Return False

        Return True
    End Function
End Class
