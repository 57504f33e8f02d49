' Looks up the style named by TargetStyleName in both the work and answer documents and compares
' them. The work style passes only when its type, basedOn, link and UI priority agree with the
' answer's, it meets the flag rules below, and its paragraph properties equal the answer's. It
' must also not be reported as used by IsUsedStyle in the work document.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' スタイルセットを作成できることを検証します
''' </summary>
Public Class Verifier3_5_4 : Inherits AbstractWordprocessingDocumentVerifier

  Private Const TargetStyleName As String = "ハイライト"

  ''' <summary>
  ''' 検証の本体を実行します。
  ''' </summary>
  ''' <returns>検証結果がOKの場合に true、検証結果がNGの場合は false を返します。</returns>
  Protected Overrides Function VerifyInner() As Boolean

    Dim style = WorkDocument.GetStyleByName(TargetStyleName)
    If style Is Nothing Then
      Return False
    End If
    ' The answer style is expected to exist. Only the work style is checked for Nothing.
    Dim answer = AnswerDocument.GetStyleByName(TargetStyleName)

    If Not IsSameVal_OpenXmlSimpleType(style.Type, answer.Type, Nothing) Then
      Return False
    End If

    If Not IsSameVal_OpenXmlLeafElement(style.BasedOn, answer.BasedOn) Then
      Return False
    End If

    If Not IsSameVal_OpenXmlLeafElement(style.LinkedStyle, answer.LinkedStyle) Then
      Return False
    End If

    If Not IsSameVal_OpenXmlLeafElement(style.UIPriority, answer.UIPriority) Then
      Return False
    End If

    ' The learner's style must not set unhideWhenUsed or its own run formatting. It must have a
    ' qFormat, and one without val.
    If style.UnhideWhenUsed IsNot Nothing Then
      Return False
    End If

    If style.PrimaryStyle Is Nothing OrElse style.PrimaryStyle.Val IsNot Nothing Then
      Return False
    End If

    If style.StyleRunProperties IsNot Nothing Then
      Return False
    End If

    ' The comparison is on the OuterXml text, so a different attribute order or an extra child
    ' makes the two styles differ even when they format alike.
    If style.StyleParagraphProperties Is Nothing OrElse Not style.StyleParagraphProperties.OuterXml.Equals(answer.StyleParagraphProperties.OuterXml) Then
      Return False
    End If

    ' A style that is already applied in the work document fails the check.
    If IsUsedStyle(WorkDocument, style, Nothing) Then
      Return False
    End If

    Return True
  End Function

End Class
