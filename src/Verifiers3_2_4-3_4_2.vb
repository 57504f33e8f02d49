' Checks a worked Word document against an answer document, with one verifier class per exercise
' step. Each class overrides VerifyInner, reads WorkDocument and AnswerDocument, and returns False
' at the first property that is missing or differs. It returns True only when every check in that
' class passes. Most checks first require an element to exist in the work document and then
' compare it with the same element in the answer. A few checks instead require an element to be
' absent or a fixed value to be present, and two classes check a registry value or a theme file
' rather than document XML.
Imports System.IO
Imports System.Windows.Forms
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Vml.Office
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Passes when the paragraph after the AfterParagraphText paragraph holds an embedded object whose
''' link type, locked flag and field codes match the answer's, and the document's first external
''' link names SubDocFileName.
''' </summary>
Public Class Verifier3_2_4
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const AfterParagraphText As String = "▶▷▶お知らせ"
    Private Const AfterTableText As String = "開館時間"
    Private Const SubDocFileName As String = "今月のお知らせ_bp.docx"
    Private Const InstrText As String = "INCLUDETEXT "

    Protected Overrides Function VerifyInner() As Boolean

        ''目的の段落を取得する
        Dim wRefParagraph = WorkDocument.GetParagraph(AfterParagraphText, False, True, True)
        ' Steps to the next paragraph by index in the paragraph list. If that paragraph has no
        ' text, nothing was inserted there, so the check fails at once.
        Dim wFromParagraph = WorkDocument.GetParagraphs.ElementAtOrDefault(WorkDocument.GetParagraphs.IndexOf(wRefParagraph) + 1)
        If wFromParagraph.InnerText.Equals("") Then
            Return False
        End If

        Dim aRefParagraph = AnswerDocument.GetParagraph(AfterParagraphText, False, True, True)
        Dim aFromParagraph = AnswerDocument.GetParagraphs.ElementAtOrDefault(AnswerDocument.GetParagraphs.IndexOf(aRefParagraph) + 1)

        ' The paragraph after the inserted one must read exactly as in the answer, so the text
        ' that follows the insertion point must be left unchanged.
        Dim wToParagraph = WorkDocument.GetParagraphs.ElementAtOrDefault(WorkDocument.GetParagraphs.IndexOf(wFromParagraph) + 1)
        Dim aToParagraph = AnswerDocument.GetParagraphs.ElementAtOrDefault(AnswerDocument.GetParagraphs.IndexOf(aFromParagraph) + 1)
        If wToParagraph.InnerText.Equals(aToParagraph.InnerText) = False Then
            Return False
        End If

        ' Only the first external relationship of the main part is examined. Its URI's local path
        ' is cut down to a bare file name, so the folder it points to does not matter. The name
        ' must equal SubDocFileName by ordinal comparison.
        Dim wExternalRelationship = WorkDocument.Document.MainDocumentPart.ExternalRelationships.FirstOrDefault
        If wExternalRelationship Is Nothing Then
            Return False
        End If

        Dim wFilename = Path.GetFileName(wExternalRelationship.Uri.LocalPath)
        If SubDocFileName.Equals(wFilename) = False Then
            Return False
        End If

        ' LastOrDefault takes the final embedded object in the paragraph, so when there are
        ' several, only the last is compared. The answer's object is looked up the same way and is
        ' used without a null check.
        Dim wEmbeddedObject = wFromParagraph.Descendants(Of EmbeddedObject)().LastOrDefault()
        If wEmbeddedObject Is Nothing Then
            Return False
        End If

        Dim aEmbeddedObject = aFromParagraph.Descendants(Of EmbeddedObject)().LastOrDefault()
        ' LinkType, LockedField and FieldCodes follow the same pattern. Each must exist in the
        ' work object and its Text must equal the answer's, for example the same field-code
        ' string.
        Dim wLinkType As LinkType = wEmbeddedObject.Descendants(Of LinkType)().LastOrDefault()
        If wLinkType Is Nothing Then
            Return False
        End If
        Dim aLinkType = aEmbeddedObject.Descendants(Of LinkType)().LastOrDefault()
        If Not wLinkType.Text.Equals(aLinkType.Text) Then
            Return False
        End If

        Dim wLockedField As LockedField = wEmbeddedObject.Descendants(Of LockedField)().LastOrDefault()
        If wLockedField Is Nothing Then
            Return False
        End If
        Dim aLockedField = aEmbeddedObject.Descendants(Of LockedField)().LastOrDefault()

        If Not wLockedField.Text.Equals(aLockedField.Text) Then
            Return False
        End If

        Dim wFieldCodes As FieldCodes = wEmbeddedObject.Descendants(Of FieldCodes)().LastOrDefault()
        If wFieldCodes Is Nothing Then
            Return False
        End If
        Dim aFieldCodes = aEmbeddedObject.Descendants(Of FieldCodes)().LastOrDefault()

        If Not wFieldCodes.Text.Equals(aFieldCodes.Text) Then
            Return False
        End If

        Return True
    End Function

End Class

''' <summary>
''' Passes when the "heading 1" style matches the answer in line spacing, top and bottom borders
''' with their colors, and font color settings, and it has no left or right border.
''' </summary>
Public Class Verifier3_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "heading 1"

    Protected Overrides Function VerifyInner() As Boolean
        Dim wTargetStyle = WorkDocument.GetStyleByName(TargetStyleName)
        If wTargetStyle Is Nothing Then
            Return False
        End If

        Dim aTargetStyle = AnswerDocument.GetStyleByName(TargetStyleName)

        Dim wPrp = wTargetStyle.StyleParagraphProperties
        If wPrp Is Nothing Then
            Return False
        End If

        Dim aPrp = aTargetStyle.StyleParagraphProperties

        ' Line and LineRule are compared separately, so an equal Line value with a different
        ' LineRule still fails.
        Dim wSpacingBetweenLines = wPrp.SpacingBetweenLines
        If wSpacingBetweenLines Is Nothing Then
            Return False
        End If
        Dim aSpacingBetweenLines = aPrp.SpacingBetweenLines
        If IsSameVal_OpenXmlSimpleType(wSpacingBetweenLines.Line, aSpacingBetweenLines.Line, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(wSpacingBetweenLines.LineRule, aSpacingBetweenLines.LineRule, Nothing) = False Then
            Return False
        End If

        ' Run properties must exist at this point, although their color is read only after the
        ' border checks.
        Dim wRpr = wTargetStyle.StyleRunProperties
        If wRpr Is Nothing Then
            Return False
        End If
        Dim aRpr = aTargetStyle.StyleRunProperties
        Dim wParagraphBorders = wPrp.ParagraphBorders
        If wParagraphBorders Is Nothing Then
            Return False
        End If
        Dim aParagraphBorders = aPrp.ParagraphBorders

        Dim wBB = wParagraphBorders.BottomBorder
        If wBB Is Nothing Then
            Return False
        End If
        Dim aBB = aParagraphBorders.BottomBorder

        ' Each border is compared as a whole leaf element with the answer's, and afterwards its
        ' Color attribute is compared again on its own.
        If IsSameVal_OpenXmlLeafElement(wBB, aBB) = False Then
            Return False
        End If

        Dim wTB = wParagraphBorders.TopBorder
        If wTB Is Nothing Then
            Return False
        End If
        Dim aTB = aParagraphBorders.TopBorder

        If IsSameVal_OpenXmlLeafElement(wTB, aTB) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(wTB.Color, aTB.Color, Nothing) = False Then
            Return False
        End If

        If IsSameVal_OpenXmlSimpleType(wBB.Color, aBB.Color, Nothing) = False Then
            Return False
        End If

        ' Left and right borders must be absent rather than equal to the answer's. A full box
        ' around the heading therefore fails even when the top and bottom borders match.
        If wParagraphBorders.LeftBorder IsNot Nothing Then
            Return False
        End If
        If wParagraphBorders.RightBorder IsNot Nothing Then
            Return False
        End If

        Dim wColor = wRpr.Color
        If wColor Is Nothing Then
            Return False
        End If

        Dim aColor = aRpr.Color

        ' Val, ThemeColor and ThemeShade must all match, so the right theme color with a different
        ' shade still fails.
        If IsSameVal_OpenXmlSimpleType(wColor.Val, aColor.Val, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(wColor.ThemeColor, aColor.ThemeColor, Nothing) = False Then
            Return False
        End If
        If IsSameVal_OpenXmlSimpleType(wColor.ThemeShade, aColor.ThemeShade, Nothing) = False Then
            Return False
        End If

        Return True
    End Function

End Class

''' <summary>
''' Passes when protection allows only comments, the enforcement flag matches the answer's and is
''' False, and no formatting, autoformat or style-lock restriction is present.
''' </summary>
Public Class Verifier3_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim wDocumentProtection As DocumentProtection = WorkDocument.Settings.DocumentProtection
        If wDocumentProtection Is Nothing Then
            Return False
        End If
        Dim aDocumentProtection = AnswerDocument.Settings.DocumentProtection

        Dim wStyles = WorkDocument.StyleDefinitionsPart.Styles
        Dim aStyles = AnswerDocument.StyleDefinitionsPart.Styles

        ' A latent style exception with any Locked attribute fails the check, whatever its value.
        For Each wLatentStyle As LatentStyleExceptionInfo In wStyles.LatentStyles
            If wLatentStyle.Locked IsNot Nothing Then
                Return False
            End If
        Next

        ' The enforcement flag must equal the answer's. A later check also requires it to be
        ' False, so the answer must carry False as well for this class to pass.
        If wDocumentProtection.Enforcement.Value.Equals(aDocumentProtection.Enforcement.Value) = False Then
            Return False
        End If

        ' The formatting restriction, AutoFormatOverride and both style-lock settings must all be
        ' absent from settings.
        If wDocumentProtection.Formatting IsNot Nothing Then
            Return False
        End If
        If WorkDocument.Settings.AutoFormatOverride IsNot Nothing Then
            Return False
        End If
        If WorkDocument.Settings.StyleLockThemesPart IsNot Nothing Then
            Return False
        End If
        If WorkDocument.Settings.StyleLockStylesPart IsNot Nothing Then
            Return False
        End If
        ' The edit restriction must be exactly Comments. Read-only or forms protection fails here.
        If WorkDocument.Settings.DocumentProtection.Edit.Value <> DocumentProtectionValues.Comments Then
            Return False
        End If
        If WorkDocument.Settings.DocumentProtection.Enforcement.Value.Equals(False) = False Then
            Return False
        End If
        Return True
    End Function

End Class

''' <summary>
''' Passes when the body holds no tracked insertions, deletions or run-format changes, the title's
''' paragraph mark has the answer's font size, and three table cells hold fixed text.
''' </summary>
Public Class Verifier3_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "社会人向けビジネス研修のご案内"

    Protected Overrides Function VerifyInner() As Boolean

        ' A single revision of any of these three kinds anywhere in the body fails the whole
        ' check.
        Dim wInsertedRuns = WorkDocument.Body.Descendants(Of InsertedRun)()
        If wInsertedRuns.Count <> 0 Then
            Return False
        End If
        Dim wDeletedRuns = WorkDocument.Body.Descendants(Of DeletedRun)()
        If wDeletedRuns.Count <> 0 Then
            Return False
        End If

        Dim wRunPropertiesChanges = WorkDocument.Body.Descendants(Of RunPropertiesChange)()
        If wRunPropertiesChanges.Count <> 0 Then
            Return False
        End If

        Dim wTargetParagraph = WorkDocument.GetParagraph(TargetText, False, False, True)
        Dim wParagraphProperties = wTargetParagraph.ParagraphProperties
        Dim wParagraphMarkRunProperties = wParagraphProperties.ParagraphMarkRunProperties
        Dim aTargetParagraph = AnswerDocument.GetParagraph(TargetText, False, False, True)
        Dim aParagraphProperties = aTargetParagraph.ParagraphProperties
        Dim aParagraphMarkRunProperties = aParagraphProperties.ParagraphMarkRunProperties
        ' Only the first FontSize child of each paragraph mark's run properties is compared.
        If IsSameVal_OpenXmlLeafElement(wParagraphMarkRunProperties.GetFirstChild(Of FontSize)(), aParagraphMarkRunProperties.GetFirstChild(Of FontSize)()) = False Then
            Return False
        End If

        ' Indices are zero-based, so this is the second table. Row index 4 with cell index 3 is
        ' the fifth row's fourth cell and must read "2". Then the sixth row's fourth cell must
        ' read "5" and the seventh row's second cell "16". InnerText joins all text in the cell,
        ' so extra characters fail the match.
        Dim wTargetTable = WorkDocument.GetTables.ElementAtOrDefault(1)
        Dim wTableRow1 = wTargetTable.Elements(Of TableRow).ElementAtOrDefault(4)
        Dim wTableCell1 = wTableRow1.Elements(Of TableCell).ElementAtOrDefault(3)
        If "2".Equals(wTableCell1.InnerText) = False Then
            Return False
        End If
        Dim wTableRow2 = wTargetTable.Elements(Of TableRow).ElementAtOrDefault(5)
        Dim wTableCell2 = wTableRow2.Elements(Of TableCell).ElementAtOrDefault(3)
        If "5".Equals(wTableCell2.InnerText) = False Then
            Return False
        End If
        Dim wTableRow3 = wTargetTable.Elements(Of TableRow).ElementAtOrDefault(6)
        Dim wTableCell3 = wTableRow3.Elements(Of TableCell).ElementAtOrDefault(1)
        If "16".Equals(wTableCell3.InnerText) = False Then
            Return False
        End If
        Return True
    End Function

End Class

''' <summary>
''' Passes when there is exactly one comment, its first paragraph reads as in the answer, and its
''' range in the paragraph after TargetBeforeText covers a run that contains a drawing.
''' </summary>
Public Class Verifier3_3_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetBeforeText As String = "当スクールの特徴"

    Protected Overrides Function VerifyInner() As Boolean

        '1つであること
        Dim wWordprocessingCommentsPart = WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart
        ' Count counts the child elements of Comments, so exactly one comment is required and none
        ' or two fails.
        If wWordprocessingCommentsPart Is Nothing OrElse wWordprocessingCommentsPart.Comments.Count <> 1 Then
            Return False
        End If
        'テキストが追加者テキストと一致しているか判定
        Dim wCommentsParagraph = wWordprocessingCommentsPart.Comments.FirstOrDefault.Elements(Of Paragraph)().First
        Dim aWordprocessingCommentsPart = AnswerDocument.Document.MainDocumentPart.WordprocessingCommentsPart
        Dim aCommentsParagraph = aWordprocessingCommentsPart.Comments.FirstOrDefault.Elements(Of Paragraph)().First
        If String.Equals(wCommentsParagraph.InnerText, aCommentsParagraph.InnerText) = False Then
            Return False
        End If
        '指定した段落を検索
        Dim wFirstParagraph = CType(WorkDocument.GetParagraph(TargetBeforeText, False, True, True).NextSibling, Paragraph)
        If wFirstParagraph Is Nothing Then
            Return False
        End If

        ' The first CommentRangeStart and the first CommentRangeEnd among the paragraph's direct
        ' children are used. Their ids are not compared with the comment's id.
        Dim wCommentRangeStart = wFirstParagraph.Elements(Of CommentRangeStart).FirstOrDefault
        If wCommentRangeStart Is Nothing Then
            Return False
        End If
        Dim wCommentRangeEnd = wFirstParagraph.Elements(Of CommentRangeEnd).FirstOrDefault
        If wCommentRangeEnd Is Nothing Then
            Return False
        End If

        Dim wStartIndex = wFirstParagraph.IndexOf(wCommentRangeStart)
        Dim wEndIndex = wFirstParagraph.IndexOf(wCommentRangeEnd)
        ' GetRange takes the elements from the start marker up to, but not including, the end
        ' marker. For example, start 1 and end 4 give indices 1, 2 and 3, and the runs are
        ' filtered out of that slice.
        Dim wListRange = wFirstParagraph.Elements().ToList.GetRange(wStartIndex, wEndIndex - wStartIndex)
        Dim wRangeRuns = wListRange.Where(Function(x) TypeOf x Is Run)
        If wRangeRuns Is Nothing OrElse wRangeRuns.Count = 0 Then
            Return False
        End If

        Dim wHasDrawing = False
        ' Finding a drawing anywhere inside any run of the range makes the result True. Later runs
        ' cannot reset it.
        For Each wRun As Run In wRangeRuns.Where(Function(x) TypeOf x Is Run)
            If wRun.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Drawing)().Any() Then
                wHasDrawing = True
            End If
        Next
        Return wHasDrawing

    End Function

End Class

''' <summary>
''' Passes only when the AutosaveInterval value read through WordRegistry equals 20. Neither
''' document is consulted.
''' </summary>
Public Class Verifier3_3_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim wRegistry = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo
        If wRegistry.Value <> 20 Then
            Return False
        End If
        Return True
    End Function

End Class

''' <summary>
''' Passes when each style in StyleNames has run properties that serialize identically to the
''' answer's, and each style in IncorrectStyleNames exists with no Rsid.
''' </summary>
Public Class Verifier3_4_1
    Inherits AbstractWordprocessingDocumentVerifier
    Private Shared ReadOnly StyleNames As New List(Of String)({"Normal", "heading 1", "見出し 1 (文字)"})
    Private Shared ReadOnly IncorrectStyleNames As New List(Of String)({"Default Paragraph Font", "No List"})

    Protected Overrides Function VerifyInner() As Boolean
        For Each wStyleName As String In StyleNames
            Dim wTargetStyle = WorkDocument.GetStyleByName(wStyleName)
            If wTargetStyle Is Nothing Then
                Return False
            End If
            Dim aTargetStyle = AnswerDocument.GetStyleByName(wStyleName)
            If wTargetStyle.StyleRunProperties Is Nothing Then
                Return False
            End If
            ' OuterXml comparison is exact text equality, so any extra or different child or
            ' attribute in the run properties counts as a mismatch.
            If wTargetStyle.StyleRunProperties.OuterXml.Equals(aTargetStyle.StyleRunProperties.OuterXml) = False Then
                Return False
            End If
        Next
        For Each wStyleName As String In IncorrectStyleNames
            Dim wTargetStyle = WorkDocument.GetStyleByName(wStyleName)
            If wTargetStyle Is Nothing Then
                Return False
            End If
            Dim aTargetStyle = AnswerDocument.GetStyleByName(wStyleName)
            ' Only the presence of Rsid on the work style matters here. The answer style that was
            ' looked up is not compared.
            If wTargetStyle.Rsid IsNot Nothing Then
                Return False
            End If
        Next
        Return True
    End Function

End Class

''' <summary>
''' Passes when the theme file ThemeFileName, located through FileUtility.ResourceFileInDocument,
''' exists. Its contents are not examined.
''' </summary>
Public Class Verifier3_4_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const ThemeFileName As String = "卒業論文.thmx"

    Protected Overrides Function VerifyInner() As Boolean
        Dim wFile = FileUtility.ResourceFileInDocument(New FileInfo(ThemeFileName))
        If wFile.Exists = False Then
            Return False
        End If
        Return True
    End Function

End Class
