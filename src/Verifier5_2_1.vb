' Compares one target paragraph in the work document with the same paragraph in the answer
' document. It checks run formatting, paragraph indentation and alignment, and the previous
' formatting held in a tracked change. Both paragraphs are found with the same text and search
' flags, and the first RunProperties and ParagraphProperties of each are then compared child by
' child. Passing also requires the work document's settings to contain a TrackRevisions element,
' and the first mismatch or missing part returns False.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier5_2_1
	Inherits AbstractWordprocessingDocumentVerifier
	Const TargetText As String = "※タオル、持ち帰り容器はご用意ください。"


	Protected Overrides Function VerifyInner() As Boolean


		' Both documents are searched with identical arguments so that w and a refer to
		' corresponding paragraphs, and only the first RunProperties of each is used below.
		Dim w As Paragraph = Me.WorkDocument.GetParagraph(TargetText, False, False, True)
		Dim a As Paragraph = Me.AnswerDocument.GetParagraph(TargetText, False, False, True)
		Dim w_rPr As RunProperties = w.Descendants(Of RunProperties).FirstOrDefault
		Dim a_rPr As RunProperties = a.Descendants(Of RunProperties).FirstOrDefault

		'「※タオル、持ち帰り容器はご用意ください。」の文字列があることを確認
		If Not w.Descendants(Of Run).Count = 1 Then Return False
		'フォントの太字、フォントサイズ、斜体、下線を確認。（４つ）
		If Not IsSameVal_OpenXmlLeafElement(Of Bold)(w_rPr.GetFirstChild(Of Bold), a_rPr.GetFirstChild(Of Bold)) Then Return False
		If Not IsSameVal_OpenXmlLeafElement(Of FontSize)(w_rPr.GetFirstChild(Of FontSize), a_rPr.GetFirstChild(Of FontSize)) Then Return False
		' Italic and underline are not compared with the answer, so their mere presence in the
		' work run fails the check.
		If Not w_rPr.GetFirstChild(Of Italic) Is Nothing Then Return False
		If Not w_rPr.GetFirstChild(Of Underline) Is Nothing Then Return False

		Dim wPPr As ParagraphProperties = w.Descendants(Of ParagraphProperties).FirstOrDefault
		Dim aPPr As ParagraphProperties = a.Descendants(Of ParagraphProperties).FirstOrDefault
		If Not IsSameVal_OpenXmlLeafElement(Of Indentation)(wPPr.GetFirstChild(Of Indentation), aPPr.GetFirstChild(Of Indentation)) Then Return False
		If Not IsSameVal_OpenXmlLeafElement(Of Justification)(wPPr.GetFirstChild(Of Justification), aPPr.GetFirstChild(Of Justification)) Then Return False


		'未書式设置のデータを用意する
		Dim w_rPr_P As PreviousRunProperties = w_rPr.Descendants(Of RunPropertiesChange).FirstOrDefault?.Descendants(Of PreviousRunProperties).FirstOrDefault
		' The work run must carry a RunPropertiesChange holding PreviousRunProperties. The
		' null-conditional lets a run without that change reach this test and fail instead of
		' throwing.
		If w_rPr_P Is Nothing Then Return False
		Dim a_rPr_P As PreviousRunProperties = a_rPr.Descendants(Of RunPropertiesChange).FirstOrDefault.Descendants(Of PreviousRunProperties).FirstOrDefault

		If Not IsSameVal_OpenXmlLeafElement(Of FontSize)(w_rPr_P.GetFirstChild(Of FontSize), a_rPr_P.GetFirstChild(Of FontSize)) Then Return False
		If Not IsSameVal_OpenXmlLeafElement(Of RunFonts)(w_rPr_P.GetFirstChild(Of RunFonts), a_rPr_P.GetFirstChild(Of RunFonts)) Then Return False

		' The ParagraphPropertiesExtended under the first ParagraphProperties must exist, and its
		' indentation and justification must match the answer's.
		Dim w_pPr_P As ParagraphPropertiesExtended = w.Descendants(Of ParagraphProperties).FirstOrDefault.Descendants(Of ParagraphPropertiesExtended).FirstOrDefault
		If w_pPr_P Is Nothing Then Return False
		Dim a_pPr_P As ParagraphPropertiesExtended = a.Descendants(Of ParagraphProperties).FirstOrDefault.Descendants(Of ParagraphPropertiesExtended).FirstOrDefault

		If Not IsSameVal_OpenXmlLeafElement(Of Indentation)(w_pPr_P.GetFirstChild(Of Indentation), a_pPr_P.GetFirstChild(Of Indentation)) Then Return False
		If Not IsSameVal_OpenXmlLeafElement(Of Justification)(w_pPr_P.GetFirstChild(Of Justification), a_pPr_P.GetFirstChild(Of Justification)) Then Return False

		'取り消し証跡が残っていないことを確認する
		Dim settings As Settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
		If settings Is Nothing Then Return False

		Dim r As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault
		' Only the presence of TrackRevisions in settings is tested, not its value.
		If r Is Nothing Then Return False

		Return True

	End Function

End Class
