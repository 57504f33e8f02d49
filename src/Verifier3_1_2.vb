' Checks the work document's タイトル style against the answer document's style of the same name and
' returns False at the first mismatch. Type, BasedOn, LinkedStyle and UIPriority must match the
' answer. The top and bottom borders must exist with the answer's colors, and left and right
' borders must be absent. UnhideWhenUsed and PrimaryStyle must also be absent, the run properties
' must match as XML text, and the style must pass IsUsedStyle in the work document.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier3_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "タイトル"

    Protected Overrides Function VerifyInner() As Boolean

        Dim WorkStyle As Style
        WorkStyle = WorkDocument.GetStyleByName(TargetStyleName)
        If WorkStyle Is Nothing Then
            Return False
        End If

        Dim AnswerStyle As Style
        AnswerStyle = AnswerDocument.GetStyleByName(TargetStyleName)

        'スタイルの種類が同じであること
        If IsSameVal_OpenXmlSimpleType(WorkStyle.Type, AnswerStyle.Type, Nothing) = False Then
            Return False
        End If

        'スタイルBasedOnが同じであること
        If IsSameVal_OpenXmlLeafElement(Of BasedOn)(WorkStyle.BasedOn, AnswerStyle.BasedOn) = False Then
            Return False
        End If

        ' スタイルLinkが同じであること
        If IsSameVal_OpenXmlLeafElement(Of LinkedStyle)(WorkStyle.LinkedStyle, AnswerStyle.LinkedStyle) = False Then
            Return False
        End If

        ' スタイルUIPriorityが同じであること
        If IsSameVal_OpenXmlLeafElement(Of UIPriority)(WorkStyle.UIPriority, AnswerStyle.UIPriority) = False Then
            Return False
        End If

        ' スタイル段落書式の上罫線、下罫線両方とも二重罫線であること
        ' (ここでは値覚は行わず、罫線が存在していることの検証と色の一致検証を行う)
        If WorkStyle.StyleParagraphProperties?.ParagraphBorders?.TopBorder Is Nothing OrElse _
                WorkStyle.StyleParagraphProperties.ParagraphBorders.BottomBorder Is Nothing Then
            Return False
        End If
        ' The null-conditional chain above makes a style with no paragraph properties, borders or
        ' top border fail instead of throwing, so the work-side accesses below need no further
        ' checks.
        If IsSameVal_OpenXmlSimpleType( _
                        WorkStyle.StyleParagraphProperties.ParagraphBorders.TopBorder.Color, _
                        AnswerStyle.StyleParagraphProperties.ParagraphBorders.TopBorder.Color, _
                        Nothing) = False Then
            Return False
        End If
        ' The answer's top and bottom border elements, and the paragraph properties holding them,
        ' must exist for these casts and Color reads.
        If IsSameVal_OpenXmlSimpleType( _
                        WorkStyle.StyleParagraphProperties.ParagraphBorders.BottomBorder.Color, _
                        AnswerStyle.StyleParagraphProperties.ParagraphBorders.BottomBorder.Color, _
                        Nothing) = False Then
            Return False
        End If
        ' Only top and bottom borders are allowed; a left or right border element fails whatever
        ' its values.
        If WorkStyle.StyleParagraphProperties.ParagraphBorders.RightBorder IsNot Nothing Then
            Return False
        End If
        If WorkStyle.StyleParagraphProperties.ParagraphBorders.LeftBorder IsNot Nothing Then
            Return False
        End If

        ' 優先して表示しない設定が無いこと
        If WorkStyle.UnhideWhenUsed IsNot Nothing Then
            ' The element's presence alone fails, here and at PrimaryStyle below, even when its
            ' value is off.
            Return False
        End If

        ' スタイルの「クイックスタイルに表示する」がオフになっていること
        If WorkStyle.PrimaryStyle IsNot Nothing Then
            Return False
        End If

        ' スタイルのフォント設定が行われていること
        If WorkStyle.StyleRunProperties.OuterXml.Equals(AnswerStyle.StyleRunProperties.OuterXml) = False Then
            ' This is an exact string comparison, so a different child order or an extra empty
            ' element fails even when the formatting is equivalent.
            Return False
        End If

        If Me.IsUsedStyle(WorkDocument, WorkStyle, Nothing) = False Then
            Return False
        End If

        Return True

    End Function

End Class
