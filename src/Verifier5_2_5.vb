' Finds the drawing whose DocProperties name equals TargetDrawingText in both documents. It then
' requires the work drawing's alt-text title and description to equal the answer's, followed by
' the TrackRevisions check on the work settings. GetDrawingByName performs the lookup for either
' document.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports doc = DocumentFormat.OpenXml.Drawing.Wordprocessing
Public Class Verifier5_2_5
	Inherits AbstractWordprocessingDocumentVerifier

	Const TargetDrawingText As String = "図表 5"

	Protected Overrides Function VerifyInner() As Boolean


		Dim wDraw As Drawing = GetDrawingByName(Me.WorkDocument, TargetDrawingText)
		Dim aDraw As Drawing = GetDrawingByName(Me.AnswerDocument, TargetDrawingText)
		If wDraw Is Nothing Then Return False


		'代替テキストのタイトル・説明どちらも修正・変更がされていないこと
		Dim wDocP = wDraw.Descendants(Of doc.DocProperties).FirstOrDefault
		Dim aDocP = aDraw.Descendants(Of doc.DocProperties).FirstOrDefault

		' The shared String.Equals comparison is ordinal and case-sensitive, so any edit to the
		' text, even a change of case, fails.
		If Not String.Equals(CStr(wDocP.Title), CStr(aDocP.Title)) Then Return False
		If Not String.Equals(CStr(wDocP.Description), CStr(aDocP.Description)) Then Return False


		'取り消し証跡が残っていないことを確認する
		Dim settings As Settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
		If settings Is Nothing Then Return False

		Dim r As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault
		If r Is Nothing Then Return False


		Return True
	End Function

	''' <summary>
	''' Returns the first Drawing in body order whose DocProperties Name equals name exactly, or
	''' Nothing when none matches. Drawings without DocProperties are skipped.
	''' </summary>
	Function GetDrawingByName(document As WordprocessingDocument, name As String) As Drawing

		Dim drawings As IEnumerable(Of Drawing) = document.Body.Descendants(Of Drawing)
		Dim targetDrawing As Drawing = Nothing

		For Each Draw In drawings
			Dim docPr = Draw.Descendants(Of doc.DocProperties).FirstOrDefault
			If docPr Is Nothing Then
				Continue For
			End If

			If name.Equals(CStr(docPr.Name)) Then
				targetDrawing = Draw
				' Exit For keeps the first match, so duplicate names resolve to the earliest
				' drawing.
				Exit For
			End If

		Next

		Return targetDrawing
	End Function
End Class
