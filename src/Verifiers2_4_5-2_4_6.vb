Imports System.Windows.Forms
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Vml.Office
Imports DocumentFormat.OpenXml.Vml
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml

''' <summary>
''' $2_4_5 埋め込みExcelグラフの編集
''' </summary>
''' <remarks>
''' </remarks>
Public Class Verifier2_4_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The chart is looked for in the paragraph right after the one with this text.
    ''' </summary>
    Private Const AfterParagraphText As String = "犬山城コース"

    ''' <summary>
    ''' Verify処理を実装します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workPar = WorkDocument.GetParagraph(AfterParagraphText, True, True, True)
        Dim ansPar = AnswerDocument.GetParagraph(AfterParagraphText, True, True, True)

        ' The chart must sit in the next paragraph after the anchor paragraph; a missing
        ' paragraph fails.
        Dim workPar2 = WorkDocument.GetParagraph(AfterParagraphText, True, True, True).NextSibling(Of Paragraph)()
        '2つ目の空段落
        If workPar2 Is Nothing Then Return False
        Dim ansPar2 = AnswerDocument.GetParagraph(AfterParagraphText, True, True, True).NextSibling(Of Paragraph)()

        ' Only the last embedded object in that paragraph is checked, so any earlier objects
        ' there are ignored.
        Dim workEO = workPar2.Descendants(Of EmbeddedObject)().LastOrDefault()
        If workEO Is Nothing Then Return False
        Dim ansEO = ansPar2.Descendants(Of EmbeddedObject)().LastOrDefault()

        'リンク
        Dim workO As LinkType = workEO.Descendants(Of LinkType)().LastOrDefault()
        If workO Is Nothing Then Return False
        Dim ansO As LinkType = ansEO.Descendants(Of LinkType)().LastOrDefault()

        If Not workO.Text.Equals(ansO.Text) Then Return False

        Dim workO_2 As LockedField = workEO.Descendants(Of LockedField)().LastOrDefault()
        If workO_2 Is Nothing Then Return False
        Dim ansO_2 As LockedField = ansEO.Descendants(Of LockedField)().LastOrDefault()
        'セルを保護
        If Not workO_2.Text.Equals(ansO_2.Text) Then Return False

        Dim workO_3 As FieldCodes = workEO.Descendants(Of FieldCodes)().LastOrDefault()
        If workO_3 Is Nothing Then Return False

        '基準値
        Dim ansO_3 As FieldCodes = ansEO.Descendants(Of FieldCodes)().LastOrDefault()

        If Not workO_3.Text.Equals(ansO_3.Text) Then Return False

        '数式
        Dim workO_4 = workEO.Descendants(Of Formula)()
        If workO_4 Is Nothing Then Return False

        Dim ansO_4 = ansEO.Descendants(Of Formula)()

        ' Formulas are matched by position, so the work must have the same number of formulas
        ' in the same document order as the answer.
        If ansO_4.Count <> workO_4.Count Then Return False
        For i = 0 To ansO_4.Count - 1
            If Not Me.IsSameVal_OpenXmlLeafElement(workO_4(i), ansO_4(i)) Then Return False
        Next

        Return True
    End Function
End Class

''' <summary>
''' $2_4_6 テーマの変更
''' </summary>
''' <remarks>
''' </remarks>
Public Class Verifier2_4_6
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Verify処理を実装します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        'theme1.xml
        Dim workDWTheme = WorkDocument.Document.MainDocumentPart.ThemePart.Theme
        If workDWTheme Is Nothing Then Return False

        Dim workTE = workDWTheme.ThemeElements
        If workTE Is Nothing Then Return False

        Dim ansDWTheme = AnswerDocument.Document.MainDocumentPart.ThemePart.Theme
        Dim ansTE = ansDWTheme.ThemeElements

        Dim workFso = workTE.FontScheme
        Dim ansFso = ansTE.FontScheme

        ' The font scheme name must match before the individual typefaces are compared.
        If Not Me.IsSameVal_OpenXmlSimpleType(workFso.Name, ansFso.Name, Nothing) Then Return False

        Dim workMajorFont = workFso.MajorFont
        Dim ansMajorFont = ansFso.MajorFont
        If workMajorFont Is Nothing Then Return False
        ' Only the Latin and East Asian typefaces of the heading fonts are compared;
        ' complex-script and per-script font entries are not checked.
        If Not Me.IsSameValue(workMajorFont.LatinFont.Typeface, ansMajorFont.LatinFont.Typeface) Then Return False
        If Not Me.IsSameValue(workMajorFont.EastAsianFont.Typeface, ansMajorFont.EastAsianFont.Typeface) Then Return False

        Dim workMinorFont = workFso.MinorFont
        Dim ansMinorFont = ansFso.MinorFont
        ' The body fonts get the same two checks as the heading fonts.
        If workMinorFont Is Nothing Then Return False
        If Not Me.IsSameValue(workMinorFont.LatinFont.Typeface, ansMinorFont.LatinFont.Typeface) Then Return False
        If Not Me.IsSameValue(workMinorFont.EastAsianFont.Typeface, ansMinorFont.EastAsianFont.Typeface) Then Return False

        Return True
    End Function
End Class
