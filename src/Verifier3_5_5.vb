' Finds the paragraph with the heading text in both documents and treats the run of
' hyperlink-bearing paragraphs that follows it as the table of contents entries. The work entries
' are then compared with the answer entries one by one. They must agree in count; in the bold,
' complex-script bold, caps, small caps and font size of their paragraph marks; in their tab
' stops; and in their hyperlink text. GetMokujiParagraphs supplies both entry lists, and
' IsSameTabs does the tab check.
Imports System.Collections.Generic
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 文書全体に目次を挿入できることを検証します
''' </summary>
Public Class Verifier3_5_5 : Inherits AbstractWordprocessingDocumentVerifier

  Private Const MokujiText As String = "文書内の表と写真"

  ''' <summary>
  ''' 検証の本体を実行します。
  ''' </summary>
  ''' <returns>検証結果がOKの場合に true、検証結果がNGの場合は false を返します。</returns>
  Protected Overrides Function VerifyInner() As Boolean

    Dim headingParagraph = WorkDocument.GetParagraph(MokujiText, False, False, True)

    Dim answerHeadingParagraph = AnswerDocument.GetParagraph(MokujiText, False, False, True)

    ' Entries start at the first paragraph after the heading. If that paragraph has no hyperlink,
    ' the list comes out empty.
    Dim paragraph = headingParagraph.NextSibling(Of Paragraph)()
    Dim answerParagraph = answerHeadingParagraph.NextSibling(Of Paragraph)()
    If paragraph Is Nothing Then
      Return False
    End If

    Dim workMokujiParagraphs = GetMokujiParagraphs(paragraph)
    Dim answerMokujiParagraphs = GetMokujiParagraphs(answerParagraph)

    ' This also catches an empty work list against a filled answer list, for example 0 entries
    ' against 4.
    If workMokujiParagraphs.Count <> answerMokujiParagraphs.Count Then
      Return False
    End If

    For index = 0 To workMokujiParagraphs.Count - 1
      Dim para = workMokujiParagraphs(index)
      Dim paraProperty = para.ParagraphProperties
      ' Only the work side is checked for Nothing. The answer's paragraph-mark properties are
      ' expected to be present.
      If paraProperty Is Nothing OrElse paraProperty.ParagraphMarkRunProperties Is Nothing Then
        Return False
      End If
      Dim runProperty = paraProperty.ParagraphMarkRunProperties

      Dim answerPara = answerMokujiParagraphs(index)
      Dim answerPrty = answerPara.ParagraphProperties
      Dim answerRunProperty = answerPrty.ParagraphMarkRunProperties

      ' GetFirstChild yields Nothing when a setting is absent, so each comparison receives the
      ' element or Nothing from both sides.
      If Not IsSameVal_OpenXmlLeafElement(runProperty.GetFirstChild(Of Bold), answerRunProperty.GetFirstChild(Of Bold)) Then
        Return False
      End If
      If Not IsSameVal_OpenXmlLeafElement(runProperty.GetFirstChild(Of BoldComplexScript), answerRunProperty.GetFirstChild(Of BoldComplexScript)) Then
        Return False
      End If
      If Not IsSameVal_OpenXmlLeafElement(runProperty.GetFirstChild(Of Caps), answerRunProperty.GetFirstChild(Of Caps)) Then
        Return False
      End If
      If Not IsSameVal_OpenXmlLeafElement(runProperty.GetFirstChild(Of SmallCaps), answerRunProperty.GetFirstChild(Of SmallCaps)) Then
        Return False
      End If
      If Not IsSameVal_OpenXmlLeafElement(runProperty.GetFirstChild(Of FontSize), answerRunProperty.GetFirstChild(Of FontSize)) Then
        Return False
      End If

      If Not IsSameTabs(paraProperty.Tabs, answerPrty.Tabs) Then
        Return False
      End If

      ' The hyperlink texts are compared with Equals, so entry text must match exactly.
      Dim link1 = GetText(para.GetFirstChild(Of Hyperlink))
      Dim link2 = GetText(answerPara.GetFirstChild(Of Hyperlink))

      If Not link1.Equals(link2) Then
        Return False
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Collects consecutive sibling paragraphs until the first one without a Hyperlink child, or
  ''' until the last paragraph of the container.
  ''' Returns an empty list when the start paragraph has none.
  ''' </summary>
  Private Function GetMokujiParagraphs(startParagraph As DocumentFormat.OpenXml.Wordprocessing.Paragraph) As IEnumerable(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)
    Dim detectParas As New List(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)

    Dim paragraph = startParagraph
    ' NextSibling(Of Paragraph) skips siblings that are not paragraphs, such as tables, so an
    ' intervening table does not end the list.
    Do While paragraph IsNot Nothing AndAlso paragraph.GetFirstChild(Of Hyperlink) IsNot Nothing
      detectParas.Add(paragraph)
      paragraph = paragraph.NextSibling(Of Paragraph)()
    Loop

    Return detectParas
  End Function

  ''' <summary>
  ''' Two missing tab collections count as equal, and exactly one missing counts as different.
  ''' Otherwise the tab stop lists must match in length and, position by position, in alignment
  ''' value and leader.
  ''' </summary>
  Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean
    If work Is Nothing AndAlso answer Is Nothing Then
      Return True
    End If
    If work Is Nothing OrElse answer Is Nothing Then
      Return False
    End If

    Dim workTabStops = work.Elements(Of TabStop)()
    Dim answerTabStops = answer.Elements(Of TabStop)()

    If workTabStops.Count <> answerTabStops.Count Then
      Return False
    End If

    ' Tab positions themselves are not compared, only alignment and leader.
    For index = 0 To workTabStops.Count - 1
      Dim workStop = workTabStops(index)
      Dim answerStop = answerTabStops(index)

      If Not IsSameVal_OpenXmlSimpleType(workStop.Val, answerStop.Val, Nothing) Then
        Return False
      End If

      If Not IsSameVal_OpenXmlSimpleType(workStop.Leader, answerStop.Leader, Nothing) Then
        Return False
      End If
    Next

    Return True
  End Function

End Class
