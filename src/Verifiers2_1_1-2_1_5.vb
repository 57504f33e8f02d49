' Verifiers that check a worked Word document, each overriding a hook of the shared base verifier
' and returning False at the first failed check. The first reads the customization part for a key
' map entry that binds a fixed key code to a named macro. It then matches that macro's recorded
' source against two accepted listings and rejects any run carrying both bold and emphasis. The
' rest check widow control on one paragraph, a template file in the roaming quick styles folder,
' the absence of a comments part, and a table-of-figures block compared with the answer document
' paragraph by paragraph.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports Zalrovan.Mos.Mos2016.Core.Word16Manager


Public Class Verifier2_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Compared as text with each key map entry's primary key code; only an exact string match
    ''' counts.
    ''' </summary>
    Private Const ShortcutKeyCode As String = "0238"
    ''' <summary>
    ''' Fully qualified name the matching entry must point to, compared by exact, case-sensitive
    ''' string equality, unlike the bare macro name used for the source lookup.
    ''' </summary>
    Private Const MacroName As String = "PROJECT.NEWMACROS.キーワード"

    '通常
    Private Shared ReadOnly AnswerMacroCode_a As List(Of String) = New String() {
            "Sub キーワード()",
            "'",
            "' キーワード Macro",
            "'",
            "'",
            "    Selection.Font.Bold = wdToggle",
            "    With Selection.Font",
            "        .NameFarEast = ""HG丸ｺﾞｼｯｸM-PRO""",
            "        .NameAscii = ""HG丸ｺﾞｼｯｸM-PRO""",
            "        .NameOther = ""HG丸ｺﾞｼｯｸM-PRO""",
            "        .Name = ""HG丸ｺﾞｼｯｸM-PRO""",
            "        .Size = 10.5",
            "        .Bold = True",
            "        .Italic = False",
            "        .Underline = wdUnderlineNone",
            "        .UnderlineColor = wdColorAutomatic",
            "        .StrikeThrough = False",
            "        .DoubleStrikeThrough = False",
            "        .Outline = False",
            "        .Emboss = False",
            "        .Shadow = False",
            "        .Hidden = False",
            "        .SmallCaps = False",
            "        .AllCaps = False",
            "        .Color = wdColorAutomatic",
            "        .Engrave = False",
            "        .Superscript = False",
            "        .Subscript = False",
            "        .Spacing = 0",
            "        .Scaling = 100",
            "        .Position = 0",
            "        .Kerning = 1",
            "        .Animation = wdAnimationNone",
            "        .DisableCharacterSpaceGrid = False",
            "        .EmphasisMark = wdEmphasisMarkOverComma",
            "        .Ligatures = wdLigaturesNone",
            "        .NumberSpacing = wdNumberSpacingDefault",
            "        .NumberForm = wdNumberFormDefault",
            "        .StylisticSet = wdStylisticSetDefault",
            "        .ContextualAlternates = 0",
            "    End With",
            "End Sub"}.ToList

    ''' <summary>
    ''' Second accepted listing, identical to the first except that it lacks the leading bold toggle
    ''' line before the With block; a recorded macro passes if it matches either one line for line.
    ''' </summary>
    Private Shared ReadOnly AnswerMacroCode_b As List(Of String) = New String() {
                "Sub キーワード()",
                "'",
                "' キーワード Macro",
                "'",
                "'",
                "    With Selection.Font",
                "        .NameFarEast = ""HG丸ｺﾞｼｯｸM-PRO""",
                "        .NameAscii = ""HG丸ｺﾞｼｯｸM-PRO""",
                "        .NameOther = ""HG丸ｺﾞｼｯｸM-PRO""",
                "        .Name = ""HG丸ｺﾞｼｯｸM-PRO""",
                "        .Size = 10.5",
                "        .Bold = True",
                "        .Italic = False",
                "        .Underline = wdUnderlineNone",
                "        .UnderlineColor = wdColorAutomatic",
                "        .StrikeThrough = False",
                "        .DoubleStrikeThrough = False",
                "        .Outline = False",
                "        .Emboss = False",
                "        .Shadow = False",
                "        .Hidden = False",
                "        .SmallCaps = False",
                "        .AllCaps = False",
                "        .Color = wdColorAutomatic",
                "        .Engrave = False",
                "        .Superscript = False",
                "        .Subscript = False",
                "        .Spacing = 0",
                "        .Scaling = 100",
                "        .Position = 0",
                "        .Kerning = 1",
                "        .Animation = wdAnimationNone",
                "        .DisableCharacterSpaceGrid = False",
                "        .EmphasisMark = wdEmphasisMarkOverComma",
                "        .Ligatures = wdLigaturesNone",
                "        .NumberSpacing = wdNumberSpacingDefault",
                "        .NumberForm = wdNumberFormDefault",
                "        .StylisticSet = wdStylisticSetDefault",
                "        .ContextualAlternates = 0",
                "    End With",
                "End Sub"}.ToList

    ''' <summary>
    ''' Fails at the first missing piece: no customization part, no key map container, no matching
    ''' entry, a macro body equal to neither listing, or a run with both bold and emphasis.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean


        ' Keyboard customizations live in the main part's customization part, so a document
        ' without one has no custom shortcuts at all.
        Dim customizationPart As CustomizationPart = Me.WorkDocument.Document.MainDocumentPart.CustomizationPart

        If customizationPart Is Nothing Then Return False

        Dim rootElement As OpenXmlElement = customizationPart.RootElement

        ' Implicit narrowing conversion of the root element, which presumes the part's root is a
        ' template command group; any other root type makes the conversion throw.
        Dim templateCommandGroup As TemplateCommandGroup = rootElement

        Dim keyMapCustomizations As KeyMapCustomizations = templateCommandGroup.Elements(Of KeyMapCustomizations).FirstOrDefault

        If keyMapCustomizations Is Nothing Then Return False

        ' Set once any entry matches both key code and macro name; other entries bound to the same
        ' key or macro do not clear it again.
        Dim shortcutAssigned As Boolean = False
        For Each KeyMapEntry As KeyMapEntry In keyMapCustomizations.Elements(Of KeyMapEntry)

            If Not ShortcutKeyCode.Equals(KeyMapEntry.KeyCodePrimary.InnerText) Then

                Continue For

            End If

            ' An entry can bind the key to something other than a macro; this child is then absent
            ' and the entry is skipped.
            Dim macroKeyboardCustomization As MacroKeyboardCustomization = KeyMapEntry.MacroKeyboardCustomization

            If macroKeyboardCustomization Is Nothing Then Continue For

            If Not MacroName.Equals(macroKeyboardCustomization.MacroName.InnerText) Then

                Continue For

            End If
            shortcutAssigned = True

        Next
        If Not shortcutAssigned Then Return False


        ' Macro sources come from the office manager's last captured status, not from the document
        ' package.
        Dim LastStatus As Word15Status = Me.WorkOfficeManager.LastStatus


        ' Both comparisons always run because And does not short-circuit; the check fails only
        ' when the recorded macro matches neither listing.
        If Not IsSameMacro(LastStatus, "キーワード", AnswerMacroCode_a) And Not IsSameMacro(LastStatus, "キーワード", AnswerMacroCode_b) Then Return False

        ' Every run properties element anywhere under the body, including runs inside tables.
        Dim runProperties As IEnumerable(Of RunProperties) = Me.WorkDocument.Body.Descendants(Of RunProperties)

        For Each [property] As RunProperties In runProperties
            ' Bold alone or an emphasis mark alone is accepted; only both on the same run
            ' properties fails.
            If [property].Bold IsNot Nothing And [property].Emphasis IsNot Nothing Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Same checks as VerifyInner; only the source of the recorded macro status differs.
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean

        Dim customizationPart As CustomizationPart = Me.WorkDocument.Document.MainDocumentPart.CustomizationPart

        If customizationPart Is Nothing Then Return False

        Dim rootElement As OpenXmlElement = customizationPart.RootElement

        Dim templateCommandGroup As TemplateCommandGroup = rootElement

        Dim keyMapCustomizations As KeyMapCustomizations = templateCommandGroup.Elements(Of KeyMapCustomizations).FirstOrDefault

        If keyMapCustomizations Is Nothing Then Return False

        Dim shortcutAssigned As Boolean = False
        For Each KeyMapEntry As KeyMapEntry In keyMapCustomizations.Elements(Of KeyMapEntry)

            If Not ShortcutKeyCode.Equals(KeyMapEntry.KeyCodePrimary.InnerText) Then

                Continue For

            End If

            Dim macroKeyboardCustomization As MacroKeyboardCustomization = KeyMapEntry.MacroKeyboardCustomization

            If macroKeyboardCustomization Is Nothing Then Continue For

            If Not MacroName.Equals(macroKeyboardCustomization.MacroName.InnerText) Then

                Continue For

            End If
            shortcutAssigned = True

        Next
        If Not shortcutAssigned Then Return False


        Dim testContent As RealTestContent = TestManager.Instance.CurrentTestContent
        ' Statuses are kept per project row, so this takes the one for this task's project; the
        ' indexer presumes an entry exists for it.
        Dim LastStatus As Word15Status = testContent.LastStatuses(Me.TaskRow.ProjectRow)

        If Not IsSameMacro(LastStatus, "キーワード", AnswerMacroCode_a) And Not IsSameMacro(LastStatus, "キーワード", AnswerMacroCode_b) Then Return False

        Dim runProperties As IEnumerable(Of RunProperties) = Me.WorkDocument.Body.Descendants(Of RunProperties)

        For Each [property] As RunProperties In runProperties
            If [property].Bold IsNot Nothing And [property].Emphasis IsNot Nothing Then
                Return False
            End If
        Next


        Return True


    End Function


    Private Function GetRuns(p As Paragraph, targetText As String) As IEnumerable(Of Run)

        Dim runs As List(Of Run) = New List(Of Run)
        Dim startFlg As Boolean = False

        If p Is Nothing Then Return Nothing

        For Each r As Run In p.Descendants(Of Run)

            If r.InnerText.Contains(targetText.Substring(0, 1)) And Not startFlg Then

                runs.Add(r)
                startFlg = True


            ElseIf r.InnerText.Contains(targetText.Substring(targetText.Length - 1, 1)) Then

                runs.Add(r)
                Exit For

            Else

                If startFlg Then
                    runs.Add(r)
                End If

            End If

        Next

        Return runs

    End Function

    ''' <summary>
    ''' Splits the recorded body on CR LF and compares it line by line with exact string equality,
    ''' so any difference in indentation, spacing or line count fails. Example: the first listing
    ''' has 42 lines and the second 41; a body ending in CR LF splits into one extra empty element
    ''' and fails the count check.
    ''' </summary>
    Private Function IsSameMacro(LastStatus As Word15Status, MacroName As String, AnswerMacroCode As List(Of String)) As Boolean

        ' Keys are bare macro names, not the qualified name used in the key map.
        Dim names As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody

        ' No macro recorded with this name gives Nothing, which fails below.
        Dim macroLines As String() = If(names.ContainsKey(MacroName), Split(names(MacroName), vbCrLf), Nothing)

        If macroLines Is Nothing Then Return False

        ' Count is checked first so the index loop below never runs past the end of either array.
        If Not macroLines.Count = AnswerMacroCode.Count Then
            Return False
        End If

        For i As Integer = 0 To AnswerMacroCode.Count - 1

            If Not AnswerMacroCode(i).Equals(macroLines(i)) Then
                Return False
            End If

        Next

        Return True

    End Function

End Class

Public Class Verifier2_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Locates the paragraph just before the one under test.
    ''' </summary>
    Private Const TargetText As String = "スペインの格付け"

    Protected Overrides Function VerifyInner() As Boolean

        ' The element right after the paragraph containing the target text is the one checked, so
        ' it must be a paragraph for the implicit conversion to succeed.
        Dim p As Paragraph = Me.WorkDocument.GetParagraph(TargetText, False, True, True).NextSibling()
        ' The mere presence of the widow control element passes, regardless of its value.
        If p.ParagraphProperties Is Nothing Then Return False
        Dim widowControl As WidowControl = p.ParagraphProperties.WidowControl

        If widowControl Is Nothing Then

            Return False

        End If

        Return True

    End Function
