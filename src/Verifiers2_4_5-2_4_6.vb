' Two verifiers compare the work document with the answer document and return False at the first
' mismatch. Verifier2_4_5 finds the paragraph that follows the one matching AfterParagraphText and
' takes the last embedded object in it. That object's link type, locked-field flag, field codes
' and formula list must all match the answer's. Verifier2_4_6 compares the theme's font scheme
' name and the Latin and East Asian typefaces of its major and minor fonts. Answer-side lookups
' are not null-checked, so the answer document must contain every element that is read.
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

    Private Const AfterParagraphText As String = "犬山城コース"

    ''' <summary>
    ''' Verify処理を実装します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workPar = WorkDocument.GetParagraph(AfterParagraphText, True, True, True)
        Dim ansPar = AnswerDocument.GetParagraph(AfterParagraphText, True, True, True)

        ' NextSibling(Of Paragraph) returns the nearest following sibling that is a paragraph and
        ' skips other element types, so the embedded object is looked for there, not in the
        ' matched paragraph itself.
        Dim workPar2 = WorkDocument.GetParagraph(AfterParagraphText, True, True, True).NextSibling(Of Paragraph)()
        '2つ目の空段落
        If workPar2 Is Nothing Then Return False
        Dim ansPar2 = AnswerDocument.GetParagraph(AfterParagraphText, True, True, True).NextSibling(Of Paragraph)()

        ' LastOrDefault takes the final embedded object when the paragraph holds several, and the
        ' answer side uses the same rule, so matching objects are compared.
        Dim workEO = workPar2.Descendants(Of EmbeddedObject)().LastOrDefault()
        If workEO Is Nothing Then Return False
        Dim ansEO = ansPar2.Descendants(Of EmbeddedObject)().LastOrDefault()

        'リンク
        Dim workLinkType As LinkType = workEO.Descendants(Of LinkType)().LastOrDefault()
        If workLinkType Is Nothing Then Return False
        Dim ansLinkType As LinkType = ansEO.Descendants(Of LinkType)().LastOrDefault()

        ' The link type text must match exactly, because String.Equals is ordinal and
        ' case-sensitive.
        If Not workLinkType.Text.Equals(ansLinkType.Text) Then Return False

        Dim workLockedField As LockedField = workEO.Descendants(Of LockedField)().LastOrDefault()
        If workLockedField Is Nothing Then Return False
        Dim ansLockedField As LockedField = ansEO.Descendants(Of LockedField)().LastOrDefault()
        'セルを保護
        If Not workLockedField.Text.Equals(ansLockedField.Text) Then Return False

        Dim workFieldCodes As FieldCodes = workEO.Descendants(Of FieldCodes)().LastOrDefault()
        If workFieldCodes Is Nothing Then Return False

        '基準値
        Dim ansFieldCodes As FieldCodes = ansEO.Descendants(Of FieldCodes)().LastOrDefault()

        ' Field codes are compared as whole strings, so the work object must carry exactly the
        ' answer's codes, switches included.
        If Not workFieldCodes.Text.Equals(ansFieldCodes.Text) Then Return False

        '数式
        Dim workFormulas = workEO.Descendants(Of Formula)()
        If workFormulas Is Nothing Then Return False

        Dim ansFormulas = ansEO.Descendants(Of Formula)()

        ' Formulas are matched by position: the counts must be equal, then each pair is compared
        ' in document order. For example, 3 work formulas against 4 answer formulas fail here
        ' before any pair is compared.
        If ansFormulas.Count <> workFormulas.Count Then Return False
        For i = 0 To ansFormulas.Count - 1
            If Not Me.IsSameVal_OpenXmlLeafElement(workFormulas(i), ansFormulas(i)) Then Return False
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

        Dim workFontScheme = workTE.FontScheme
        Dim ansFontScheme = ansTE.FontScheme

        ' The font scheme name is compared before the individual fonts, so a scheme with a
        ' different name fails even if its typefaces happen to coincide.
        If Not Me.IsSameVal_OpenXmlSimpleType(workFontScheme.Name, ansFontScheme.Name, Nothing) Then Return False

        Dim workMajorFont = workFontScheme.MajorFont
        Dim ansMajorFont = ansFontScheme.MajorFont
        If workMajorFont Is Nothing Then Return False
        ' Only the Latin and East Asian typefaces are compared. The scheme's complex-script and
        ' per-script font entries are not examined and may differ.
        If Not Me.IsSameValue(workMajorFont.LatinFont.Typeface, ansMajorFont.LatinFont.Typeface) Then Return False
        If Not Me.IsSameValue(workMajorFont.EastAsianFont.Typeface, ansMajorFont.EastAsianFont.Typeface) Then Return False

        Dim workMinorFont = workFontScheme.MinorFont
        Dim ansMinorFont = ansFontScheme.MinorFont
        If workMinorFont Is Nothing Then Return False
        If Not Me.IsSameValue(workMinorFont.LatinFont.Typeface, ansMinorFont.LatinFont.Typeface) Then Return False
        If Not Me.IsSameValue(workMinorFont.EastAsianFont.Typeface, ansMinorFont.EastAsianFont.Typeface) Then Return False

        Return True
    End Function
End Class
