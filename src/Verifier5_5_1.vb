' Checks whether the work document's default font and paragraph settings match those of the answer
' document. Both documents' style parts are read from their document defaults (docDefaults). The
' default run font attributes and the default line spacing are compared pair by pair. The default
' alignment is checked only on the work side. The first mismatch returns False.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_1
   Inherits AbstractWordprocessingDocumentVerifier

   ''' <summary>
   ''' Runs a fixed sequence of early-return checks and returns True only if every one passes.
   ''' </summary>
   Protected Overrides Function VerifyInner() As Boolean

      ' 文書の既定のフォントの設定をする。
      Dim WorkStyles As Styles = WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
      Dim WorkDocDefaults As docDefaults = WorkStyles.DocDefaults
      Dim WorkDefaultRunProps As RunPropertiesDefault = WorkDocDefaults.RunPropertiesDefault
      ' Without default run properties there is no base style whose fonts could be compared, so
      ' the work document fails here.
      If WorkDefaultRunProps Is Nothing Then
         Return False
      End If
      ' This base style holds the RunFonts element that all four font comparisons below read.
      Dim WorkDefaultBaseStyle As RunPropertiesBaseStyle = WorkDefaultRunProps.RunPropertiesBaseStyle
      Dim WorkDefaultPara As ParagraphPropertiesDefault = WorkDocDefaults.ParagraphPropertiesDefault

      ' Only the first Justification under the default paragraph properties is examined. When none
      ' exists, no default alignment is set and this check passes.
      Dim WorkJustification As Justification = WorkDefaultPara.Descendants(Of Justification).FirstOrDefault()
      If WorkJustification IsNot Nothing Then
         ' A Distribute default fails whatever the answer document contains, because the answer
         ' side's alignment is never read.
         If WorkJustification.Val.Value.Equals(JustificationValues.Distribute) Then
            Return False
         End If
      End If

      '「フォント」の設定
      Dim AnswerStyles As Styles = AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
      Dim AnswerDocDefaults As docDefaults = AnswerStyles.DocDefaults
      Dim AnswerDefaultRunProps As RunPropertiesDefault = AnswerDocDefaults.RunPropertiesDefault
      Dim AnswerDefaultBaseStyle As RunPropertiesBaseStyle = AnswerDefaultRunProps.RunPropertiesBaseStyle

      '日本語用フォント
      If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(WorkDefaultBaseStyle.RunFonts.EastAsia, AnswerDefaultBaseStyle.RunFonts.EastAsia) Then
         Return False
      End If

      '英数字用フォント
      If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(WorkDefaultBaseStyle.RunFonts.Ascii, AnswerDefaultBaseStyle.RunFonts.Ascii) Then
         Return False
      End If
      '英数字用フォント（テーマ）
      If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(WorkDefaultBaseStyle.RunFonts.HighAnsiTheme, AnswerDefaultBaseStyle.RunFonts.HighAnsiTheme) Then
         Return False
      End If

      '複雑な文字列用フォント（テーマ）
      If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of ThemeFontValues))(WorkDefaultBaseStyle.RunFonts.ComplexScriptTheme, AnswerDefaultBaseStyle.RunFonts.ComplexScriptTheme) Then
         Return False
      End If

      ' 線間隔＝ 1.5
      Dim workdefaultSpacing As SpacingBetweenLines = WorkDocDefaults.ParagraphPropertiesDefault.Descendants(Of SpacingBetweenLines)().FirstOrDefault()
      Dim answerdefaultSpacing As SpacingBetweenLines = AnswerDocDefaults.ParagraphPropertiesDefault.Descendants(Of SpacingBetweenLines)().FirstOrDefault()
      If Not IsSameVal_OpenXmlSimpleType(Of StringValue)(workdefaultSpacing?.Line, answerdefaultSpacing.Line) Then
         Return False
      End If
      ' 段落間隔＝１行 
      If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of LineSpacingRuleValues))(workdefaultSpacing?.LineRule, answerdefaultSpacing.LineRule) Then
         Return False
      End If
      Return True
   End Function

End Class
