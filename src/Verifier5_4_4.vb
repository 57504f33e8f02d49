' Checks a block of paragraphs in the work document against the same block in the answer document.
' Both documents are anchored at the paragraph after the one matched for SakuinText. The field
' code text beneath each anchor, with PAGEREF instructions dropped, must match first.
' GetSakuinParagraphs then collects the paragraphs after each anchor, and each pair is compared on
' paragraph-mark formatting, on tab stops through IsSameTabs, and on GetText. The first difference
' returns False.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text

Public Class Verifier5_4_4
    Inherits AbstractWordprocessingDocumentVerifier

#Region "private property"
    ''' <summary>
    ''' Looked up in both documents to find the anchor; neither the matched paragraph nor the anchor
    ''' after it is compared paragraph by paragraph.
    ''' </summary>
    Private Const SakuinText As String = "索引"
#End Region

#Region "constructor"
    Public Sub New()

    End Sub

#End Region

#Region "override method"
    ''' <summary>
    ''' Returns True only when every check passes. Each check returns False at the first difference,
    ''' so later checks only see documents that passed the earlier ones.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' Example: with the match at paragraph M, the anchor is M+1. Field codes are read from
        ' M+1, and the compared paragraphs start at M+2, because GetSakuinParagraphs skips its
        ' start paragraph.
        Dim targetAnchor = WorkDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)
        Dim answerAnchor = AnswerDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)

        ' Only the work anchor is tested; a work document with no paragraph after the match fails
        ' at once.
        If targetAnchor Is Nothing Then
            Return False
        End If

        ' The pieces are joined with no separator, so an instruction split across several
        ' FieldCode elements gives the same string as one kept in a single element.
        Dim targetInstrText = GetCombinedInstrText(targetAnchor)
        Dim answerInstrText = GetCombinedInstrText(answerAnchor)

        ' String.Equals is ordinal and case-sensitive, so any difference in spacing or switch
        ' order inside the field code fails.
        If Not targetInstrText.Equals(answerInstrText) Then
            Return False
        End If
        '2017/10/6目次以降の内容に応じて、対象とする段落を変化するようにする
        Dim targetSakuinParagraphs = GetSakuinParagraphs(targetAnchor)
        Dim answerSakuinParagraphs = GetSakuinParagraphs(answerAnchor)

        ' An empty work list fails even when the answer list is also empty, so at least one
        ' qualifying paragraph must follow the anchor.
        If targetSakuinParagraphs.Count = 0 Then
            Return False
        End If

        ' Paragraphs are paired by position, so the two lists must have the same length before any
        ' pair is compared.
        If targetSakuinParagraphs.Count <> answerSakuinParagraphs.Count Then
            Return False
        End If

        For i = 0 To targetSakuinParagraphs.Count - 1
            Dim tp = targetSakuinParagraphs(i)
            Dim tpp = tp.ParagraphProperties
            ' When the paragraph has no properties, the null-conditional operator leaves tpmrpp as
            ' Nothing, and every GetFirstChild below then passes Nothing for that side.
            Dim tpmrpp = tpp?.ParagraphMarkRunProperties

            Dim ap = answerSakuinParagraphs(i)
            Dim app = ap.ParagraphProperties
            Dim apmrpp = app?.ParagraphMarkRunProperties

            ' Formatting is read only from the paragraph mark run properties, not from the runs
            ' that hold the text.
            If Not IsSameVal_OpenXmlLeafElement(tpmrpp?.GetFirstChild(Of Bold), apmrpp?.GetFirstChild(Of Bold)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(tpmrpp?.GetFirstChild(Of BoldComplexScript), apmrpp?.GetFirstChild(Of BoldComplexScript)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(tpmrpp?.GetFirstChild(Of Caps), apmrpp?.GetFirstChild(Of Caps)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(tpmrpp?.GetFirstChild(Of SmallCaps), apmrpp?.GetFirstChild(Of SmallCaps)) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlLeafElement(tpmrpp?.GetFirstChild(Of FontSize), apmrpp?.GetFirstChild(Of FontSize)) Then
                Return False
            End If

            'タブ
            If Not IsSameTabs(tpp?.Tabs, app?.Tabs) Then
                Return False
            End If

            ' Text is compared last, after all formatting and tab checks have passed for this
            ' pair.
            If Not String.Equals(GetText(tp), GetText(ap)) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Walks every FieldCode under rootNode in document order and appends its InnerText, skipping
    ''' any instruction that contains PAGEREF.
    ''' </summary>
    Private Function GetCombinedInstrText(rootNode As OpenXmlElement) As String
        Dim instructions = rootNode.Descendants(Of FieldCode)
        Dim result As New StringBuilder

        For Each instruction In instructions
            ' Contains is case-sensitive, so an instruction written in lower case is kept.
            If Not instruction.InnerText.Contains("PAGEREF") Then
                result.Append(instruction.InnerText)
            End If
        Next

        Return result.ToString
    End Function
    ''' <summary>
    ''' Walks forward from the paragraph after startParagraph; startParagraph itself is never
    ''' included. A paragraph is taken while it has Text and its first field character does not
    ''' end a field. The first paragraph without text, or opening with a field end, stops the
    ''' walk and is left out.
    ''' </summary>
    Private Function GetSakuinParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        '2017/10/6目次以降の内容に応じて、対象とする段落を変化するようにする
        Dim result As New List(Of Paragraph)

        Dim targetParagraph As Paragraph = startParagraph

        targetParagraph = targetParagraph.NextSibling(Of Paragraph)
        ' Only the first FieldChar is examined, so a paragraph that begins a field and ends it
        ' later still qualifies.
        While targetParagraph IsNot Nothing AndAlso Not ((targetParagraph.Descendants(Of Text).FirstOrDefault Is Nothing) OrElse
                (targetParagraph.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso targetParagraph.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.[End]))
            result.Add(targetParagraph)
            targetParagraph = targetParagraph.NextSibling(Of Paragraph)
        End While


        Return result
    End Function

#End Region

#Region "other method"
    ''' <summary>
    ''' Two absent Tabs pass and one absent fails. Otherwise the counts and each alignment must
    ''' match position by position. Tab positions are never compared.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
        ' The outer If sends the case where both are absent straight to True. Every other case is
        ' checked inside.
        If Not (work Is Nothing AndAlso answer Is Nothing) Then
            If work Is Nothing OrElse answer Is Nothing Then
                Return False
            End If

            Dim workTabStops = work.Elements(Of TabStop)
            Dim answerTabStops = answer.Elements(Of TabStop)

            If workTabStops.Count <> answerTabStops.Count Then
                Return False
            End If

            For i = 0 To workTabStops.Count - 1
                Dim wts = workTabStops(i)
                Dim ats = answerTabStops(i)

                ' Val is the tab alignment. It is compared against the answer through
                ' IsSameVal_OpenXmlSimpleType.
                If Not IsSameVal_OpenXmlSimpleType(wts.Val, ats.Val) Then
                    Return False
                End If

                ' Leaders are checked only on the work tab stops and never against the answer.
                ' Example: a work stop with a Hyphen leader passes outside TestMode.Quizzes but
                ' fails inside it, where only Dot is accepted.
                If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Quizzes Then
                    If Not wts.Leader.Value.Equals(TabStopLeaderCharValues.Dot) Then
                        Return False
                    End If
                Else
                    If Not (wts.Leader.Value.Equals(TabStopLeaderCharValues.Hyphen) Or wts.Leader.Value.Equals(TabStopLeaderCharValues.Dot)) Then
                        Return False
                    End If
                End If


            Next

            Return True
        Else
            Return True
        End If
    End Function

#End Region

End Class
