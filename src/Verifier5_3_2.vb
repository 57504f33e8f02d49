' Checks paragraph flow options around the first table in the work document. The body element just
' before the table must have KeepNext set. In every row, the first paragraph properties of the
' first cell must set KeepNext and leave KeepLines, PageBreakBefore and WidowControl unset. The
' TrackRevisions requirement applies only in EditModeJudge mode.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier5_3_2
	Inherits AbstractWordprocessingDocumentVerifier

	Protected Overrides Function VerifyInner() As Boolean

		'　表を選択する
		Dim w As Table = Me.WorkDocument.GetTables()(0)

		'　表の前の段落を選択する
		Dim index As Integer = Me.WorkDocument.Body.ChildElements.IndexOf(w)
		' The preceding element is found by position in Body.ChildElements, so index - 1 requires
		' that the table is not the first body child.
		Dim wpre As Paragraph = Me.WorkDocument.Body.ChildElements(index - 1)

		'　「表の前で改行しない」 を設定する
		Dim wpreP As ParagraphProperties = wpre.ParagraphProperties
		If wpreP Is Nothing Then Return False
		If wpreP.KeepNext Is Nothing Then Return False

		'すべての列見出し行を「タイトルの行のすべてのセルをヘッダー行に繰り返す」に設定する
		For Each row As TableRow In w.Elements(Of TableRow)()

			' Only the first cell of each row is inspected, and only its first
			' ParagraphProperties, so other cells and paragraphs may differ.
			Dim cell As TableCell = row.Elements(Of TableCell)()(0)
			Dim cellP As ParagraphProperties = cell.Descendants(Of ParagraphProperties).FirstOrDefault

			'すべての列見出し行の書式を次の設定にする
			' 1. 行を次の行と同じページに収める＝OFF
			' 2. 段落区切りを残す＝ON
			' 3. 先頭行のみ残す、末尾行のみ残す＝OFF

			If cellP.KeepNext Is Nothing Then Return False

			' These three elements must be absent entirely, because an element written with an
			' explicit off value is still non-Nothing and fails.
			If Not cellP.KeepLines Is Nothing Then Return False
			If Not cellP.PageBreakBefore Is Nothing Then Return False
			If Not cellP.WidowControl Is Nothing Then Return False

		Next

		'取り消し証跡が残っていないことを確認する
		Dim settings As Settings
		settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
		If settings Is Nothing Then Return False


		' 変更履歴が残っていないことを確認する ラジオボタン操作
		Dim r As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault

		If TestManager.Instance.CurrentTestContent.TestMode = TestMode.EditModeJudge Then
			If (r Is Nothing) Then Return False
		End If

		Return True

	End Function

End Class
