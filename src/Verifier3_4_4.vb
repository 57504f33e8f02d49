' Checks a table's title paragraph and a regenerated table of contents in the work document
' against the answer document. VerifyInner first takes the body element just before the table at
' index 3 as the title and requires a simple field, a fixed final run text and KeepNext. It then
' takes the paragraphs following the 参考資料 heading and compares their non-PAGEREF field codes
' through GetCombinedInstrText. Each hyperlinked entry from GetMokujiParagraphs is compared with
' the answer entry at the same index. Finally, the paragraph after the one matched by
' MokujiEndText must hold a field end and a page break.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text

''' <summary>
''' 問題3.4.4の検証
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_4_4
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' TOCの見出しの字列
    ''' </summary>
    ''' <remarks></remarks>
    Const TargetText = "：分析時のカテゴリーの一覧"

    ''' <summary>
    ''' 参考資料の見出しの文字列
    ''' </summary>
    ''' <remarks></remarks>
    Const MokujiText = "参考資料"

    ''' <summary>
    ''' 目次の終わりが分析時のカテゴリーの一覧で終わること
    ''' </summary>
    ''' <remarks></remarks>
    Const MokujiEndText = "分析時のカテゴリーの一覧"

    ''' <summary>
    ''' 検証の実施
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean


        ' Index 3 selects the fourth table returned by GetTables, and the body child directly
        ' before it is taken as the title paragraph, so inserting any element between them changes
        ' what is checked.
        Dim sampleTocTable As Table = WorkDocument.GetTables()(3)
        Dim sampleTocTblIndex As Integer = WorkDocument.Body.ChildElements.IndexOf(sampleTocTable)
        Dim sampleTocTitle As Paragraph = WorkDocument.Body.ChildElements(sampleTocTblIndex - 1)

        Dim answerTocTable As Table = AnswerDocument.GetTables()(3)
        Dim answerTocTblIndex As Integer = AnswerDocument.Body.ChildElements.IndexOf(answerTocTable)
        Dim answerTocTitle As Paragraph = AnswerDocument.Body.ChildElements(answerTocTblIndex - 1)

        ' The work title must contain at least one SimpleField among its descendants.
        Dim sampleTocField = sampleTocTitle.Descendants(Of SimpleField)().FirstOrDefault()
        Dim answerTocField = answerTocTitle.Descendants(Of SimpleField)().FirstOrDefault()
        'Lastのrun
        If sampleTocField Is Nothing Then
            Return False
        End If

        ' The last run of the title must be exactly TargetText, including its leading full-width
        ' colon; extra characters, or a split whose final run holds a different piece, fail.
        Dim run As Run = sampleTocTitle.Descendants(Of Run)().LastOrDefault()

        If Not run.InnerText.Equals(TargetText) Then
            Return False
        End If

        Dim sampleParaPr As ParagraphProperties = sampleTocTitle.ParagraphProperties
        If sampleParaPr Is Nothing Then
            Return False
        End If

        'KeepNextが削除されていないこと
        If sampleParaPr.KeepNext Is Nothing Then
            Return False
        End If

        '見出し段落をすべて走査し文字列以外が一致すること
        Dim sampleMokujiParagraph As Paragraph = WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)()
        Dim answerMokujiParagraph As Paragraph = AnswerDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)()

        If sampleMokujiParagraph Is Nothing Then
            Return False
        End If
        'Hyperlinkで分ける

        Dim sampleCombinedInstrText As String = GetCombinedInstrText(sampleMokujiParagraph)
        Dim answerCombinedInstrText As String = GetCombinedInstrText(answerMokujiParagraph)

        If Not sampleCombinedInstrText.Equals(answerCombinedInstrText) Then
            Return False
        End If

        Dim sampleMokujiParaList As IEnumerable(Of Paragraph) = GetMokujiParagraphs(sampleMokujiParagraph)
        Dim answerMokujiParaList As IEnumerable(Of Paragraph) = GetMokujiParagraphs(answerMokujiParagraph)

        If sampleMokujiParaList.Count() <> answerMokujiParaList.Count() Then
            Return False
        End If

        For i As Integer = 0 To sampleMokujiParaList.Count() - 1
            Dim sampleEntry As Paragraph = sampleMokujiParaList(i)
            Dim sampleEntryPr As ParagraphProperties = sampleEntry.ParagraphProperties
            ' Only the work entry must carry paragraph-mark run properties; without them the check
            ' fails.
            If sampleEntryPr Is Nothing OrElse sampleEntryPr.ParagraphMarkRunProperties Is Nothing Then
                Return False
            End If
            Dim sampleMarkRPr As ParagraphMarkRunProperties = sampleEntryPr.ParagraphMarkRunProperties

            Dim answerEntry As Paragraph = answerMokujiParaList(i)
            Dim answerEntryPr As ParagraphProperties = answerEntry.ParagraphProperties
            Dim answerMarkRPr As ParagraphMarkRunProperties = answerEntryPr.ParagraphMarkRunProperties

            '変更前も変更後も変わっていないことをチェック
            If Not IsSameVal_OpenXmlLeafElement(Of Bold)(sampleMarkRPr.GetFirstChild(Of Bold)(), answerMarkRPr.GetFirstChild(Of Bold)()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(sampleMarkRPr.GetFirstChild(Of BoldComplexScript)(), answerMarkRPr.GetFirstChild(Of BoldComplexScript)()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(Of Caps)(sampleMarkRPr.GetFirstChild(Of Caps)(), answerMarkRPr.GetFirstChild(Of Caps)()) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(Of SmallCaps)(sampleMarkRPr.GetFirstChild(Of SmallCaps)(), answerMarkRPr.GetFirstChild(Of SmallCaps)()) Then
                Return False
            End If


            If Not IsSameVal_OpenXmlLeafElement(Of FontSize)(sampleMarkRPr.GetFirstChild(Of FontSize)(), answerMarkRPr.GetFirstChild(Of FontSize)()) Then
                Return False
            End If

            Dim sampleRunFonts As DocumentFormat.OpenXml.Wordprocessing.RunFonts = sampleMarkRPr.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.RunFonts)()
            Dim answerRunFonts As DocumentFormat.OpenXml.Wordprocessing.RunFonts = answerMarkRPr.GetFirstChild(Of DocumentFormat.OpenXml.Wordprocessing.RunFonts)()

            ' Font names and theme fonts are checked whenever either side has run fonts, and run
            ' fonts on one side only are a mismatch.
            If sampleRunFonts IsNot Nothing OrElse answerRunFonts IsNot Nothing Then
                If sampleRunFonts Is Nothing OrElse answerRunFonts Is Nothing Then
                    Return False
                End If
                'フォント名の検証追加
                If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(sampleRunFonts.Ascii, answerRunFonts.Ascii, Nothing) Then
                    Return False
                End If

                'AsciiTheme
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(sampleRunFonts.AsciiTheme, answerRunFonts.AsciiTheme, Nothing) Then
                    Return False
                End If
                'CmplexScriptTheme
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(sampleRunFonts.ComplexScriptTheme, answerRunFonts.ComplexScriptTheme, Nothing) Then
                    Return False
                End If
                'HasAnsi
                If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Med Then
                    If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(sampleRunFonts.HighAnsiTheme, answerRunFonts.HighAnsiTheme, Nothing) Then
                        Return False
                    End If
                End If
            End If
            If Not IsSameTabs(sampleEntryPr.Tabs, answerEntryPr.Tabs) Then
                Return False
            End If

            '段落ごとのハイパーリンクテキスト
            Dim stbHyperLink As String = GetText(sampleEntry.GetFirstChild(Of Hyperlink)())
            Dim stbAnsHyperLink As String = GetText(answerEntry.GetFirstChild(Of Hyperlink)())
            'テキスト比較
            If Not stbHyperLink.Equals(stbAnsHyperLink) Then
                Return False
            End If
        Next

        '目次の終わりが分析時のカテゴリーの一覧で終わること
        Dim sampleMokujiEndParagraph As Paragraph = WorkDocument.GetParagraph(MokujiEndText, True, False, True).NextSibling(Of Paragraph)()
        If sampleMokujiEndParagraph Is Nothing Then
            Return False
        End If


        ' Only the first FieldChar is inspected, so a paragraph whose first field char is Begin
        ' fails even if an End follows.
        Dim sampleFieldChar As FieldChar = sampleMokujiEndParagraph.Descendants(Of FieldChar)().FirstOrDefault()
        If sampleFieldChar Is Nothing Then
            Return False
        End If
        Dim fieldCharType As FieldCharValues = sampleFieldChar.FieldCharType.Value

        If Not FieldCharValues.End = fieldCharType Then
            Return False
        End If


        '次ページから
        Dim sampleBreak As Break = sampleMokujiEndParagraph.Descendants(Of Break)().FirstOrDefault()
        If sampleBreak Is Nothing OrElse sampleBreak.Type Is Nothing Then
            Return False
        End If
        Dim breakValue As BreakValues = sampleBreak.Type.Value

        If Not BreakValues.Page = breakValue Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Hyperlink区間でインストラクションを分ける
    ''' </summary>
    ''' <param name="rootNode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCombinedInstrText(ByVal rootNode As OpenXmlElement) As String
        ' Codes are joined in document order without separators, and any code containing PAGEREF
        ' is dropped, so page-reference fields never affect the result. For example, codes " TOC
        ' \h " and " PAGEREF x \h " give " TOC \h ". When no other code exists the result is
        ' empty, and two empty results compare equal.
        Dim instrTextList As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.FieldCode) = rootNode.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.FieldCode)()
        Dim stbResult As New StringBuilder()

        For Each instrText As DocumentFormat.OpenXml.Wordprocessing.FieldCode In instrTextList
            If Not instrText.InnerText.Contains("PAGEREF") Then
                stbResult.Append(instrText.InnerText)
            End If
        Next

        Return stbResult.ToString()
    End Function

    ''' <summary>
    ''' 見出し段落を列挙する
    ''' </summary>
    ''' <param name="startParagraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMokujiParagraphs(ByVal startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        ' A List is returned so the caller can count and index the entries repeatedly.
        Dim entryParagraphs As New List(Of Paragraph)

        '目次段落列挙
        Dim currentPar As Paragraph = startParagraph
        ' Collection stops at the first paragraph without a direct hyperlink child, or after the
        ' last paragraph of the container.
        Do While currentPar IsNot Nothing AndAlso currentPar.GetFirstChild(Of Hyperlink)() IsNot Nothing
            entryParagraphs.Add(currentPar)
            currentPar = currentPar.NextSibling(Of Paragraph)()
        Loop

        Return entryParagraphs
    End Function

    ''' <summary>
    ''' 設定されたタブが一致するか
    ''' </summary>
    ''' <param name="work"></param>
    ''' <param name="answer"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function IsSameTabs(ByVal work As Tabs, ByVal answer As Tabs) As Boolean
        ' Missing Tabs on both entries count as equal; missing on only one is a mismatch.
        If work Is Nothing AndAlso answer Is Nothing Then Return True
        If work Is Nothing OrElse answer Is Nothing Then Return False

        Dim workTabs As IEnumerable(Of TabStop) = work.Elements(Of TabStop)()
        Dim ansTabs As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)()

        ' Tab stops are paired in document order, so the same tabs listed in a different order
        ' fail.
        If workTabs.Count <> ansTabs.Count Then Return False

        For i As Integer = 0 To workTabs.Count - 1
            Dim workTab As TabStop = workTabs(i)
            Dim ansTab As TabStop = ansTabs(i)

            ' Position is not compared, so a right-aligned tab with a dot leader at 8000 matches
            ' one at 9000.
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopValues))(workTab.Val, ansTab.Val, Nothing) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopLeaderCharValues))(workTab.Leader, ansTab.Leader, Nothing) Then Return False
        Next

        Return True
    End Function

End Class
