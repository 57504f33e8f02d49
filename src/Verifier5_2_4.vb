' Checks the editing-restriction settings of the work document. No latent style exception may
' carry a Locked attribute, AutoFormatOverride, StyleLockThemesPart and DocumentProtection must be
' absent, StyleLockStylesPart must be present, and settings must contain TrackRevisions. Each
' check returns False at its first failure.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier5_2_4
	Inherits AbstractWordprocessingDocumentVerifier

	Protected Overrides Function VerifyInner() As Boolean

		'Word2007で 「空欄のままにしておく」オプション
		Dim docPro As DocumentProtection = WorkDocument.Settings.DocumentProtection


		'スタイル指定での保護されないすべての変更の制限 を確認
		Dim styles = Me.WorkDocument.StyleDefinitionsPart.Styles
		' A single latent style exception with Locked set is enough to fail, and the loop stops at
		' that first one.
		For Each lsdException As LatentStyleExceptionInfo In styles.LatentStyles
			If Not lsdException.Locked Is Nothing Then
				Return False
			End If
		Next

		'Table の自動書式設定の適用 を確認する
		If Not (Me.WorkDocument.Settings.AutoFormatOverride Is Nothing) Then
			Return False
		End If

		'テーマ を確認する
		If Not (Me.WorkDocument.Settings.StyleLockThemesPart Is Nothing) Then
			Return False
		End If

		'クイックスタイルセット を確認する
		If (Me.WorkDocument.Settings.StyleLockStylesPart Is Nothing) Then
			Return False
		End If

		'Word2003以降で　文書の保護」および「パスワード
		If Not (Me.WorkDocument.Settings.DocumentProtection Is Nothing) Then
			Return False
		End If

		'追跡可能な変更を有効にする
		Dim settings As Settings
		settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
		If settings Is Nothing Then Return False


		Dim r As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault
		If r Is Nothing Then Return False


		Return True

	End Function

End Class
