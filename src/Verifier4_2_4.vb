' Checks a worked wordprocessing document against an answer document by comparing theme colors and
' page border colors. VerifyInner reads the work document's theme and returns False when the theme
' or its theme elements are absent. It then compares the color scheme name and each color slot
' with the answer theme. Last, it compares the four page border colors of the first section
' properties found in each body. Every check returns False on its first mismatch, so they run in
' order and True means all of them agreed.
Imports System.Linq
Imports DocumentFormat.OpenXml.Drawing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' ThemePart is dereferenced directly, so the work document must contain a theme part
        ' before the null check below can be reached.
        Dim workTheme = Me.WorkDocument.Document.MainDocumentPart.ThemePart.Theme

        If workTheme Is Nothing Then Return False

        Dim workThemeElement = workTheme.ThemeElements

        If workThemeElement Is Nothing Then Return False

        ' The answer side is read without null checks, so the answer document must carry a theme
        ' with theme elements and every slot compared below.
        Dim answerThemeElement = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme.ThemeElements

        ' 色に対する編集チェック
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Name, answerThemeElement.ColorScheme.Name, Nothing) Then Return False
        ' Dark1 passes only when it holds no RGB hex color model, so the slot must use another
        ' color model; its value itself is not compared.
        If workThemeElement.ColorScheme.Dark1Color.RgbColorModelHex IsNot Nothing Then Return False
        ' Dark2, Light2, the six accents and both hyperlink slots are compared as RGB hex values,
        ' so both documents must store these slots in the hex model; a slot held in another model
        ' has no RgbColorModelHex to read.
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Dark2Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Dark2Color.RgbColorModelHex.Val, Nothing) Then Return False
        ' Light1 alone is compared through its system color value rather than an RGB hex value.
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Light1Color.SystemColor.Val, answerThemeElement.ColorScheme.Light1Color.SystemColor.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Light2Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Light2Color.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent1Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Accent1Color.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent2Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Accent2Color.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent3Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Accent3Color.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent4Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Accent4Color.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent5Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Accent5Color.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Accent6Color.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Accent6Color.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.Hyperlink.RgbColorModelHex.Val, answerThemeElement.ColorScheme.Hyperlink.RgbColorModelHex.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workThemeElement.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, answerThemeElement.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, Nothing) Then Return False

        ' ページ罫線
        Dim workBorders = Me.WorkDocument.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.SectionProperties)().FirstOrDefault().Descendants(Of DocumentFormat.OpenXml.Wordprocessing.PageBorders)().FirstOrDefault()
        ' Only the first SectionProperties in each body is consulted, and within it only the first
        ' PageBorders, so borders set in later sections are ignored; both chains must resolve,
        ' since they are not null-checked.
        Dim answerBorders = Me.AnswerDocument.Body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.SectionProperties)().FirstOrDefault().Descendants(Of DocumentFormat.OpenXml.Wordprocessing.PageBorders)().FirstOrDefault()
        ' Only the color attribute of each of the four borders is compared, so border style, width
        ' and spacing may differ freely.
        If Not Me.IsSameVal_OpenXmlSimpleType(workBorders.TopBorder.Color, answerBorders.TopBorder.Color, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workBorders.BottomBorder.Color, answerBorders.BottomBorder.Color, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workBorders.LeftBorder.Color, answerBorders.LeftBorder.Color, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workBorders.RightBorder.Color, answerBorders.RightBorder.Color, Nothing) Then Return False

        ' Reached only when the scheme name, every color slot check and all four border colors
        ' have passed.
        Return True

    End Function

End Class
