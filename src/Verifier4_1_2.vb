Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingShape
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Vml
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Linq
Imports System.Text.RegularExpressions

''' <summary>
''' Checks the chain in both forms a shape is saved in: the drawing text box link ids and the
''' VML mso-next-textbox reference.
''' </summary>
Public Class Verifier4_1_2
    Inherits AbstractWordprocessingDocumentVerifier


    ''' <summary>
    ''' 2段落目以降のテキストボックスが連結テキストボックスになっていること
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' 図形の抽出
        Dim alternateContents As IEnumerable(Of AlternateContent) = WorkDocument.Body.Descendants(Of AlternateContent)()

        ' 図形の数が足りない場合、不正解
        If alternateContents.Count() < 2 Then
            Return False
        End If

        ' 1段落目のテキストボックス: linked-textbox
        Dim firstLinkedTextBox As LinkedTextBox = _
            alternateContents(0).Descendants(Of LinkedTextBox)().FirstOrDefault()

        ' 2段落目のテキストボックス: textbox-info-2
        Dim secondTextBoxInfo As TextBoxInfo2 = _
            alternateContents(1).Descendants(Of TextBoxInfo2)().FirstOrDefault()

        ' linked-textbox の Id と textbox-info-2 の Id が一致しない場合、不正解
        If firstLinkedTextBox Is Nothing OrElse secondTextBoxInfo Is Nothing OrElse secondTextBoxInfo.Id Is Nothing OrElse _
            Not firstLinkedTextBox.Id.Value.Equals(secondTextBoxInfo.Id.Value) Then
            Return False
        End If

        ' 2段落目の図形: roundRectangle
        Dim roundRectangle2 As RoundRectangle = _
            alternateContents(1).Descendants(Of RoundRectangle)().FirstOrDefault()

        ' 1段落目の図形: roundRectangle
        Dim roundRectangle1 As RoundRectangle = _
            alternateContents(0).Descendants(Of RoundRectangle)().FirstOrDefault()

        ' The VML fallback of the box holding the text (the second shape, whose text-box id the
        ' first shape links to) must name the first shape's id as its next text box.
        Dim roundRectangle2ID As String = roundRectangle2.Id.Value

        ' roundrect2のtextboxを取得する
        Dim roundRectangle2TextBox As DocumentFormat.OpenXml.Vml.TextBox = _
            roundRectangle2.Elements(Of DocumentFormat.OpenXml.Vml.TextBox)().FirstOrDefault()

        ' roundrect2のtextboxが取得できない場合、不正解
        If roundRectangle2TextBox Is Nothing Then
            Return False
        End If

        Dim roundRectangle2TextBoxStyle As String = roundRectangle2TextBox.Style.Value

        ' mso-next-textboxの値を取得する
        Dim m As Match = Regex.Match(roundRectangle2TextBoxStyle, "mso-next-textbox:#(?<msonexttextbox>[^;]*)[;]?")
        Dim nextTextBoxStyleID As String = m.Groups("msonexttextbox").Value

        Dim roundRectangle1ID As String = roundRectangle1.Id.Value

        ' Ordinal, case-sensitive comparison with the id of the shape that follows.
        If Not nextTextBoxStyleID.Equals(roundRectangle1ID) Then
            Return False
        End If

        Return True
    End Function

End Class
