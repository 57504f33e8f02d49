' Compares the work document's theme with the answer document's theme. It checks the color scheme
' name and twelve scheme colors: Dark1, Dark2, Light1, Light2, the six accents, Hyperlink and
' FollowedHyperlink. Light1 is compared through its system color value and every other slot
' through its hex RGB value. Each pair goes to IsSameVal_OpenXmlSimpleType with Nothing as the
' third argument. Only the work side's Theme and ThemeElements are tested for Nothing. The first
' mismatch returns False; True means all thirteen comparisons matched.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Drawing

Public Class Verifier1_5_2
    Inherits AbstractWordprocessingDocumentVerifier


    Protected Overrides Function VerifyInner() As Boolean
        '(ワークDOCのthemePart.Theme.ThemesElements.ColorScheme.Nameの値は
        'アドバイスDOCの値と同じである）＆（ワークDOCのthemePart.Theme.ThemesElements.ColorScheme.Dark1ColorのrgbColorModelHexのvalと
        'アドバイスDOCのthemePart.Theme.ThemesElements.ColorScheme.Dark1ColorのrgbColorModelHexのval値が一致している)
        Dim workTheme As [DocumentFormat].OpenXml.Drawing.Theme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        If workTheme Is Nothing Then
            Return False
        End If
        Dim workTheme_ThemeElements As ThemeElements = workTheme.ThemeElements
        If workTheme_ThemeElements Is Nothing Then
            Return False
        End If

        ' The answer theme is read through the same path; its values are what each work value must
        ' equal.
        Dim answerTheme As [DocumentFormat].OpenXml.Drawing.Theme = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim answerTheme_ThemeElements As ThemeElements = answerTheme.ThemeElements
        ' Names must match, so a scheme with identical colors but a different name still fails.
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Name, answerTheme_ThemeElements.ColorScheme.Name, Nothing) Then
            Return False
        End If

        ' RgbColorModelHex.Val holds six hex digits, so for instance work 000000 against answer
        ' 1F1F1F fails.
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Dark1Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Dark1Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        'thme::ThemeElements::ColorScheme::Dark2Color;Light1Color;Light2Color;Accent1Color;Accent2Color;Accent3Color;Accent4Color;
        'Accent5Color;Accent6Color;Hyperlink;FollowedHyperlinkColor
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Dark2Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Dark2Color.RgbColorModelHex.Val, Nothing) Then
            ' Dark2 follows Dark1 in the same hex form; the remaining comparisons run in the order
            ' listed in the comment above.
            Return False
        End If
        ' Light1 alone is read from SystemColor, so this slot matches on a system color value such
        ' as window, not on a hex value.
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Light1Color.SystemColor.Val, answerTheme_ThemeElements.ColorScheme.Light1Color.SystemColor.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Light2Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Light2Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        ' Accent slots one to six are compared one by one, each on its hex value.
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Accent1Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Accent1Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Accent2Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Accent2Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Accent3Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Accent3Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Accent4Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Accent4Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Accent5Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Accent5Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Accent6Color.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Accent6Color.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        ' The two hyperlink colors come last; a mismatch here still fails even after all accents
        ' passed.
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.Hyperlink.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.Hyperlink.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workTheme_ThemeElements.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, answerTheme_ThemeElements.ColorScheme.FollowedHyperlinkColor.RgbColorModelHex.Val, Nothing) Then
            Return False
        End If
        ' Reached only when the name and all twelve colors matched.
        Return True
    End Function
End Class
