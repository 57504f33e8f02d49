' Passes when the theme file named by SubDocFileName exists at the path that
' FileUtility.ResourceFileInDocument returns for it, and when the work document's settings contain
' a TrackRevisions element.
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier5_2_3
	Inherits AbstractWordprocessingDocumentVerifier

	Const SubDocFileName As String = "イベント.thmx"

	Protected Overrides Function VerifyInner() As Boolean

		'テーマファイルの存在を確認する
		Dim resFile As FileInfo = FileUtility.ResourceFileInDocument(New FileInfo(SubDocFileName))
		' Only the file's existence is tested, and its contents are not opened.
		If Not resFile.Exists Then Return False


		'取り消し証跡が残っていないことを確認する
		Dim settings As DocumentFormat.OpenXml.Wordprocessing.Settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
		If settings Is Nothing Then Return False

		Dim r As DocumentFormat.OpenXml.Wordprocessing.TrackRevisions = settings.Elements(Of DocumentFormat.OpenXml.Wordprocessing.TrackRevisions).FirstOrDefault
		If r Is Nothing Then Return False

		Return True
	End Function

End Class
