' Checks heading styling in the work document. A style found by the name in TargetStyle must
' exist, and every paragraph found for a TargetTexts entry must use that style's id. Every
' paragraph found for a CheckPointTexts entry must have the same paragraph style id as the
' matching answer paragraph. The revision-tracking requirement applies only when the current test
' runs in EditModeJudge mode.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier5_3_1
	Inherits AbstractWordprocessingDocumentVerifier
	Const TargetStyle As String = "heading 3"
	''' <summary>
	''' Each entry is looked up on its own, and the loop below returns False at the first entry
	''' whose paragraph is not styled with TargetStyle.
	''' </summary>
	Shared ReadOnly TargetTexts As New List(Of String) From {"出来高", "出来高10位占有率", "取組高",
											   "売買代金", "値付率", "配当利回り",
											   "株価収益率（", "株価純資産倍率（", "株価キャッシュフロー倍率（"}

	Shared ReadOnly CheckPointTexts As New List(Of String) From {"株式投資入門", "株式とは", "国内の市場",
													"外国株式", "売買の単位", "株の取引",
													"指標"}


	Protected Overrides Function VerifyInner() As Boolean

		'　スタイル【heading 3】というスタイルが新しく作成されていることを確認
		Dim style = Me.WorkDocument.GetStyle(TargetStyle)
		If style Is Nothing Then Return False

		'	テキスト「出来高」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「出来高10位占有率」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「取組高」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「売買代金」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「値付率」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「配当利回り」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「株価収益率（」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「株価純資産倍率（」の属する段落が「heading 3」に設定されていることを確認
		'	テキスト「株価キャッシュフロー倍率（」の属する段落が「heading 3」に設定されていることを確認
		For Each text As String In TargetTexts

			' The first flag here is True but False in the CheckPointTexts loop. A paragraph that
			' is missing, or that has no ParagraphProperties or no ParagraphStyleId, fails.
			Dim Wpar = Me.WorkDocument.GetParagraph(text, True, False, True)
			If Wpar Is Nothing Then Return False
			Dim WparaProperty As ParagraphProperties = Wpar.ParagraphProperties
			If WparaProperty Is Nothing Then Return False
			Dim WparaStyleId As ParagraphStyleId = WparaProperty.ParagraphStyleId
			If WparaStyleId Is Nothing Then Return False

			' The style id, not the display name, is compared, so the check holds whatever id the
			' style named by TargetStyle carries.
			If Not (IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue)(WparaStyleId.Val, style.StyleId, Nothing)) Then Return False

		Next


		'テキスト「株式投資入門」の属する段落が「標準」に設定されていることを確認
		'テキスト「株式とは」の属する段落が「標準」に設定されていることを確認
		'テキスト「国内の市場」の属する段落が「標準」に設定されていることを確認
		'テキスト「外国株式」の属する段落が「標準」に設定されていることを確認
		'テキスト「売買の単位」の属する段落が「標準」に設定されていることを確認
		'テキスト「株の取引」の属する段落が「標準」に設定されていることを確認
		'テキスト「指標」の属する段落が「標準」に設定されていることを確認


		For Each text As String In CheckPointTexts

			Dim Wpar = Me.WorkDocument.GetParagraph(text, False, False, True)
			If Wpar Is Nothing Then Return False
			Dim Apar = Me.AnswerDocument.GetParagraph(text, False, False, True)
			Dim WparaProperty As ParagraphProperties = Wpar.ParagraphProperties
			If WparaProperty Is Nothing Then Return False
			Dim AparaProperty As ParagraphProperties = Apar.ParagraphProperties

			' Style ids are compared with the answer rather than with a fixed value, so these
			' paragraphs must keep exactly the style the answer gives them.
			If Not IsSameVal_OpenXmlLeafElement(Of ParagraphStyleId)(WparaProperty.ParagraphStyleId, AparaProperty.ParagraphStyleId) Then Return False

		Next

		'変更履歴が残っていないことを確認する ラジオボタン操作
		Dim settings As Settings
		settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
		If settings Is Nothing Then Return False


		Dim r As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault

		' Outside EditModeJudge a missing TrackRevisions is tolerated, but settings must still be
		' present.
		If TestManager.Instance.CurrentTestContent.TestMode = TestMode.EditModeJudge Then
			If (r Is Nothing) Then Return False
		End If
		Return True

	End Function

End Class
