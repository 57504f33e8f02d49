' Checks that two text boxes are linked. In the work body, the first drawing must carry a
' LinkedTextBox and no content of its own. The second must carry a TextBoxInfo2 whose Id equals
' the link's Id. The code then finds the AlternateContent containing a given text fragment and
' requires its VML fallback text box to have exactly the style in TargetTextboxStyle.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2010.Word
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingShape
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' This is the link as written in the legacy VML fallback, compared with exact string equality
    ''' against the text box's style.
    ''' </summary>
    Private Const TargetTextboxStyle As String = "mso-next-textbox:#楕円 3"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workRootDrawings = WorkDocument.Body.Descendants(Of Wordprocessing.Drawing)

        ' At least three drawings are required, though only the first two are examined. Drawings
        ' are taken in document order.
        If workRootDrawings.Count < 3 Then
            Return False
        End If

        Dim workPacketDrawing = workRootDrawings(0)
        Dim workBoxDrawing = workRootDrawings(1)
        Dim answerRootDrawings = AnswerDocument.Body.Descendants(Of Wordprocessing.Drawing)
        Dim answerPacketDrawing = answerRootDrawings(0)
        Dim answerBoxDrawing = answerRootDrawings(1)

        Dim workPacketShapeInfo = workPacketDrawing.Descendants(Of LinkedTextBox).FirstOrDefault()

        If workPacketShapeInfo Is Nothing Then
            Return False
        End If

        Dim answerPacketShapeInfo = answerPacketDrawing.Descendants(Of LinkedTextBox).FirstOrDefault()
        Dim workPacketContent = workPacketDrawing.Descendants(Of TextBoxContent).FirstOrDefault()

        ' The linked box's text flows from the other box, so text content of its own fails the
        ' check.
        If Not workPacketContent Is Nothing Then
            Return False
        End If

        Dim answerPacketContent = answerPacketDrawing.Descendants(Of TextBoxContent).FirstOrDefault()
        Dim workBoxShapeInfo = workBoxDrawing.Descendants(Of TextBoxInfo2).FirstOrDefault()

        If workBoxShapeInfo Is Nothing Then
            Return False
        End If

        Dim answerBoxShapeInfo = answerBoxDrawing.Descendants(Of TextBoxInfo2).FirstOrDefault()

        ' Matching Ids tie the link to the source box: for example, a LinkedTextBox Id of 1 needs
        ' a TextBoxInfo2 Id of 1.
        If Not workPacketShapeInfo.Id.Value.Equals(workBoxShapeInfo.Id.Value) Then
            Return False
        End If

        '#615
        Dim node As AlternateContent = Nothing
        ' The first AlternateContent whose text contains the fragment is used. Later matches are
        ' ignored.
        For Each it In WorkDocument.Body.Descendants(Of AlternateContent)
            If it.InnerText.Contains("フに使用できる機種") Then
                node = it
                Exit For
            End If
        Next
        If node Is Nothing Then
            Return False
        End If

        Dim fallback = node.Elements(Of AlternateContentFallback).FirstOrDefault()
        Dim textBox = fallback?.Descendants(Of DocumentFormat.OpenXml.Vml.TextBox).FirstOrDefault()
        ' The null-conditional operators make a missing fallback or text box leave textBox as
        ' Nothing, and this test then fails.
        If textBox?.Style Is Nothing OrElse Not textBox.Style.InnerText.Equals(TargetTextboxStyle) Then
            Return False
        End If

        Return True

    End Function

End Class
