' Checks a custom style named by TargetStyleName against the answer document. Its type, base
' style, linked style, UI priority and left and right indents must match. First-line indent,
' borders, unhideWhenUsed, run properties and a qFormat value must be absent. Finally, the style
' must not be applied anywhere in the work document, and each check returns False at the first
' difference.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "字下げ"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workStyle As Style = Me.WorkDocument.GetStyleByName(Verifier4_4_4.TargetStyleName)
        If workStyle Is Nothing Then Return False

        Dim answerStyle As Style = Me.AnswerDocument.GetStyleByName(Verifier4_4_4.TargetStyleName)

        'スタイルの種類
        If Not Me.IsSameVal_OpenXmlSimpleType(workStyle.Type, _
                                             answerStyle.Type) Then Return False

        '基準となるスタイル
        If Not Me.IsSameVal_OpenXmlLeafElement(workStyle.BasedOn, _
                                              answerStyle.BasedOn) Then Return False

        ' A qFormat element must exist; together with the later Val check, it must be present but
        ' carry no val attribute.
        If workStyle.PrimaryStyle Is Nothing Then Return False

        'リンクスタイル
        '優先度
        If Not Me.IsSameVal_OpenXmlLeafElement(workStyle.LinkedStyle, _
                                              answerStyle.LinkedStyle) Then Return False
        If Not Me.IsSameVal_OpenXmlLeafElement(workStyle.UIPriority, _
                        answerStyle.UIPriority) Then Return False
        '左インデント
        If Not Me.IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties.Indentation.Left, _
                                             answerStyle.StyleParagraphProperties.Indentation.Left) Then Return False

        '左インデント(文字数)
        If Not Me.IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties.Indentation.LeftChars, _
                                             answerStyle.StyleParagraphProperties.Indentation.LeftChars) Then Return False

        '右インデント
        If Not Me.IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties.Indentation.Right, _
                                             answerStyle.StyleParagraphProperties.Indentation.Right) Then Return False
        ' Right indent is checked both in twips (right) and in character units (rightChars),
        ' mirroring the two left-indent checks above.
        If Not Me.IsSameVal_OpenXmlSimpleType(workStyle.StyleParagraphProperties.Indentation.RightChars, _
                                             answerStyle.StyleParagraphProperties.Indentation.RightChars) Then Return False

        '特殊インデント(最初の行)の設定を変更しない
        If workStyle.StyleParagraphProperties.Indentation.FirstLine IsNot Nothing Then
            ' Any first-line indent in twips fails, whatever its value.
            Return False
        End If

        ' The character-unit form must also be absent, so neither form of first-line indent is
        ' allowed.
        If workStyle.StyleParagraphProperties.Indentation.FirstLineChars IsNot Nothing Then
            Return False
        End If

        '段落の境界線を設定しない
        If workStyle.StyleParagraphProperties.ParagraphBorders IsNot Nothing Then
            Return False
        End If

        ' The work style must not carry unhideWhenUsed.
        If workStyle.UnhideWhenUsed IsNot Nothing Then
            Return False
        End If

        If workStyle.PrimaryStyle.Val IsNot Nothing Then
            Return False
        End If

        ' Any rPr on the style fails, so the style may not add character formatting of its own.
        If workStyle.StyleRunProperties IsNot Nothing Then Return False

        ' Last check: the style must be defined but not applied, so IsUsedStyle returning True for
        ' the work document fails.
        If Me.IsUsedStyle(Me.WorkDocument, workStyle, Nothing) Then Return False

        Return True
    End Function
End Class
