' Checks a block of paragraphs after the MokujiText match in the work document against the same
' block in the answer document. Each document's anchor is the paragraph after the match.
' GetMokujiParagraphs collects the paragraphs after that anchor. VerifyInner then requires
' non-empty lists of equal length whose pairs agree on paragraph-mark formatting, on tab stops
' through IsSameTabs, and on GetText. No field code text is compared.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_4_6
    Inherits AbstractWordprocessingDocumentVerifier

#Region "private property"
    ''' <summary>
    ''' Looked up in both documents; the matched paragraph and the anchor after it are not
    ''' themselves compared.
    ''' </summary>
    Private Const MokujiText As String = "目次"
#End Region

#Region "constructor"
    Public Sub New()

    End Sub

#End Region

#Region "override method"
    Protected Overrides Function VerifyInner() As Boolean

        ' Example: with the match at paragraph M, the anchor is M+1 and compared paragraphs start
        ' at M+2.
        Dim targetAnchor = WorkDocument.GetParagraph(MokujiText, True, False, True).NextSibling(Of Paragraph)
        Dim answerAnchor = AnswerDocument.GetParagraph(MokujiText, True, False, True).NextSibling(Of Paragraph)

        ' Only the work anchor is tested; a work document with no paragraph after the match fails
        ' at once.
        If targetAnchor Is Nothing Then
            Return False
        End If
        '2017/10/6目次以降の内容に応じて、対象とする段落を変化するようにする
        Dim targetMokujiParagraphs = GetMokujiParagraphs(targetAnchor)
        Dim answerMokujiParagraphs = GetMokujiParagraphs(answerAnchor)

        ' An empty work list fails even when the answer list is also empty.
        If targetMokujiParagraphs.Count = 0 Then
            Return False
        End If

        ' Pairs are formed by position, so the lists must be the same length.
        If targetMokujiParagraphs.Count <> answerMokujiParagraphs.Count Then
            Return False
        End If

        For i = 0 To targetMokujiParagraphs.Count - 1
            Dim tp = targetMokujiParagraphs(i)
            Dim tpp = tp.ParagraphProperties
            ' With no paragraph properties, tpmrpp is Nothing and every formatting lookup below
            ' passes Nothing for that side.
            Dim tpmrpp = tpp?.ParagraphMarkRunProperties

            Dim ap = answerMokujiParagraphs(i)
            Dim app = ap.ParagraphProperties
            Dim apmrpp = app?.ParagraphMarkRunProperties

            ' Formatting comes only from the paragraph mark run properties, not from the text
            ' runs.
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

            ' Text is compared only after formatting and tabs have passed for this pair.
            If Not String.Equals(GetText(tp), GetText(ap)) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Walks forward from the paragraph after startParagraph and never includes startParagraph.
    ''' A paragraph is taken while it has Text and its first field character does not end a
    ''' field. The first other paragraph stops the walk and is left out.
    ''' </summary>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        '2017/10/6目次以降の内容に応じて、対象とする段落を変化するようにする
        Dim result As New List(Of Paragraph)

        Dim targetParagraph As Paragraph = startParagraph

        targetParagraph = targetParagraph.NextSibling(Of Paragraph)
        ' Only the first FieldChar is examined, so a paragraph that opens a field and closes it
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
    ''' Two absent Tabs pass and one absent fails. Otherwise the counts, alignments and leaders
    ''' must all equal the answer's, position by position. Tab positions are never compared.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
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

                If Not IsSameVal_OpenXmlSimpleType(wts.Val, ats.Val) Then
                    Return False
                End If

                ' No test mode is consulted here, so every mode holds leaders to the answer's
                ' exact value.
                If Not IsSameVal_OpenXmlSimpleType(wts.Leader, ats.Leader) Then
                    Return False
                End If

            Next

            Return True
        Else
            Return True
        End If
    End Function

#End Region

End Class
