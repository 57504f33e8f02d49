' Checks that the work document's Normal style was changed to match the answer document's and that
' a named VBA macro is registered. VerifyInner runs IsSameStyle first and reads the VBA project's
' supplementary data only after it passes, so a style mismatch fails before any macro lookup.
' IsSameStyle compares the Normal style with the answer's and also checks several linked character
' styles for font sizes.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Office2010.Word.DrawingShape
Imports DocumentFormat.OpenXml.Office2013.Word
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Compared with each macro entry's name by exact, case-sensitive string equality, so every
    ''' dotted part of the name must match.
    ''' </summary>
    Private Const MacroName As String = "PROJECT.NEWMACROS.拡大太字"

    ''' <summary>
    '''標準スタイルが変えられていること
    ''' 標準スタイルのフォントを MS 明朝 (日本語)のサイズを14ptにしVBAで拡大 (太字)マクロを設定する
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        If Not IsSameStyle() Then
            Return False
        End If
        ' A work document without a VBA project or its data part registers no macro.
        Dim suppData As VbaSuppData = Me.WorkDocument.Document.MainDocumentPart.VbaProjectPart?.VbaDataPart?.VbaSuppData
        If suppData Is Nothing Then Return False

        Dim isApplyMacro As Boolean = False

        ' Every entry is scanned without stopping early. One matching entry is enough, and
        ' duplicate entries change nothing.
        For Each mcdItem As Mcd In suppData.Mcds
            If (MacroName.Equals(mcdItem.MacroName.Value)) Then
                isApplyMacro = True
            End If
        Next

        Return isApplyMacro
    End Function

    ''' <summary>
    '''変更後の「標準」スタイルが答え文書の標準スタイルに一致するかどうか判定する。
    ''' </summary>
    Private Function IsSameStyle() As Boolean
        Dim workStyle As Style = Me.WorkDocument.GetStyleByName("Normal")
        Dim answerStyle As Style = Me.AnswerDocument.GetStyleByName("Normal")

        ' Each check returns False at the first difference from the answer's Normal style, so
        ' later properties are only read when earlier ones agree.
        If Not IsSameVal_OpenXmlLeafElement(workStyle.BasedOn, answerStyle.BasedOn) Then Return False

        If Not IsSameVal_OpenXmlLeafElement(workStyle.PrimaryStyle, answerStyle.PrimaryStyle) Then Return False

        If Not IsSameVal_OpenXmlLeafElement(workStyle.StyleParagraphProperties.WidowControl, answerStyle.StyleParagraphProperties.WidowControl) Then Return False

        If Not IsSameVal_OpenXmlLeafElement(workStyle.StyleParagraphProperties.Justification, answerStyle.StyleParagraphProperties.Justification) Then Return False

        ' Only the ASCII, East Asian and high-ANSI font names are compared with the answer. The
        ' complex-script font name is not.
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.RunFonts.Ascii, answerStyle.StyleRunProperties.RunFonts.Ascii, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.RunFonts.EastAsia, answerStyle.StyleRunProperties.RunFonts.EastAsia, Nothing) Then Return False
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.RunFonts.HighAnsi, answerStyle.StyleRunProperties.RunFonts.HighAnsi, Nothing) Then Return False

        '（1-6）テーマのフォントが変更されていれば、不正解
        If workStyle.StyleRunProperties.RunFonts.ComplexScriptTheme IsNot Nothing Then Return False

        ' Any explicit color on the work Normal style fails, whatever the answer style holds.
        If workStyle.StyleRunProperties.Color IsNot Nothing Then Return False

        ' The null-conditional access passes Nothing when a style has no font size element,
        ' instead of throwing.
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.FontSize?.Val, answerStyle.StyleRunProperties.FontSize?.Val, Nothing) Then Return False

        '見出し 2 (文字)のスタイル
        Dim workHead2Style As Style = Me.WorkDocument.GetStyleByName("見出し 2 (文字)")
        ' The heading 2, header and footer character styles must carry no font size anywhere
        ' beneath them, so a size set in any of them fails.
        Dim style2FontSize As FontSize = workHead2Style.Descendants(Of FontSize)().FirstOrDefault()
        If style2FontSize IsNot Nothing Then Return False

        'ヘッダー (文字)のスタイル
        Dim workHeaderStyle As Style = Me.WorkDocument.GetStyleByName("ヘッダー (文字)")
        Dim headerStyleFontSize As FontSize = workHeaderStyle.Descendants(Of FontSize)().FirstOrDefault()
        If headerStyleFontSize IsNot Nothing Then Return False

        'フッター (文字)のスタイル
        Dim workFooterStyle As Style = Me.WorkDocument.GetStyleByName("フッター (文字)")
        Dim footerStyleFontSize As FontSize = workFooterStyle.Descendants(Of FontSize)().FirstOrDefault()
        If footerStyleFontSize IsNot Nothing Then Return False

        '見出し 1 (文字)のスタイル
        Dim workHead1Style As Style = Me.WorkDocument.GetStyleByName("見出し 1 (文字)")
        ' The heading 1 character style is the one case compared with the answer. The first font
        ' size found in each style is matched, and Nothing is passed when a style has none.
        Dim style1FontSize As FontSize = workHead1Style.Descendants(Of FontSize)().FirstOrDefault()

        Dim answerHead1Style As Style = Me.AnswerDocument.GetStyleByName("見出し 1 (文字)")
        Dim answerStyle1FontSize As FontSize = answerHead1Style.Descendants(Of FontSize)().FirstOrDefault()

        If Not IsSameVal_OpenXmlSimpleType(style1FontSize?.Val, answerStyle1FontSize?.Val, Nothing) Then Return False

        Return True
    End Function
End Class
