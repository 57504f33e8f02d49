Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core
Imports A = DocumentFormat.OpenXml.Drawing
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class Exam2VerifierTests
    ''' <summary>
    ''' Field template with five runs: begin, instruction text, separate, displayed result and end.
    ''' {0} takes the instruction and {1} the result. Callers must wrap the output in a &lt;w:p&gt;
    ''' themselves. Passing "" as {1} still leaves an empty result run in place.
    ''' </summary>
    Private Const Field As String = "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">{0}</w:instrText></w:r>" &
        "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>{1}</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>"

    ''' <summary>
    ''' Builds one paragraph holding a single run. When pPr is empty, the &lt;w:pPr&gt; element is
    ''' left out entirely rather than written empty. The text is concatenated into the XML
    ''' unescaped, so callers may only pass XML-safe text.
    ''' </summary>
    Private Shared Function P(text As String, Optional pPr As String = "") As String
        Return "<w:p>" & If(pPr = "", "", "<w:pPr>" & pPr & "</w:pPr>") & "<w:r><w:t xml:space=""preserve"">" & text & "</w:t></w:r></w:p>"
    End Function

    ''' <summary>A table-of-contents entry: tabs, paragraph-mark formatting and text.</summary>
    Private Shared Function Entry(text As String, Optional tabs As Boolean = True, Optional link As Boolean = False) As String
        ' The run has no rPr, so bold and the east-Asian theme font sit only on the paragraph
        ' mark. The tests strip the exact rFonts string with Replace, so this markup must stay
        ' byte-for-byte as written.
        Dim run = "<w:r><w:t>" & text & "</w:t></w:r>"
        ' With tabs True, the entry gets a right-aligned dot-leader tab stop. With link True, the
        ' run is wrapped in a hyperlink to one fixed anchor. Every linked entry shares that
        ' anchor.
        Return "<w:p><w:pPr>" & If(tabs, "<w:tabs><w:tab w:val=""right"" w:leader=""dot"" w:pos=""8494""/></w:tabs>", "") &
            "<w:rPr><w:rFonts w:eastAsiaTheme=""minorEastAsia""/><w:b/></w:rPr></w:pPr>" &
            If(link, "<w:hyperlink w:anchor=""_Toc1"">" & run & "</w:hyperlink>", run) & "</w:p>"
    End Function

    ''' <summary>
    ''' Builds a custom paragraph style. The styleId is always s1 and the link is always s2, so a
    ''' document can hold only one style built here. The callers' pStyle references point at s1. The
    ''' default rPr is bold at sz 24 half-points, which is 12 pt. qFormat is omitted unless passed
    ''' in, which is how the tests build a failing variant.
    ''' </summary>
    Private Shared Function Style(name As String, Optional rPr As String = "<w:b/><w:sz w:val=""24""/>", Optional qFormat As String = "") As String
        Return "<w:style w:type=""paragraph"" w:customStyle=""1"" w:styleId=""s1""><w:name w:val=""" & name & """/><w:basedOn w:val=""a""/>" &
            "<w:link w:val=""s2""/><w:uiPriority w:val=""1""/>" & qFormat & "<w:rPr>" & rPr & "</w:rPr></w:style>"
    End Function

    <Fact>
    Public Sub Verifier2_1_1_RecordedMacroAndNoBoldWithEmphasis()
        ' Builds the macro text line by line and joins the lines with CRLF. The header comes
        ' first, then four font-name assignments produced by Split, then one ".Property = value"
        ' line per pipe-separated item, then End With and End Sub. The properties include Bold =
        ' True and an over-comma emphasis mark.
        Dim macro = String.Join(vbCrLf, {"Sub キーワード()", "'", "' キーワード Macro", "'", "'", "    With Selection.Font"}.
            Concat("NameFarEast NameAscii NameOther Name".Split(" "c).Select(Function(n) "        ." & n & " = ""HG丸ｺﾞｼｯｸM-PRO""")).
            Concat(("Size = 10.5|Bold = True|Italic = False|Underline = wdUnderlineNone|UnderlineColor = wdColorAutomatic|StrikeThrough = False|" &
                "DoubleStrikeThrough = False|Outline = False|Emboss = False|Shadow = False|Hidden = False|SmallCaps = False|AllCaps = False|" &
                "Color = wdColorAutomatic|Engrave = False|Superscript = False|Subscript = False|Spacing = 0|Scaling = 100|Position = 0|Kerning = 1|" &
                "Animation = wdAnimationNone|DisableCharacterSpaceGrid = False|EmphasisMark = wdEmphasisMarkOverComma|Ligatures = wdLigaturesNone|" &
                "NumberSpacing = wdNumberSpacingDefault|NumberForm = wdNumberFormDefault|StylisticSet = wdStylisticSetDefault|ContextualAlternates = 0").
                Split("|"c).Select(Function(l) "        ." & l)).Concat({"    End With", "End Sub"}))
        Dim keymaps = "<wne:keymaps><wne:keymap wne:kcmPrimary=""0238""><wne:macro wne:macroName=""PROJECT.NEWMACROS.キーワード""/></wne:keymap></wne:keymaps>"
        ' Each call builds a fresh document with one run whose properties are rPr. It also adds a
        ' customization part whose template command group holds tcg, wrapped in the wordml
        ' namespace declaration.
        Dim keyword = Function(rPr As String, tcg As String) Docx("<w:p><w:r><w:rPr>" & rPr & "</w:rPr><w:t>キーワード</w:t></w:r></w:p>", more:=Sub(m) m.AddNewPart(Of CustomizationPart)().TemplateCommandGroup =
            New DocumentFormat.OpenXml.Office.Word.TemplateCommandGroup("<wne:tcg xmlns:wne=""http://schemas.microsoft.com/office/word/2006/wordml"">" & tcg & "</wne:tcg>"))
        Dim work = keyword("<w:b/>", keymaps)
        Dim manager As New Word16Manager()
        WorkInWord(manager, work)
        Assert.False(VerifyWithoutError(Of Verifier2_1_1)(work, manager:=manager))
        WorkInWord(manager, work, Sub(word) word.NormalTemplate.VBProject.VBComponents("NewMacros").CodeModule.AddFromString(macro))
        Assert.True(Verify(Of Verifier2_1_1)(work, manager:=manager))
        Assert.True(Verify(Of Verifier2_1_1)(work, mode:=TestMode.Test, manager:=manager))
        ' Same key binding and macro, but the run now also carries an emphasis mark. That alone is
        ' enough to fail.
        Assert.False(Verify(Of Verifier2_1_1)(keyword("<w:b/><w:em w:val=""comma""/>", keymaps), manager:=manager))
        ' With an empty command group and no manager passed, there is no key binding to find.
        Assert.False(VerifyWithoutError(Of Verifier2_1_1)(keyword("<w:b/>", "")))
        Assert.False(Verify(Of Verifier2_1_1)(keyword("<w:b/>", keymaps.Replace("0238", "0239")), manager:=manager))
    End Sub

    <Fact>
    Public Sub Verifier2_1_2_WidowControlAfterRating()
        Assert.True(Verify(Of Verifier2_1_2)(Docx(P("スペインの格付け") & P("本文", "<w:widowControl/>"))))
        Assert.True(Verify(Of Verifier2_1_2)(Docx(P("スペインの格付け") & P("本文", "<w:pStyle w:val=""a""/><w:widowControl/>"))))
        ' Both of these lack widowControl: one has other paragraph properties and the other has
        ' none at all.
        Assert.False(VerifyWithoutError(Of Verifier2_1_2)(Docx(P("スペインの格付け") & P("本文", "<w:jc w:val=""left""/>"))))
        Assert.False(VerifyWithoutError(Of Verifier2_1_2)(Docx(P("スペインの格付け") & P("本文"))))
    End Sub

    <Fact>
    Public Sub Verifier2_1_3_StyleSetSaved()
        ' The Using block ends the SavedUserState scope even when an assertion throws.
        Using New SavedUserState()
            Dim file = Profile("QuickStyles", "冊子用.dotx")
            ' Deleting first keeps a file left over from an earlier run from making the false
            ' assertion pass.
            If IO.File.Exists(file) Then IO.File.Delete(file)
            Assert.False(Verify(Of Verifier2_1_3)(Docx("<w:p/>")))
            ' The document is the same in both checks. Only the file created by Touch changes
            ' between the failing and passing result.
            Touch(file)
            Assert.True(Verify(Of Verifier2_1_3)(Docx("<w:p/>")))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier2_1_4_NoComments()
        Assert.True(Verify(Of Verifier2_1_4)(Docx("<w:p/>")))
        ' The comments part holds no comment elements, yet the check fails. So having the part at
        ' all is enough to fail.
        Assert.False(Verify(Of Verifier2_1_4)(Docx("<w:p/>", more:=Sub(m) m.AddNewPart(Of WordprocessingCommentsPart)().Comments = New W.Comments(Wrap("comments", "")))))
    End Sub

    <Fact>
    Public Sub Verifier2_1_5_TableOfFiguresEntries()
        Dim entries = Entry("図 1 犬山城", link:=True) & Entry("図 2 松本城", link:=True)
        Dim answer = Docx(P("図表目次") & entries & P("本文"))
        Assert.True(Verify(Of Verifier2_1_5)(answer, answer))
        ' A heading with no entries between it and the body text fails.
        Assert.False(Verify(Of Verifier2_1_5)(Docx(P("図表目次") & P("本文")), answer))
        Dim noFonts = Docx(P("図表目次") & entries.Replace("<w:rFonts w:eastAsiaTheme=""minorEastAsia""/>", "") & P("本文"))
        Assert.False(VerifyWithoutError(Of Verifier2_1_5)(noFonts, answer))
        Assert.True(Verify(Of Verifier2_1_5)(noFonts, noFonts))
    End Sub

    <Fact>
    Public Sub Verifier2_2_1_SourceStyleCreatedAndApplied()
        Dim source = "出典：文部科学省ホームページ　（http://www.mext.go.jp/）"
        ' Only the second of two identical paragraphs gets the s1 style built by Style. The first
        ' paragraph stays unstyled.
        Dim answer = Docx(P(source) & P(source, "<w:pStyle w:val=""s1""/>"), Style("文献情報"))
        Assert.True(Verify(Of Verifier2_2_1)(answer, answer))
        ' The style exists but is applied to neither paragraph.
        Assert.False(Verify(Of Verifier2_2_1)(Docx(P(source) & P(source), Style("文献情報")), answer))
        ' The style is applied, but marking it qFormat makes the check fail.
        Assert.False(Verify(Of Verifier2_2_1)(Docx(P(source) & P(source, "<w:pStyle w:val=""s1""/>"), Style("文献情報", qFormat:="<w:qFormat/>")), answer))
        ' The paragraph has paragraph properties but no pStyle, so the second paragraph is not
        ' styled at all.
        Assert.False(VerifyWithoutError(Of Verifier2_2_1)(Docx(P(source) & P(source, "<w:jc w:val=""left""/>"), Style("文献情報")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_2_CaptionBeforeThirdTable()
        Dim table = "<w:tbl><w:tr><w:tc><w:p/></w:tc></w:tr></w:tbl>"
        ' Lays out two tables, then a caption paragraph, then a third table. The caption holds a
        ' SEQ field with result 1 and trailing text, and pPr lands on the caption paragraph.
        Dim caption = Function(pPr As String) table & table & "<w:p><w:pPr>" & pPr & "</w:pPr><w:r><w:t>表</w:t></w:r><w:fldSimple w:instr="" SEQ 表 \* ARABIC "">" &
            "<w:r><w:t>1</w:t></w:r></w:fldSimple><w:r><w:t>：年表</w:t></w:r></w:p>" & table
        Dim answer = Docx(caption("<w:keepNext/>"))
        Assert.True(Verify(Of Verifier2_2_2)(answer, answer))
        ' Without keepNext the same caption fails. This is the only difference from the answer.
        Assert.False(Verify(Of Verifier2_2_2)(Docx(caption("")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_2_3_TitleFieldInTheme()
        ' The instruction keeps its extra spaces and the MERGEFORMAT switch; the result run shows
        ' the title text.
        Dim work = Docx("<w:p><w:r><w:t>テーマ：</w:t></w:r>" & String.Format(Field, " TITLE   \* MERGEFORMAT ", "ゆとり教育の変遷") & "</w:p>")
        Assert.True(Verify(Of Verifier2_2_3)(work, work))
        ' The same visible text typed as plain text, with no field, fails.
        Assert.False(Verify(Of Verifier2_2_3)(Docx(P("テーマ：ゆとり教育の変遷")), work))
    End Sub

    <Fact>
    Public Sub Verifier2_2_4_AutoHyphenationOff()
        ' Settings without an autoHyphenation element pass. The defaultTabStop is there only so
        ' the settings part has content.
        Assert.True(Verify(Of Verifier2_2_4)(Docx("<w:p/>", settings:="<w:defaultTabStop w:val=""840""/>")))
        Assert.False(Verify(Of Verifier2_2_4)(Docx("<w:p/>", settings:="<w:autoHyphenation/>")))
    End Sub

    <Fact>
    Public Sub Verifier2_2_5_NoLanguageOnPisa()
        Dim phrase = "Programme for International Student Assessment"
        ' The second paragraph splits "PISA（" and the phrase into separate runs. rPr applies only
        ' to the phrase run.
        Dim pisa = Function(rPr As String) Docx(P(phrase) & "<w:p><w:r><w:t>PISA（</w:t></w:r><w:r><w:rPr>" & rPr & "</w:rPr><w:t>" & phrase & "</w:t></w:r></w:p>")
        Dim answer = pisa("")
        Assert.True(Verify(Of Verifier2_2_5)(answer, answer))
        ' An explicit language on the phrase run fails against the answer, which has none.
        Assert.False(Verify(Of Verifier2_2_5)(pisa("<w:lang w:val=""en-US""/>"), answer))
        ' Here a tab run stands in place of the "PISA（" text, and this still returns True.
        Assert.True(VerifyWithoutError(Of Verifier2_2_5)(Docx(P(phrase) & "<w:p><w:r><w:tab/></w:r><w:r><w:t>" & phrase & "</w:t></w:r></w:p>")))
    End Sub

    <Fact>
    Public Sub Verifier2_3_1_TrackedSubtitleChangeThenTrackingOff()
        Dim change = "<w:rPrChange w:id=""{0}"" w:author=""a""><w:rPr/></w:rPrChange>"
        Dim subtitle = "～フィルム一眼レフとデジタル一眼レフの違いについてまとめてみた～"
        ' Wraps two content controls in a text box inside an inline drawing: one aliased as the
        ' title and one as the subtitle. Tracked formatting changes, with ids 1 and 2, sit on both
        ' the control's properties and the subtitle run.
        Dim work = Function(settings As String, text As String) Docx("<w:p><w:r><mc:AlternateContent><mc:Choice Requires=""wps""><w:drawing><wp:inline><a:graphic><a:graphicData>" &
            "<wps:wsp><wps:txbx><w:txbxContent><w:sdt><w:sdtPr><w:alias w:val=""タイトル""/></w:sdtPr><w:sdtContent><w:p/></w:sdtContent></w:sdt>" &
            "<w:sdt><w:sdtPr><w:rPr><w:b/>" & String.Format(change, 1) & "</w:rPr><w:alias w:val=""サブタイトル""/></w:sdtPr><w:sdtContent><w:p><w:r><w:rPr><w:b/>" &
            String.Format(change, 2) & "</w:rPr><w:t>" & text & "</w:t></w:r></w:p></w:sdtContent></w:sdt>" &
            "</w:txbxContent></wps:txbx></wps:wsp></a:graphicData></a:graphic></wp:inline></w:drawing></mc:Choice></mc:AlternateContent></w:r></w:p>", settings:=settings)
        Assert.True(Verify(Of Verifier2_3_1)(work("", subtitle)))
        ' Leaving revision tracking on in settings makes the otherwise passing document fail.
        Assert.False(Verify(Of Verifier2_3_1)(work("<w:trackRevisions/>", subtitle)))
        ' An empty subtitle fails, and so does one with a trailing full stop. The subtitle text
        ' must match exactly.
        Assert.False(VerifyWithoutError(Of Verifier2_3_1)(work("", "")))
        Assert.False(VerifyWithoutError(Of Verifier2_3_1)(work("", subtitle & "。")))
    End Sub

    <Fact>
    Public Sub Verifier2_3_2_TableOfContentsEntries()
        ' The entries sit between two paragraphs, one holding the field's begin marker and one
        ' holding its end marker.
        Dim toc = Function(tabs As Boolean) Docx(P("目次") & "<w:p><w:r><w:fldChar w:fldCharType=""begin""/></w:r></w:p>" &
            Entry("第1章", tabs) & Entry("第2章", tabs) & "<w:p><w:r><w:fldChar w:fldCharType=""end""/></w:r></w:p>")
        Dim answer = toc(True)
        Assert.True(Verify(Of Verifier2_3_2)(answer, answer))
        ' Entries without their tab stops fail against an answer that has them.
        Assert.False(VerifyWithoutError(Of Verifier2_3_2)(toc(False), answer))
        ' This variant leaves the field open to the end of the document, with no end marker, and
        ' still passes.
        Dim atTheEnd = Docx(P("目次") & "<w:p><w:r><w:fldChar w:fldCharType=""begin""/></w:r></w:p>" & Entry("第1章", True) & Entry("第2章", True))
        Assert.True(Verify(Of Verifier2_3_2)(atTheEnd, atTheEnd))
    End Sub

    <Fact>
    Public Sub Verifier2_3_3_IndexFieldAndEntries()
        ' The heading comes first, then one paragraph holding the given field markup, then two
        ' entries, then an empty trailing paragraph.
        Dim index = Function(field As String, tabs As Boolean) Docx(P("索引") & "<w:p>" & field & "</w:p>" & Entry("一眼レフ", tabs) & Entry("ミラーレス", tabs) & "<w:p/>")
        ' An INDEX field with the switches \c "2" and \z "1041" and an empty displayed result.
        Dim answer = index(String.Format(Field, " INDEX \c ""2"" \z ""1041"" ", ""), True)
        Assert.True(Verify(Of Verifier2_3_3)(answer, answer))
        ' Both entries are present, but with no field the check fails.
        Assert.False(Verify(Of Verifier2_3_3)(index("", True), answer))
        Assert.False(VerifyWithoutError(Of Verifier2_3_3)(index(String.Format(Field, " INDEX \c ""2"" \z ""1041"" ", ""), False), answer))
        ' Like the TOC case, the document ends right after the entries, with no closing paragraph,
        ' and it still passes.
        Dim atTheEnd = Docx(P("索引") & "<w:p>" & String.Format(Field, " INDEX \c ""2"" \z ""1041"" ", "") & "</w:p>" & Entry("一眼レフ", True) & Entry("ミラーレス", True))
        Assert.True(Verify(Of Verifier2_3_3)(atTheEnd, atTheEnd))
    End Sub

    <Fact>
    Public Sub Verifier2_3_4_Heading2SpacingAndItalic()
        ' Defines a paragraph style with styleId "2", named heading 2 and italic. pPr lets each
        ' case vary its spacing.
        Dim heading = Function(pPr As String) Docx("<w:p/>", "<w:style w:type=""paragraph"" w:styleId=""2""><w:name w:val=""heading 2""/><w:pPr>" &
            pPr & "</w:pPr><w:rPr><w:i/></w:rPr></w:style>")
        ' The answer sets both before and beforeLines to 100 and gives no after spacing.
        Dim answer = heading("<w:spacing w:before=""100"" w:beforeLines=""100""/>")
        Assert.True(Verify(Of Verifier2_3_4)(answer, answer))
        Assert.False(Verify(Of Verifier2_3_4)(heading("<w:spacing w:before=""100"" w:beforeLines=""100"" w:after=""100""/>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier2_3_4)(heading(""), answer))
        Assert.False(VerifyWithoutError(Of Verifier2_3_4)(heading("<w:spacing w:beforeLines=""100""/>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier2_3_4)(heading("<w:spacing w:before=""100""/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_3_5_MacroSecurity()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' One registry value fails and the other passes. SavedUserState is meant to put the
            ' value back when the block ends.
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)
            Assert.False(Verify(Of Verifier2_3_5)(work))
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(4)
            Assert.True(Verify(Of Verifier2_3_5)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier2_4_1_LetterMergeWithListAndCompanyField()
        ' Each call creates the document, touches a list file in the same folder and then adds a
        ' settings part. That settings part declares a form-letter merge whose connection string
        ' points at that file's full path.
        Dim letter = Function(field As String)
                         Dim work = Docx("<w:p>" & field & "<w:r><w:t>　御中</w:t></w:r></w:p>")
                         Dim list = Path.Combine(Path.GetDirectoryName(work), "得意先リスト_bp.xlsx")
                         Touch(list)
                         ' Opening for editing and closing at End Using writes the settings part
                         ' back before the path is returned.
                         Using document = WordprocessingDocument.Open(work, True)
                             document.MainDocumentPart.AddNewPart(Of DocumentSettingsPart)().Settings = New W.Settings(Wrap("settings", "<w:mailMerge>" &
                                 "<w:mainDocumentType w:val=""formLetters""/><w:connectString w:val=""Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & list &
                                 ";Mode=Read""/><w:query w:val=""SELECT * FROM `Sheet1$` ""/><w:odso/></w:mailMerge>"))
                         End Using
                         Return work
                     End Function
        ' A MERGEFIELD for the company name is placed before the "御中" run.
        Assert.True(Verify(Of Verifier2_4_1)(letter(String.Format(Field, " MERGEFIELD 会社名 ", "«会社名»"))))
        ' With no merge field in the paragraph, the check fails.
        Assert.False(VerifyWithoutError(Of Verifier2_4_1)(letter("")))
    End Sub

    <Fact>
    Public Sub Verifier2_4_2_AllCommentsDone()
        ' Builds a comment extension part with two entries. The first is always marked done; done
        ' supplies the second entry's attribute text.
        Dim comments = Function(done As String) Docx("<w:p/>", more:=Sub(m) m.AddNewPart(Of WordprocessingCommentsExPart)().CommentsEx =
            New DocumentFormat.OpenXml.Office2013.Word.CommentsEx("<w15:commentsEx xmlns:w15=""http://schemas.microsoft.com/office/word/2012/wordml"">" &
                "<w15:commentEx w15:paraId=""00000001"" w15:done=""1""/><w15:commentEx w15:paraId=""00000002""" & done & "/></w15:commentsEx>"))
        ' The check passes only when both entries are done. A "0" value or a missing attribute
        ' fails, and so does a document without the part.
        Assert.True(Verify(Of Verifier2_4_2)(comments(" w15:done=""1""")))
        Assert.False(Verify(Of Verifier2_4_2)(comments(" w15:done=""0""")))
        Assert.False(VerifyWithoutError(Of Verifier2_4_2)(comments("")))
        Assert.False(VerifyWithoutError(Of Verifier2_4_2)(Docx("<w:p/>")))
    End Sub

    <Fact>
    Public Sub Verifier2_4_3_MultiLineTextControl()
        ' Builds a single plain-text content control. text becomes the attributes of <w:text/>,
        ' and content goes inside the control.
        Dim control = Function(text As String, content As String) Docx("<w:sdt><w:sdtPr><w:text" & text & "/></w:sdtPr><w:sdtContent>" & content & "</w:sdtContent></w:sdt>")
        ' Two text runs separated by a line break, all in one paragraph.
        Dim lines = "<w:p><w:r><w:t>お問い合わせは⇒ワード旅行株式会社</w:t></w:r><w:r><w:br/></w:r><w:r><w:t>★担当：虎辺留太郎</w:t></w:r></w:p>"
        Assert.True(Verify(Of Verifier2_4_3)(control(" w:multiLine=""1""", lines)))
        Assert.False(Verify(Of Verifier2_4_3)(control(" w:multiLine=""0""", lines)))
        Assert.False(VerifyWithoutError(Of Verifier2_4_3)(control("", lines)))
        ' multiLine is on, but content with no line break fails, and so does a table inside the
        ' control.
        Assert.False(VerifyWithoutError(Of Verifier2_4_3)(control(" w:multiLine=""1""", "<w:p><w:r><w:t>お問い合わせは⇒ワード旅行株式会社</w:t></w:r></w:p>")))
        Assert.False(VerifyWithoutError(Of Verifier2_4_3)(control(" w:multiLine=""1""", "<w:tbl><w:tr><w:tc><w:p/></w:tc></w:tr></w:tbl>")))
    End Sub

    <Fact>
    Public Sub Verifier2_4_4_TourNameStyle()
        ' The style keeps Style's defaults: bold, 12 pt and no qFormat.
        Dim answer = Docx("<w:p/>", Style("ツアー名"))
        Assert.True(Verify(Of Verifier2_4_4)(answer, answer))
        ' Dropping the size so that only bold remains fails. So does adding qFormat.
        Assert.False(Verify(Of Verifier2_4_4)(Docx("<w:p/>", Style("ツアー名", "<w:b/>")), answer))
        Assert.False(Verify(Of Verifier2_4_4)(Docx("<w:p/>", Style("ツアー名", qFormat:="<w:qFormat/>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_4_5_ChartObjectAfterCourse()
        ' The paragraph after the heading holds an embedded chart object with a minimal shape
        ' type. ole supplies the link settings inside the OLE element.
        Dim chart = Function(ole As String) Docx(P("犬山城コース") & "<w:p><w:r><w:object><v:shapetype><v:formulas><v:f eqn=""if lineDrawn pixelLineWidth 0""/><v:f eqn=""sum @0 1 0""/>" &
            "</v:formulas></v:shapetype><o:OLEObject Type=""Embed"" ProgID=""Excel.Chart.8"">" & ole & "</o:OLEObject></w:object></w:r></w:p>")
        ' Each later case changes exactly one of these three values: link type, locked flag or
        ' field codes. Each such change fails.
        Dim fields = "<o:LinkType>EnhancedMetaFile</o:LinkType><o:LockedField>false</o:LockedField><o:FieldCodes>\s</o:FieldCodes>"
        Dim answer = chart(fields)
        Assert.True(Verify(Of Verifier2_4_5)(answer, answer))
        ' A plain paragraph after the heading, with no object, fails.
        Assert.False(Verify(Of Verifier2_4_5)(Docx(P("犬山城コース") & P("")), answer))
        Assert.False(Verify(Of Verifier2_4_5)(chart(fields.Replace("EnhancedMetaFile", "Picture")), answer))
        Assert.False(Verify(Of Verifier2_4_5)(chart(fields.Replace("false", "true")), answer))
        Assert.False(Verify(Of Verifier2_4_5)(chart(fields.Replace("\s", "\s \* MERGEFORMAT")), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_4_6_ThemeFonts()
        ' Writes a theme whose font scheme name, and both the major and minor latin and east-Asian
        ' typefaces, all equal font. The complex-script typeface is left empty.
        Dim theme = Function(font As String) Docx("<w:p/>", more:=Sub(m) m.AddNewPart(Of ThemePart)().Theme = New A.Theme(
            "<a:theme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" name=""Office""><a:themeElements><a:fontScheme name=""" & font & """>" &
            String.Concat({"major", "minor"}.Select(Function(f) "<a:" & f & "Font><a:latin typeface=""" & font & """/><a:ea typeface=""" & font & """/><a:cs typeface=""""/></a:" & f & "Font>")) &
            "</a:fontScheme></a:themeElements></a:theme>"))
        Dim answer = theme("Century Gothic")
        Assert.True(Verify(Of Verifier2_4_6)(answer, answer))
        ' Keeping the default scheme name and typeface fails.
        Assert.False(Verify(Of Verifier2_4_6)(theme("Office"), answer))
    End Sub

    <Fact>
    Public Sub Verifier2_5_1_DefaultFontSavedToNormal()
        Using New SavedUserState()
            ' The document defaults set the east-Asian font that the normal template must match.
            Dim work = Docx(P("現存するお城について"), "<w:docDefaults><w:rPrDefault><w:rPr><w:rFonts w:asciiTheme=""minorHAnsi"" w:eastAsia=""HG丸ｺﾞｼｯｸM-PRO"" " &
                "w:hAnsiTheme=""minorHAnsi"" w:cstheme=""minorBidi""/><w:sz w:val=""22""/><w:szCs w:val=""22""/></w:rPr></w:rPrDefault></w:docDefaults>")
            ' Writes a macro-enabled normal template under the profile's Templates folder. Its
            ' font table lists only the given font.
            Dim normal = Sub(font As String)
                             Dim file = Profile("Templates", "Normal.dotm")
                             ' CreateDirectory does nothing if the folder already exists; without
                             ' it, Create would fail when the Templates folder is missing.
                             Directory.CreateDirectory(Path.GetDirectoryName(file))
                             Using document = WordprocessingDocument.Create(file, DocumentFormat.OpenXml.WordprocessingDocumentType.MacroEnabledTemplate)
                                 Dim main = document.AddMainDocumentPart()
                                 main.Document = New W.Document(Wrap("document", "<w:body/>"))
                                 main.AddNewPart(Of FontTablePart)().Fonts = New W.Fonts(Wrap("fonts", "<w:font w:name=""" & font & """/>"))
                             End Using
                         End Sub
            ' A template whose font differs from the document default fails; rewriting it with the
            ' matching font passes. The document itself is unchanged.
            normal("HGSｺﾞｼｯｸM")
            Assert.False(Verify(Of Verifier2_5_1)(work, work))
            normal("HG丸ｺﾞｼｯｸM-PRO")
            Assert.True(Verify(Of Verifier2_5_1)(work, work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier2_5_2_DoubleUnderlinedTerm()
        ' The underline is on the run holding the term; the preceding "国宝と" run has no formatting.
        Dim term = Function(u As String) "<w:p><w:r><w:t>国宝と</w:t></w:r><w:r><w:rPr><w:u w:val=""" & u & """/></w:rPr><w:t>重要文化財</w:t></w:r></w:p>"
        Assert.True(Verify(Of Verifier2_5_2)(Docx(term("double") & term("double"))))
        ' Every occurrence must be double underlined. One single underline fails, one bold run in
        ' place of the underline fails, and one unsplit plain paragraph fails.
        Assert.False(Verify(Of Verifier2_5_2)(Docx(term("double") & term("single"))))
        Assert.False(VerifyWithoutError(Of Verifier2_5_2)(Docx(term("double") & term("double").Replace("<w:u w:val=""double""/>", "<w:b/>"))))
        Assert.False(VerifyWithoutError(Of Verifier2_5_2)(Docx(term("double") & P("国宝と重要文化財"))))
    End Sub

    <Fact>
    Public Sub Verifier2_5_3_ThemeAndStyleSetLockedWithoutProtection()
        Dim styles = "<w:latentStyles><w:lsdException w:name=""Normal"" w:qFormat=""1""/></w:latentStyles>"
        ' Both style-lock settings are present along with latent styles. Adding enforced read-only
        ' protection, as in the next case, makes the same locks fail.
        Assert.True(Verify(Of Verifier2_5_3)(Docx("<w:p/>", styles, "<w:styleLockTheme/><w:styleLockQFSet/>")))
        Assert.False(Verify(Of Verifier2_5_3)(Docx("<w:p/>", styles, "<w:documentProtection w:edit=""readOnly"" w:enforcement=""1""/><w:styleLockTheme/><w:styleLockQFSet/>")))
    End Sub

    <Fact>
    Public Sub Verifier2_5_4_SaveDateInHeader()
        ' The section's default header reference and the added header part share the id rIdH.
        ' content is placed in the header's single paragraph.
        Dim header = Function(content As String) Docx("<w:p/><w:sectPr><w:headerReference w:type=""default"" r:id=""rIdH""/></w:sectPr>",
            more:=Sub(m) m.AddNewPart(Of HeaderPart)("rIdH").Header = New W.Header(Wrap("hdr", "<w:p>" & content & "</w:p>")))
        ' A SAVEDATE field with a date format switch passes. The same text typed plainly fails,
        ' and a section with no header reference fails.
        Assert.True(Verify(Of Verifier2_5_4)(header(String.Format(Field, " SAVEDATE  \@ ""M/d(aaa)""  \* MERGEFORMAT ", "5/1(水)"))))
        Assert.False(Verify(Of Verifier2_5_4)(header("<w:r><w:t>5/1(水)</w:t></w:r>")))
        Assert.False(VerifyWithoutError(Of Verifier2_5_4)(Docx("<w:p/><w:sectPr/>")))
    End Sub

    <Fact>
    Public Sub Verifier2_5_5_ChangesAccepted()
        Dim answer = Docx(P("城"))
        Assert.True(Verify(Of Verifier2_5_5)(answer, answer))
        ' An unaccepted insertion around the same text fails against the answer.
        Assert.False(Verify(Of Verifier2_5_5)(Docx("<w:p><w:ins w:id=""1"" w:author=""a""><w:r><w:t>城</w:t></w:r></w:ins></w:p>"), answer))
    End Sub
End Class
