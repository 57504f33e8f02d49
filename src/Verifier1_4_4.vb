' Checks a table of contents against the answer. The paragraph after "目次" must have the same
' combined field code, ignoring PAGEREF codes. The consecutive hyperlink paragraphs starting there
' must match the answer in number and, one by one, in mark-run bold, caps, size, tab stops and
' hyperlink text. The paragraph after MokujiEndText must begin its fields with an end field char
' and its breaks with a page break.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier1_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The TOC field is expected to start in the paragraph right after the one containing this
    ''' heading text.
    ''' </summary>
    Private Const MokujiStartText = "目次"
    Private Const MokujiEndText As String = "ジャンプの基礎点"

    Public Sub New()
    End Sub

    Protected Overrides Function VerifyInner() As Boolean

        'Value <fldChar w:fldCharType="begin">
        Dim wPghMokujiStart = WorkDocument.GetParagraph(MokujiStartText, False, False, True).NextSibling(Of Paragraph)()
        ' The answer lookup is not null-checked, so the answer document must contain the heading
        ' and a following paragraph.
        Dim aPghMokujiStart = AnswerDocument.GetParagraph(MokujiStartText, False, False, True).NextSibling(Of Paragraph)()

        If wPghMokujiStart Is Nothing Then
            Return False
        End If

        ' GetCombinedInstrText drops each PAGEREF code, so only the TOC instruction itself is
        ' compared.
        Dim wCode = GetCombinedInstrText(wPghMokujiStart)
        Dim aCode = GetCombinedInstrText(aPghMokujiStart)

        If Not wCode.Equals(aCode) Then
            Return False
        End If

        '3目次　<w:p> （目次の段落が直前の段落と同一であること）
        Dim wMokujiPgs = GetMokujiParagraphs(wPghMokujiStart)
        Dim aMokujiPgs = GetMokujiParagraphs(aPghMokujiStart)

        ' A different number of entry paragraphs fails before any entry is compared.
        If wMokujiPgs.Count <> aMokujiPgs.Count Then
            Return False
        End If

        For i As Integer = 0 To wMokujiPgs.Count - 1
            Dim wParagraph = wMokujiPgs(i)
            ' ParagraphProperties and its mark-run properties are dereferenced without checks, so
            ' every entry in both lists needs a pPr with an rPr.
            Dim wPgPr = wParagraph.ParagraphProperties
            Dim wMarkRun = wPgPr.ParagraphMarkRunProperties

            Dim aParagraph = aMokujiPgs(i)
            Dim aPgPr = aParagraph.ParagraphProperties
            Dim aMarkRun = aPgPr.ParagraphMarkRunProperties

            ' Each formatting flag is compared through the base-class helper; the first difference
            ' ends the check.
            If Not IsSameVal_OpenXmlLeafElement(wMarkRun.GetFirstChild(Of Bold), aMarkRun.GetFirstChild(Of Bold)) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(wMarkRun.GetFirstChild(Of BoldComplexScript), aMarkRun.GetFirstChild(Of BoldComplexScript)) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(wMarkRun.GetFirstChild(Of Caps), aMarkRun.GetFirstChild(Of Caps)) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(wMarkRun.GetFirstChild(Of SmallCaps), aMarkRun.GetFirstChild(Of SmallCaps)) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlLeafElement(wMarkRun.GetFirstChild(Of FontSize), aMarkRun.GetFirstChild(Of FontSize)) Then
                Return False
            End If

            If Not IsSameTabs(wPgPr.Tabs, aPgPr.Tabs) Then
                Return False
            End If

            ' Only the text of the first direct hyperlink child is compared, not its target or
            ' anchor.
            Dim wh = GetText(wParagraph.GetFirstChild(Of Hyperlink))
            Dim ah = GetText(aParagraph.GetFirstChild(Of Hyperlink))

            If Not wh.Equals(ah) Then
                Return False
            End If
        Next

        '「目次」の最後の段落
        Dim wEndPg = WorkDocument.GetParagraph(MokujiEndText, True, False, True)?.NextSibling(Of Paragraph)()

        '目次関連フィールドの終了　<w:r><w:br/><w:t>…のリスト</w:t></w:r><w:r><w:fldChar w:fldCharType="end"/></w:r>
        Dim firstFieldCharType = wEndPg?.Descendants(Of FieldChar)().FirstOrDefault()?.FieldCharType

        ' firstFieldCharType is Nothing when the end paragraph or its field char is missing, so
        ' both cases fail here.
        If firstFieldCharType Is Nothing OrElse firstFieldCharType.Value <> FieldCharValues.[End] Then
            Return False
        End If

        ' wEndPg cannot be Nothing at this point, because the previous check already found a field
        ' char in it.
        Dim firstBreakType = wEndPg.Descendants(Of Break)().FirstOrDefault()?.Type

        If firstBreakType Is Nothing OrElse firstBreakType.Value <> BreakValues.Page Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Concatenates the InnerText of each instrText descendant in document order, skipping any that
    ''' contain "PAGEREF". For example, codes [" TOC \o \"1-3\" \h ", " PAGEREF _Toc1 \h "] give
    ''' just " TOC \o \"1-3\" \h ".
    ''' </summary>
    Private Function GetCombinedInstrText(rootNode As OpenXmlElement) As String

        Dim FldCodes = rootNode.Descendants(Of FieldCode)()

        Dim CombinedInstrText As New StringBuilder()

        For Each code In FldCodes
            If Not code.InnerText.Contains("PAGEREF") Then
                CombinedInstrText.Append(code.InnerText)
            End If
        Next

        Return CombinedInstrText.ToString()

    End Function

    ''' <summary>
    ''' Collects consecutive sibling paragraphs from startParagraph while each has a direct
    ''' hyperlink child, up to the last paragraph. If startParagraph has none, the list is empty.
    ''' </summary>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim mokujiPgs = New List(Of Paragraph)()

        Dim wPg As Paragraph = startParagraph
        ' The loop stops at the first following paragraph without a direct hyperlink child, or
        ' after the last sibling paragraph.
        Do While wPg IsNot Nothing
            Dim wHyperLink = wPg.GetFirstChild(Of Hyperlink)
            If wHyperLink Is Nothing Then
                Exit Do
            End If
            mokujiPgs.Add(wPg)
            wPg = wPg.NextSibling(Of Paragraph)()
        Loop

        Return mokujiPgs

    End Function

    ''' <summary>
    ''' Two missing tab lists match and one missing list fails. Otherwise the stops are compared in
    ''' order, by count, alignment (Val) and leader only; Position is not compared.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean

        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If
        If work Is Nothing OrElse answer Is Nothing Then
            Return False
        End If

        Dim wTabStops = work.Elements(Of TabStop)()
        Dim aTabStops = answer.Elements(Of TabStop)()

        If wTabStops.Count() <> aTabStops.Count() Then
            Return False
        End If

        For i As Integer = 0 To wTabStops.Count() - 1

            Dim wTabStop = wTabStops(i)
            Dim aTabStop = aTabStops(i)
            If Not IsSameVal_OpenXmlSimpleType(wTabStop.Val, aTabStop.Val, Nothing) Then
                Return False
            End If

            If Not IsSameVal_OpenXmlSimpleType(wTabStop.Leader, aTabStop.Leader, Nothing) Then
                Return False
            End If
        Next

        Return True
    End Function

End Class
