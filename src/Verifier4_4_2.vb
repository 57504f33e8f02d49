' Checks that the document-default fonts and sizes in the work document's styles part match the
' answer document. It also checks that the default size change was saved to the user's Normal
' template, and that the heading 1 and heading 2 font sizes match the answer. Three packages are
' read: the work document, the answer document, and the Normal template found through
' SettingsWorkerBase. The template is opened read-only inside a Using block, so it is released
' before the heading loop. Each check returns False at the first mismatch, so True means every
' check passed in the order written.
Imports System.Collections.Generic
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The two built-in heading style names whose run font size must match the answer; each is
    ''' looked up by name in both documents.
    ''' </summary>
    Private Shared ReadOnly TargetStyleNames As New List(Of String)({ _
        "heading 1", _
        "heading 2"
    })

    Protected Overrides Function VerifyInner() As Boolean
        ' Defaults live in the styles part's docDefaults; with no rPrDefault the document defaults
        ' were never written, so verification fails instead of comparing.
        Dim workStyles As Styles = Me.WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles

        Dim workDocDefaults As DocDefaults = workStyles.DocDefaults
        Dim workRunPropertiesDefault As RunPropertiesDefault = workDocDefaults.RunPropertiesDefault
        If workRunPropertiesDefault Is Nothing Then Return False
        Dim workRunPropertiesBaseStyle As RunPropertiesBaseStyle = workRunPropertiesDefault.RunPropertiesBaseStyle

        ' An explicit eastAsia font name on the default would stand in place of the theme font, so
        ' its presence fails; the four theme attributes are compared next.
        If workRunPropertiesBaseStyle.RunFonts.EastAsia IsNot Nothing Then Return False

        Dim answerStyles As Styles = Me.AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles

        Dim answerDocDefaults As DocDefaults = answerStyles.DocDefaults
        Dim answerRunPropertiesDefault As RunPropertiesDefault = answerDocDefaults.RunPropertiesDefault
        Dim answerRunPropertiesBaseStyle As RunPropertiesBaseStyle = answerRunPropertiesDefault.RunPropertiesBaseStyle

        'フォントのテーマ書式(ラテン文字列用)を設定
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunPropertiesBaseStyle.RunFonts.AsciiTheme, _
                                             answerRunPropertiesBaseStyle.RunFonts.AsciiTheme) Then Return False

        'フォントのテーマ(日本語用)
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunPropertiesBaseStyle.RunFonts.EastAsiaTheme, _
                                             answerRunPropertiesBaseStyle.RunFonts.EastAsiaTheme) Then Return False

        'フォントのテーマ書式(それ以外)
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunPropertiesBaseStyle.RunFonts.HighAnsiTheme, _
                                             answerRunPropertiesBaseStyle.RunFonts.HighAnsiTheme) Then Return False

        ' The complex-script theme attribute is compared like the other three, so all four
        ' RunFonts theme slots must agree with the answer.
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunPropertiesBaseStyle.RunFonts.ComplexScriptTheme, _
                                             answerRunPropertiesBaseStyle.RunFonts.ComplexScriptTheme) Then Return False

        'サイズを変更しない
        If workRunPropertiesBaseStyle.FontSize IsNot Nothing Then Return False
        ' The work default must carry no sz of its own, while its complex-script size szCs must
        ' equal the answer's, so only szCs may be set at document level.
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunPropertiesBaseStyle.FontSizeComplexScript.Val, _
                                             answerRunPropertiesBaseStyle.FontSizeComplexScript.Val) Then Return False

        '斜体を設定しない
        If workRunPropertiesBaseStyle.Italic IsNot Nothing Then Return False

        'Normalテンプレートで変更されていること
        If Not SettingsWorkerBase.GetNormalDotmInfo().Exists Then Return False

        ' Opened read-only (second argument False) so the check never writes to the user's
        ' template; the Using block disposes it on every Return inside.
        Using normalDocument As WordprocessingDocument = WordprocessingDocument.Open(SettingsWorkerBase.GetNormalDotmInfo().FullName, False)
            If normalDocument Is Nothing Then Return False

            If normalDocument.MainDocumentPart Is Nothing Then Return False

            Dim normalStyles As Styles = normalDocument.MainDocumentPart.StyleDefinitionsPart.Styles

            Dim normalDocDefaults As DocDefaults = normalStyles.DocDefaults
            Dim normalRunPropertiesDefault As RunPropertiesDefault = normalDocDefaults.RunPropertiesDefault
            If normalRunPropertiesDefault Is Nothing Then Return False

            Dim normalRunPropertiesBaseStyle As RunPropertiesBaseStyle = _
                normalRunPropertiesDefault.RunPropertiesBaseStyle

            ' Reversed from the work document: here the template must contain a sz element,
            ' showing the size change was saved to Normal rather than to the document.
            If normalRunPropertiesBaseStyle.FontSize Is Nothing Then Return False

            ' szCs is compared as the raw string "22"; OOXML sizes are in half-points, so this
            ' means 11 pt, and any other value such as "24" fails.
            If Not normalRunPropertiesBaseStyle.FontSizeComplexScript.Val.Value.Equals("22") Then Return False
        End Using

        ' Runs after the template is closed; a heading style missing from the work document fails,
        ' otherwise each style's rPr size value is compared with the answer's.
        For Each targetStyleName As String In TargetStyleNames
            Dim workStyle As Style = Me.WorkDocument.GetStyleByName(targetStyleName)
            If workStyle Is Nothing Then Return False

            Dim answerStyle As Style = Me.AnswerDocument.GetStyleByName(targetStyleName)

            If Not Me.IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.FontSize.Val, _
                                                 answerStyle.StyleRunProperties.FontSize.Val) Then Return False
        Next

        Return True
    End Function
End Class
