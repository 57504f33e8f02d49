' Compares the theme font scheme of the work document with that of the answer document, starting
' with the scheme name and then the Latin and East Asian typefaces of the major and minor fonts. A
' missing work theme, theme elements, major font or minor font returns False. The method ends with
' the same TrackRevisions requirement as the other verifiers.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier5_2_2
	Inherits AbstractWordprocessingDocumentVerifier

	Protected Overrides Function VerifyInner() As Boolean

		Dim wTheme As DocumentFormat.OpenXml.Drawing.Theme = Me.WorkDocument.Document.MainDocumentPart.ThemePart.Theme
		If wTheme Is Nothing Then Return False

		Dim wThemeElements As DocumentFormat.OpenXml.Drawing.ThemeElements = wTheme.ThemeElements
		If wThemeElements Is Nothing Then Return False

		Dim aTheme As DocumentFormat.OpenXml.Drawing.Theme = Me.AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
		Dim aThemeElements As DocumentFormat.OpenXml.Drawing.ThemeElements = aTheme.ThemeElements

		Dim wfS As DocumentFormat.OpenXml.Drawing.FontScheme = wThemeElements.FontScheme
		Dim afS As DocumentFormat.OpenXml.Drawing.FontScheme = aThemeElements.FontScheme

		' The scheme name is compared first, so a different font scheme fails before any typeface
		' is read.
		If Not (IsSameVal_OpenXmlSimpleType(Of DocumentFormat.OpenXml.StringValue)(wfS.Name, afS.Name, Nothing)) Then Return False

		Dim wMajF As DocumentFormat.OpenXml.Drawing.MajorFont = wfS.MajorFont
		Dim aMajF As DocumentFormat.OpenXml.Drawing.MajorFont = afS.MajorFont

		If wMajF Is Nothing Then Return False
		' Only the Latin and East Asian typefaces are compared; other font slots in the scheme are
		' not checked.
		If Not IsSameValue(wMajF.LatinFont.Typeface, aMajF.LatinFont.Typeface) Then Return False
		If Not IsSameValue(wMajF.EastAsianFont.Typeface, aMajF.EastAsianFont.Typeface) Then Return False

		Dim wMinF As DocumentFormat.OpenXml.Drawing.MinorFont = wfS.MinorFont
		Dim aMinF As DocumentFormat.OpenXml.Drawing.MinorFont = aThemeElements.FontScheme.MinorFont

		If wMinF Is Nothing Then Return False
		If Not IsSameValue(wMinF.LatinFont.Typeface, aMinF.LatinFont.Typeface) Then Return False
		If Not IsSameValue(wMinF.EastAsianFont.Typeface, aMinF.EastAsianFont.Typeface) Then Return False


		'取り消し証跡が残っていないことを確認する
		Dim settings As Settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
		If settings Is Nothing Then Return False

		Dim r As TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault
		' Fails when the work settings lack a TrackRevisions element.
		If r Is Nothing Then Return False

		Return True
	End Function

End Class
