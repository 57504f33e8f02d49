' Checks a regenerated table of contents in the work document against the answer document, entry
' by entry. VerifyInner finds the paragraph after the 内容 heading in both documents. From there,
' GetMokujiParagraphs collects the run of consecutive hyperlinked paragraphs, and the two
' documents must have the same number of entries. Each work entry is then compared with the answer
' entry at the same index on paragraph-mark formatting, theme fonts, tab stops and hyperlink text,
' returning False at the first difference. Whether HighAnsiTheme is compared depends on the test
' mode held by TestManager.Instance.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 問題3.4.3の検証
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 見出しの字列
    ''' </summary>
    ''' <remarks></remarks>
    Const MokujiText = "内容"

    ''' <summary>
    ''' 検証の実施
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean

        Dim sampleMokujiParagraph As Paragraph = WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)()
        Dim answerMokujiParagraph As Paragraph = AnswerDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)()

        If sampleMokujiParagraph Is Nothing Then
            Return False
        End If

        Dim sampleMokujiParaList As IEnumerable(Of Paragraph) = GetMokujiParagraphs(sampleMokujiParagraph)
        Dim answerMokujiParaList As IEnumerable(Of Paragraph) = GetMokujiParagraphs(answerMokujiParagraph)

        ' Entries are paired by position, so a missing or extra entry fails here before any
        ' formatting is compared.
        If sampleMokujiParaList.Count() <> answerMokujiParaList.Count() Then
            Return False
        End If

        For i As Integer = 0 To sampleMokujiParaList.Count() - 1
            Dim sampleEntry As Paragraph = sampleMokujiParaList(i)
            Dim sampleEntryPr As ParagraphProperties = sampleEntry.ParagraphProperties
            ' Only the work entry must carry paragraph-mark run properties; an entry without them
            ' fails outright.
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

            Dim sampleRunFonts As RunFonts = sampleMarkRPr.Elements(Of RunFonts)().FirstOrDefault()
            Dim answerRunFonts As RunFonts = answerMarkRPr.Elements(Of RunFonts)().FirstOrDefault()
            ' The work entry must have RunFonts, and any AsciiTheme on it fails regardless of what
            ' the answer entry holds.
            If sampleRunFonts Is Nothing Then
                Return False
            End If
            'AsciiTheme
            If sampleRunFonts.AsciiTheme IsNot Nothing Then
                Return False
            End If
            'EastAsiaTheme
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(sampleRunFonts.EastAsiaTheme, answerRunFonts.EastAsiaTheme, Nothing) Then
                Return False
            End If
            'HighAnsiTheme
            If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Med Then
                If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(sampleRunFonts.HighAnsiTheme, answerRunFonts.HighAnsiTheme, Nothing) Then
                    Return False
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

        ' If neither side has hyperlinked entries after the heading, both lists are empty, the
        ' loop does not run and the check passes.
        Return True
    End Function

    ''' <summary>
    ''' 見出し段落（マーク・hyperlink・instrText・ページ番号）を列挙する
    ''' </summary>
    ''' <param name="startParagraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMokujiParagraphs(ByVal startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        ' Entries are gathered into a List so the caller can count and index them repeatedly.
        Dim entryParagraphs As New List(Of Paragraph)

        '目次段落列挙
        Dim currentPar As Paragraph = startParagraph
        ' Collection stops at the first paragraph without a direct hyperlink child, or after the
        ' last paragraph of the container, so entries that are not hyperlinked give an empty list.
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
        ' Tabs absent on both sides count as equal; absent on only one side is a mismatch.
        If work Is Nothing AndAlso answer Is Nothing Then Return True
        If work Is Nothing OrElse answer Is Nothing Then Return False

        Dim workTabs As IEnumerable(Of TabStop) = work.Elements(Of TabStop)()
        Dim ansTabs As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)()

        If workTabs.Count <> ansTabs.Count Then Return False

        ' Tab stops are paired in document order, and only Val and Leader are compared, not
        ' Position, so a right tab with a dot leader at 8000 matches one at 9000.
        For i As Integer = 0 To workTabs.Count - 1
            Dim workTab As TabStop = workTabs(i)
            Dim ansTab As TabStop = ansTabs(i)

            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopValues))(workTab.Val, ansTab.Val, Nothing) Then Return False
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopLeaderCharValues))(workTab.Leader, ansTab.Leader, Nothing) Then Return False
        Next

        Return True
    End Function

End Class
