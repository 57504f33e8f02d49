' Compares the Title style between the work and answer documents. The work style must have bold
' set and the same font size element as the answer, and it must have no underline or italic.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const StyleName As String = "Title"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workTitleStyle As Style = Me.WorkDocument.GetStyleByName(StyleName)
        Dim answerTitleStyle As Style = Me.AnswerDocument.GetStyleByName(StyleName)

        ' Only run properties on the style itself are checked, not those it would inherit from a
        ' base style.
        Dim workStyleRunProperties As StyleRunProperties = workTitleStyle.StyleRunProperties
        Dim answerStyleRunProperties As StyleRunProperties = answerTitleStyle.StyleRunProperties

        '太字を設定する
        If workStyleRunProperties.Bold Is Nothing Then Return False
        '文字のサイズ
        If Not Me.IsSameVal_OpenXmlLeafElement(workStyleRunProperties.FontSize, answerStyleRunProperties.FontSize) Then Return False
        '下線を設定しない
        If workStyleRunProperties.Underline IsNot Nothing Then Return False
        '斜体を設定しない
        If workStyleRunProperties.Italic IsNot Nothing Then Return False

        Return True
    End Function

End Class
