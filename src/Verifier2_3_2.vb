' Compares the list of paragraphs that follows the MokujiText heading in the work document with
' the same list in the answer document. VerifyInner locates each heading, GetMokujiParagraphs
' collects the entries, and the two lists must have equal, nonzero length. Entries are then paired
' by position and compared on paragraph mark formatting, on tab stops through IsSameTabs, and on
' text, returning False at the first mismatch.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Const MokujiText As String = "目次"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workStartParagraph, answerStartParagraph As Paragraph
        ' Starts one paragraph past the heading. GetMokujiParagraphs moves one more paragraph
        ' before collecting, so entries begin two paragraphs after the heading.
        workStartParagraph = Me.WorkDocument.GetParagraph(MokujiText, True, False, True).NextSibling(Of Paragraph)
        answerStartParagraph = Me.AnswerDocument.GetParagraph(MokujiText, True, False, True).NextSibling(Of Paragraph)

        If workStartParagraph Is Nothing Then
            Return False
        End If

        Dim workMokujiParagraphs, answerMokujiParagraphs As IEnumerable(Of Paragraph)

        workMokujiParagraphs = GetMokujiParagraphs(workStartParagraph)
        answerMokujiParagraphs = GetMokujiParagraphs(answerStartParagraph)

        ' An empty work list fails even when the answer list is also empty.
        If workMokujiParagraphs.Count = 0 Then
            Return False
        End If

        If workMokujiParagraphs.Count <> answerMokujiParagraphs.Count Then
            Return False
        End If


        ' Entries are paired by index, so the same entries in a different order fail, and the
        ' first differing property ends the loop.
        For i = 0 To workMokujiParagraphs.Count - 1
            Dim workMokujiParagraph = workMokujiParagraphs(i)
            Dim workParagraphProperties = workMokujiParagraph.ParagraphProperties
            Dim workParagraphMarkRunProperties = workParagraphProperties.ParagraphMarkRunProperties

            Dim answerMokujiParagraph = answerMokujiParagraphs(i)
            Dim answerParagraphProperties = answerMokujiParagraph.ParagraphProperties
            Dim answerParagraphMarkRunProperties = answerParagraphProperties.ParagraphMarkRunProperties

            ' Only formatting on the paragraph mark is compared, not formatting on the entry's
            ' runs: bold, complex-script bold, caps, small caps and font size, each taken as the
            ' first child of that type.
            If Not Me.IsSameVal_OpenXmlLeafElement(Of Bold)(workParagraphMarkRunProperties.GetFirstChild(Of Bold)(), answerParagraphMarkRunProperties.GetFirstChild(Of Bold)()) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(workParagraphMarkRunProperties.GetFirstChild(Of BoldComplexScript)(), answerParagraphMarkRunProperties.GetFirstChild(Of BoldComplexScript)()) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlLeafElement(Of Caps)(workParagraphMarkRunProperties.GetFirstChild(Of Caps)(), answerParagraphMarkRunProperties.GetFirstChild(Of Caps)()) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlLeafElement(Of SmallCaps)(workParagraphMarkRunProperties.GetFirstChild(Of SmallCaps)(), answerParagraphMarkRunProperties.GetFirstChild(Of SmallCaps)()) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlLeafElement(Of FontSize)(workParagraphMarkRunProperties.GetFirstChild(Of FontSize)(), answerParagraphMarkRunProperties.GetFirstChild(Of FontSize)()) Then
                Return False
            End If

            ' Tabs come from the paragraph properties themselves, unlike the mark formatting
            ' compared above.
            If Not Me.IsSameTabs(workParagraphProperties.Tabs, answerParagraphProperties.Tabs) Then
                Return False
            End If
            ' The text comparison is ordinal and case-sensitive, and String.Equals treats two
            ' Nothing values as equal.
            If Not String.Equals(Me.GetText(workMokujiParagraph), Me.GetText(answerMokujiParagraph)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects the following sibling paragraphs until one has no Text or has an end marker as its
    ''' first FieldChar, or up to the last paragraph. That stopping paragraph is left out. An empty
    ''' paragraph right after the start gives zero entries.
    ''' </summary>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim paragraphs As New List(Of Paragraph)
        Dim targetParagraph As Paragraph

        targetParagraph = startParagraph
        targetParagraph = targetParagraph.NextSibling(Of Paragraph)
        ' Only the first FieldChar of a paragraph is checked, so a paragraph whose first marker is
        ' Begin stays in the list even if it also holds the End marker. For example, with start P1
        ' followed by text paragraphs P2 and P3 and then P4, whose first FieldChar is End, P2 and
        ' P3 are returned. Running out of siblings simply ends the list.
        Do Until targetParagraph Is Nothing OrElse targetParagraph.Descendants(Of Text).FirstOrDefault Is Nothing OrElse If(targetParagraph.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso targetParagraph.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End, True, False)
            paragraphs.Add(targetParagraph)

            targetParagraph = targetParagraph.NextSibling(Of Paragraph)
        Loop

        ' The list is built eagerly, so Count and indexing in VerifyInner work on a fixed list.
        Return paragraphs

    End Function

    ''' <summary>
    ''' When both sides are Nothing, the tabs count as equal, and when one side is, they differ.
    ''' Otherwise, stops are paired in document order and compared by alignment and leader only,
    ''' so their positions are not checked.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean

        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If

        If work Is Nothing OrElse answer Is Nothing Then
            Return False
        End If

        Dim workTabStops = work.Elements(Of TabStop)()
        Dim answerTabstops = answer.Elements(Of TabStop)()

        ' The counts must match before pairing, so an extra stop on either side fails.
        If workTabStops.Count <> answerTabstops.Count Then
            Return False
        End If

        ' For example, work stops [left/dot, right/none] against answer stops [left/dot,
        ' center/none] fail on the second pair's alignment.
        For i = 0 To workTabStops.Count - 1
            Dim workTabStop = workTabStops(i)
            Dim answerTabStop = answerTabstops(i)

            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Val, answerTabStop.Val, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(workTabStop.Leader, answerTabStop.Leader, Nothing) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
