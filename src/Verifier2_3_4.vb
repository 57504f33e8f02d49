' Checks the worked document's style named TargetStyleName. Its spacing before, both as an
' absolute value and in lines, must equal the answer style's. It must set no spacing after of
' either kind, and its run properties must contain an Italic element.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_3_4
    Inherits AbstractWordprocessingDocumentVerifier


    Private Const TargetStyleName As String = "heading 2"

    Protected Overrides Function VerifyInner() As Boolean

        Dim workStyle = WorkDocument.GetStyleByName(TargetStyleName)

        If workStyle Is Nothing Then
            Return False
        End If

        Dim answerStyle = AnswerDocument.GetStyleByName(TargetStyleName)

        Dim workStylePPr = workStyle.StyleParagraphProperties

        If workStylePPr Is Nothing Then
            Return False
        End If

        Dim answerStylePPr = answerStyle.StyleParagraphProperties

        ' Following OOXML, Before is in twentieths of a point and BeforeLines in hundredths of a
        ' line, so a BeforeLines of 50 means half a line. Both values must be present and equal.
        Dim workSpacing = workStylePPr.SpacingBetweenLines
        Dim answerSpacing = answerStylePPr.SpacingBetweenLines

        If workSpacing Is Nothing Then
            Return False
        End If

        '前の間隔が一致するか？
        If workSpacing.Before Is Nothing OrElse workSpacing.Before.Value.Equals(answerSpacing.Before.Value) = False Then
            Return False
        End If

        '前の間隔行数が一致するか？
        If workSpacing.BeforeLines Is Nothing OrElse workSpacing.BeforeLines.Value.Equals(answerSpacing.BeforeLines.Value) = False Then
            Return False
        End If

        '後ろの間隔がないことを確認する
        If workSpacing.After IsNot Nothing Then
            Return False
        End If

        If workSpacing.AfterLines IsNot Nothing Then
            Return False
        End If

        Dim workStyleRPr = workStyle.StyleRunProperties

        If workStyleRPr Is Nothing Then
            Return False
        End If

        ' Only the presence of Italic is checked, so an Italic element whose value is off still
        ' passes.
        Dim workStyleItalic = workStyleRPr.Italic

        If workStyleItalic Is Nothing Then
            Return False
        End If

        Return True
    End Function


End Class