End Class

Public Class Verifier2_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Only the file name is checked; the file's contents are not examined.
    ''' </summary>
    Private Const FileName As String = "冊子用.dotx"

    Protected Overrides Function VerifyInner() As Boolean

        ' The template is looked up in the user's roaming quick styles folder, not inside the
        ' document package.
        Dim roamingQuickStylesDirectory As System.IO.DirectoryInfo = SettingsWorkerBase.GetRoamingQuickStylesPath()

        ' Passes only if a file with exactly this name exists there.
        Return New System.IO.FileInfo(System.IO.Path.Combine(roamingQuickStylesDirectory.FullName, FileName)).Exists
    End Function
End Class

Public Class Verifier2_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        ' Only the part's presence matters: a comments part that exists but holds no comments
        ' still fails.
        Dim commentsPart As WordprocessingCommentsPart = MyBase.WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart

        If commentsPart IsNot Nothing Then
            Return False
        Else
            Return True
        End If

    End Function
End Class

Public Class Verifier2_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const MokujiText As String = "図表目次"

    Protected Overrides Function VerifyInner() As Boolean

        ' Both documents are walked from the first paragraph sibling after the paragraph
        ' containing the heading text.
        Dim workStartParagraph As Paragraph = Me.WorkDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)
        Dim answerStartParagraph As Paragraph = Me.AnswerDocument.GetParagraph(MokujiText, False, False, True).NextSibling(Of Paragraph)

        ' Only the worked side is tested here; the answer document is presumed to contain the
        ' block.
        If workStartParagraph Is Nothing Then Return False

        '図表目次が含まれる段落の取得
        Dim workMokujiParagraphs As IEnumerable(Of Paragraph) = Me.GetMokujiParagraphs(workStartParagraph)
        Dim answerMokujiParagraphs As IEnumerable(Of Paragraph) = Me.GetMokujiParagraphs(answerStartParagraph)

        '段落数が異なればNGとする
        If Not workMokujiParagraphs.Count = answerMokujiParagraphs.Count Then
            Return False
        End If

        ' Entries are paired by position, so one inserted or missing entry shifts every later pair
        ' out of line.
        For i As Integer = 0 To workMokujiParagraphs.Count - 1

            Dim workParagraph As Paragraph = workMokujiParagraphs(i)
            ' Each entry paragraph in both documents must have paragraph properties holding
            ' paragraph mark run properties for these lookups to work.
            Dim workParaMarkRunProperty As ParagraphMarkRunProperties = workParagraph.ParagraphProperties.ParagraphMarkRunProperties
            Dim answerParagraph As Paragraph = answerMokujiParagraphs(i)
            Dim answerParaMarkRunProperty As ParagraphMarkRunProperties = answerParagraph.ParagraphProperties.ParagraphMarkRunProperties

            '太字
            If Not Me.IsSameVal_OpenXmlLeafElement(Of Bold)(workParaMarkRunProperty.GetFirstChild(Of Bold), answerParaMarkRunProperty.GetFirstChild(Of Bold)) Then
                Return False
            End If

            '複合書式でも太字
            If Not Me.IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(workParaMarkRunProperty.GetFirstChild(Of BoldComplexScript), answerParaMarkRunProperty.GetFirstChild(Of BoldComplexScript)) Then
                Return False
            End If

            '大文字
            If Not Me.IsSameVal_OpenXmlLeafElement(Of Caps)(workParaMarkRunProperty.GetFirstChild(Of Caps), answerParaMarkRunProperty.GetFirstChild(Of Caps)) Then
                Return False
            End If

            'スモールキャップス
            If Not Me.IsSameVal_OpenXmlLeafElement(Of SmallCaps)(workParaMarkRunProperty.GetFirstChild(Of SmallCaps), answerParaMarkRunProperty.GetFirstChild(Of SmallCaps)) Then
                Return False
            End If

            'フォントサイズ
            If Not Me.IsSameVal_OpenXmlLeafElement(Of FontSize)(workParaMarkRunProperty.GetFirstChild(Of FontSize), answerParaMarkRunProperty.GetFirstChild(Of FontSize)) Then
                Return False
            End If

            'フォント
            ''英数
            'テーマ指定があればOKNGをチェック
            ' A mark without run fonts is compared as one without theme fonts.
            Dim workFontEng As RunFonts = If(workParaMarkRunProperty.Elements(Of RunFonts).FirstOrDefault, New RunFonts())
            ' A missing RunFonts on either side becomes an empty one, so its theme attributes read
            ' as absent.
            Dim answerFontEng As RunFonts = If(answerParaMarkRunProperty.Elements(Of RunFonts).FirstOrDefault, New RunFonts())

            ' Any ASCII theme font on the worked mark fails regardless of the answer; the East
            ' Asian and high ANSI themes must instead agree with the answer.
            If workFontEng.AsciiTheme IsNot Nothing Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(workFontEng.EastAsiaTheme, answerFontEng.EastAsiaTheme, Nothing) Then
                Return False
            End If

            If Not Me.IsSameVal_OpenXmlSimpleType(workFontEng.HighAnsiTheme, answerFontEng.HighAnsiTheme, Nothing) Then
                Return False
            End If

            'タブとリーダー
            If Not Me.IsSameTabs(workParagraph.ParagraphProperties.Tabs, answerParagraph.ParagraphProperties.Tabs) Then
                Return False
            End If

            'ハイパーリンクは内容を比較
            Dim workHyperLink As String = Me.GetText(workParagraph.GetFirstChild(Of Hyperlink))
            ' Hyperlink text is taken from the first direct hyperlink child of each paragraph and
            ' must match exactly.
            Dim answerHyperLink As String = Me.GetText(answerParagraph.GetFirstChild(Of Hyperlink))
            If Not workHyperLink.Equals(answerHyperLink) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Collects consecutive sibling paragraphs from the start one while each has a hyperlink as a
    ''' direct child. The first paragraph without one, or the end of the container, ends the block.
    ''' Example: three hyperlinked entries followed by a blank paragraph give three; a Nothing start
    ''' gives an empty list.
    ''' </summary>
    Private Function GetMokujiParagraphs(startParagraph As Paragraph) As IEnumerable(Of Paragraph)

        Dim mokujiParagraphs As New List(Of Paragraph)

        Dim p As Paragraph = startParagraph
        Do While p IsNot Nothing AndAlso p.GetFirstChild(Of Hyperlink) IsNot Nothing
            mokujiParagraphs.Add(p)
            p = p.NextSibling(Of Paragraph)
        Loop

        Return mokujiParagraphs

    End Function

    ''' <summary>
    ''' Nothing on both sides means no custom tab stops and counts as equal; Nothing on only one
    ''' side is a mismatch.
    ''' </summary>
    Private Function IsSameTabs(work As Tabs, answer As Tabs) As Boolean

        If work Is Nothing AndAlso answer Is Nothing Then

            Return True

        End If

        If work Is Nothing OrElse answer Is Nothing Then

            Return False

        End If

        Dim workTabStops As IEnumerable(Of TabStop) = work.Elements(Of TabStop)
        Dim answerTabStops As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)

        ' Stops are paired by document order after the counts match.
        If Not workTabStops.Count = answerTabStops.Count Then
            Return False
        End If

        For i As Integer = 0 To workTabStops.Count - 1

            Dim workTab As TabStop = workTabStops(i)
            Dim answerTab As TabStop = answerTabStops(i)

            ' Per stop, only the alignment value and the leader are compared; the stop positions
            ' are not.
            If Not Me.IsSameVal_OpenXmlSimpleType(workTab.Val, answerTab.Val, Nothing) Then
                Return False
            End If

            'タブのリーダー設定
            If Not Me.IsSameVal_OpenXmlSimpleType(workTab.Leader, answerTab.Leader, Nothing) Then
                Return False
            End If

        Next

        Return True

    End Function

End Class
