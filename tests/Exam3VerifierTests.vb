Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class Exam3VerifierTests
    Private Const Field As String = "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">{0}</w:instrText></w:r>" &
        "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>{1}</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>"
    Private Const Borders As String = "<w:top w:val=""double"" w:sz=""4"" w:space=""1"" w:color=""2F5496""/><w:bottom w:val=""double"" w:sz=""4"" w:space=""1"" w:color=""2F5496""/>"

    ''' <summary>
    ''' Builds one run; the rPr wrapper is written only when run properties are given.
    ''' xml:space="preserve" keeps edge spaces in the text, so R("表 ") keeps the space before the
    ''' caption number in 3_4_4.
    ''' </summary>
    Private Shared Function R(text As String, Optional rPr As String = "") As String
        Return "<w:r>" & If(rPr = "", "", "<w:rPr>" & rPr & "</w:rPr>") & "<w:t xml:space=""preserve"">" & text & "</w:t></w:r>"
    End Function

    ''' <summary>
    ''' Wraps a single run in a paragraph. pPr is left out when empty, and rPr is handed on to R, so
    ''' P(x) is a paragraph with one plain run.
    ''' </summary>
    Private Shared Function P(text As String, Optional pPr As String = "", Optional rPr As String = "") As String
        Return "<w:p>" & If(pPr = "", "", "<w:pPr>" & pPr & "</w:pPr>") & R(text, rPr) & "</w:p>"
    End Function

    ''' <summary>
    ''' Formats a style element from its type, id and display name, then appends the content XML
    ''' unchanged. Callers supply their own pPr, rPr, basedOn or qFormat markup.
    ''' </summary>
    Private Shared Function Style(type As String, id As String, name As String, content As String) As String
        Return String.Format("<w:style w:type=""{0}"" w:styleId=""{1}""><w:name w:val=""{2}""/>{3}</w:style>", type, id, name, content)
    End Function

    ''' <summary>A table-of-contents entry: tab stop, paragraph-mark fonts, optional field runs, hyperlinked text.</summary>
    Private Shared Function Entry(text As String, Optional fonts As String = "", Optional field As String = "") As String
        ' The paragraph-mark rPr is written even when fonts is empty, giving the literal
        ' "<w:rPr></w:rPr>". Tests in 3_4_3, 3_4_4 and 3_5_5 remove or replace that exact string,
        ' so changing its spelling would silently alter those cases. Field runs go before the
        ' hyperlink, which lets 3_4_4 open its TOC field inside the first entry.
        Return "<w:p><w:pPr><w:tabs><w:tab w:val=""right"" w:leader=""dot"" w:pos=""8494""/></w:tabs><w:rPr>" & fonts & "</w:rPr></w:pPr>" &
            field & "<w:hyperlink w:anchor=""_Toc1"">" & R(text) & "</w:hyperlink></w:p>"
    End Function

    ''' <summary>
    ''' Returns a callback for the more parameter of Docx that adds a comments part holding one
    ''' comment with id 0. The comment's text is the only thing the caller varies.
    ''' </summary>
    Private Shared Function Comments(text As String) As Action(Of MainDocumentPart)
        Return Sub(m) m.AddNewPart(Of WordprocessingCommentsPart)().Comments =
            New W.Comments(Wrap("comments", "<w:comment w:id=""0"" w:author=""a"">" & P(text) & "</w:comment>"))
    End Function

    <Fact>
    Public Sub Verifier3_1_1_NoCommentsPart()
        ' An empty body with no comments part passes, while the same body with a comments part
        ' added fails.
        Assert.True(Verify(Of Verifier3_1_1)(Docx("<w:p/>")))
        Assert.False(Verify(Of Verifier3_1_1)(Docx("<w:p/>", more:=Comments("確認"))))
    End Sub

    <Fact>
    Public Sub Verifier3_1_2_TitleStyleWithTopAndBottomBordersApplied()
        ' The title style carries both borders in pPr plus bold. The cases below vary, one at a
        ' time, whether it is applied, whether qFormat is present and whether the borders exist.
        Dim styles = Style("paragraph", "T", "タイトル", "<w:pPr><w:pBdr>" & Borders & "</w:pBdr></w:pPr><w:rPr><w:b/></w:rPr>")
        Assert.True(Verify(Of Verifier3_1_2)(Docx(P("桜まつり", "<w:pStyle w:val=""T""/>"), styles)))
        ' The same styles with no pStyle on the paragraph, so the style exists but is unused.
        Assert.False(Verify(Of Verifier3_1_2)(Docx(P("桜まつり"), styles)))
        ' The only change is a qFormat element inserted before pPr, and that alone turns the
        ' result to false.
        Assert.False(Verify(Of Verifier3_1_2)(Docx(P("桜まつり", "<w:pStyle w:val=""T""/>"), styles.Replace("<w:pPr>", "<w:qFormat/><w:pPr>"))))
        ' The style here has no pBdr at all and is run through VerifyWithoutError; it must still
        ' come out false.
        Assert.False(VerifyWithoutError(Of Verifier3_1_2)(Docx(P("桜まつり", "<w:pStyle w:val=""T""/>"), Style("paragraph", "T", "タイトル", "<w:rPr><w:b/></w:rPr>"))))
    End Sub

    <Fact>
    Public Sub Verifier3_1_3_StrongRunFormatting()
        ' Each document differs only in the run properties of a character style named Strong.
        Dim strong = Function(rPr As String) Docx("<w:p/>", Style("character", "S", "Strong", "<w:rPr>" & rPr & "</w:rPr>"))
        Dim answer = strong("<w:b/><w:color w:val=""C00000""/>")
        Assert.True(Verify(Of Verifier3_1_3)(answer))
        ' Bold without the color fails; the correct document is passed as the second argument.
        Assert.False(Verify(Of Verifier3_1_3)(strong("<w:b/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_1_4_FramedBlockInBuildingBlocks()
        ' Every write under the profile path happens inside this SavedUserState Using block.
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            Dim blocks = Profile("Document Building Blocks", "1041", "16", "Building Blocks.dotx")
            ' Touch runs on the building-blocks path first. Then a new docx with a glossary part
            ' holding one building block is copied over that path, with File.Copy's True
            ' overwriting it. The behavior argument fills w:behavior, and nothing else differs
            ' between calls.
            Dim save = Sub(behavior As String)
                           Touch(blocks)
                           File.Copy(Docx("<w:p/>", more:=Sub(m) m.AddNewPart(Of GlossaryDocumentPart)().GlossaryDocument = New W.GlossaryDocument(Wrap("glossaryDocument",
                               "<w:docParts><w:docPart><w:docPartPr><w:name w:val=""囲み枠""/><w:category><w:name w:val=""全般""/><w:gallery w:val=""docParts""/></w:category>" &
                               "<w:behaviors><w:behavior w:val=""" & behavior & """/></w:behaviors></w:docPartPr><w:docPartBody>" &
                               P("🌸中央公園桜まつり4/1～4/2　10時～22時") & P("桜まつりのメインとなる会場は、中央公園エリアです。4/1は小中学校吹奏楽部のパレード、" &
                               "4/2はチャリティライブなどのパフォーマンスショーを開催します。周辺に露店が多数出店し、毎年大変な賑わいです。日没後は公園内の桜を照らすライトアップを楽しめます。") &
                               "</w:docPartBody></w:docPart></w:docParts>"))), blocks, True)
                       End Sub
            ' Before save has run, the check must report false.
            Assert.False(Verify(Of Verifier3_1_4)(work))
            ' A building block saved with behavior "p" still fails; only "content" in the next
            ' call passes.
            save("p")
            Assert.False(Verify(Of Verifier3_1_4)(work))
            save("content")
            Assert.True(Verify(Of Verifier3_1_4)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier3_1_5_CouncilMembersRemovedFromTheList()
        Dim work = Docx("<w:p/>")
        ' The database file sits in the same folder as the work document.
        Dim list = Path.Combine(Path.GetDirectoryName(work), "配布先リスト_bp.mdb")
        ' Creates the table and then fills it. The recursive CTE counts i from 1 to 13, giving 13
        ' identical rows, and the last statement adds one row with a second value.
        Database(list, "CREATE TABLE Office_Address_List (役職 TEXT)",
                 "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < 13) INSERT INTO Office_Address_List SELECT '自治会長' FROM n",
                 "INSERT INTO Office_Address_List VALUES ('和戸市議会議員')")
        ' With that extra row present, the check fails.
        Assert.False(Verify(Of Verifier3_1_5)(work))
        ' Deleting by exact match removes only the extra row and leaves the 13 others, after which
        ' the check passes.
        Database(list, "DELETE FROM Office_Address_List WHERE 役職 = '和戸市議会議員'")
        Assert.True(Verify(Of Verifier3_1_5)(work))
    End Sub

    <Fact>
    Public Sub Verifier3_2_1_ControlCannotBeDeleted()
        ' A label run followed by a drop-down content control whose w:lock value is the parameter.
        Dim control = Function(lock As String) Docx("<w:p>" & R("参加区分：") & "<w:sdt><w:sdtPr><w:lock w:val=""" & lock & """/><w:dropDownList/></w:sdtPr><w:sdtContent>" &
                                                    R("アイテムを選択してください。") & "</w:sdtContent></w:sdt></w:p>")
        ' sdtLocked passes and contentLocked fails, so the lock kind matters, not just its
        ' presence.
        Assert.True(Verify(Of Verifier3_2_1)(control("sdtLocked")))
        Assert.False(Verify(Of Verifier3_2_1)(control("contentLocked")))
        ' Plain text with no sdt element must give false.
        Assert.False(VerifyWithoutError(Of Verifier3_2_1)(Docx(P("参加区分：アイテムを選択してください。"))))
    End Sub

    <Fact>
    Public Sub Verifier3_2_2_CreateDateFieldAfterIssueDate()
        ' A CREATEDATE field with the given date picture. The shown result text is the same in
        ' every case, so only the field code and its position vary.
        Dim created = Function(format As String) String.Format(Field, " CREATEDATE  \@ """ & format & """  \* MERGEFORMAT ", "2017年4月")
        Assert.True(Verify(Of Verifier3_2_2)(Docx("<w:p>" & R("発行日：") & created("yyyy年M月") & "</w:p>")))
        ' A different date picture fails even though the displayed text is unchanged.
        Assert.False(Verify(Of Verifier3_2_2)(Docx("<w:p>" & R("発行日：") & created("yyyy/M/d") & "</w:p>")))
        ' The field placed before the label fails, so order within the paragraph counts.
        Assert.False(Verify(Of Verifier3_2_2)(Docx("<w:p>" & created("yyyy年M月") & R("発行日：") & "</w:p>")))
        ' Static text in place of a field, and an empty paragraph, must both yield false.
        Assert.False(VerifyWithoutError(Of Verifier3_2_2)(Docx(P("発行日：2017年4月"))))
        Assert.False(VerifyWithoutError(Of Verifier3_2_2)(Docx("<w:p/>")))
    End Sub

    <Fact>
    Public Sub Verifier3_2_3_FormattingCopiedOntoTheSentence()
        Const Sentence As String = "入館は無料です。プレイルームのみ100円です。"
        ' The answer run is bold, colored and single-underlined on the whole sentence.
        Dim answer = Docx(P(Sentence, rPr:="<w:b/><w:color w:val=""FF0000""/><w:u w:val=""single""/>"))
        Assert.True(Verify(Of Verifier3_2_3)(answer))
        ' Bold alone on the same sentence fails.
        Assert.False(Verify(Of Verifier3_2_3)(Docx(P(Sentence, rPr:="<w:b/>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_2_4_LinkedNoticeFileInserted()
        ' OLE link settings shared by the cases below. Each failing case changes exactly one of
        ' the three values with Replace.
        Const Ole As String = "<o:LinkType>EnhancedMetaFile</o:LinkType><o:LockedField>false</o:LockedField><o:FieldCodes>\f 0</o:FieldCodes>"
        ' The body is a heading paragraph, a paragraph whose object points at r:id rIdL, and a
        ' closing paragraph. The more callback registers rIdL as an external oleObject
        ' relationship to a file URI, so the linked file name is set only through that
        ' relationship.
        Dim linked = Function(file As String, obj As String) Docx(P("▶▷▶お知らせ") & "<w:p><w:r><w:object><o:OLEObject Type=""Link"" r:id=""rIdL"">" & obj &
            "</o:OLEObject></w:object></w:r></w:p>" & P("開館時間"),
            more:=Sub(m) m.AddExternalRelationship("http://schemas.openxmlformats.org/officeDocument/2006/relationships/oleObject", New Uri("file:///C:/bp/" & file), "rIdL"))
        Dim answer = linked("今月のお知らせ_bp.docx", Ole)
        Assert.True(Verify(Of Verifier3_2_4)(answer))
        ' A different file name fails; the next three lines change link type, locked flag and the
        ' \f switch, one each.
        Assert.False(Verify(Of Verifier3_2_4)(linked("先月のお知らせ_bp.docx", Ole), answer))
        Assert.False(Verify(Of Verifier3_2_4)(linked("今月のお知らせ_bp.docx", Ole.Replace("EnhancedMetaFile", "Picture")), answer))
        Assert.False(Verify(Of Verifier3_2_4)(linked("今月のお知らせ_bp.docx", Ole.Replace("false", "true")), answer))
        Assert.False(Verify(Of Verifier3_2_4)(linked("今月のお知らせ_bp.docx", Ole.Replace("\f 0", "\f 1")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_2_5_Heading1SpacingBordersAndColor()
        ' A heading 1 style with the given borders, line spacing of 360 with lineRule auto (240ths
        ' of a line, so 1.5 lines), and a theme-based color.
        Dim heading = Function(borders As String) Docx("<w:p/>", Style("paragraph", "1", "heading 1", "<w:pPr><w:pBdr>" & borders & "</w:pBdr><w:spacing w:line=""360"" w:lineRule=""auto""/></w:pPr>" &
                                                                   "<w:rPr><w:color w:val=""2F5496"" w:themeColor=""accent1"" w:themeShade=""BF""/></w:rPr>"))
        Dim answer = heading(Borders)
        Assert.True(Verify(Of Verifier3_2_5)(answer))
        ' Single instead of double borders fails.
        Assert.False(Verify(Of Verifier3_2_5)(heading(Borders.Replace("double", "single")), answer))
        ' A style holding only the borders, with no spacing or color, must also give false.
        Assert.False(VerifyWithoutError(Of Verifier3_2_5)(Docx("<w:p/>", Style("paragraph", "1", "heading 1", "<w:pPr><w:pBdr>" & Borders & "</w:pBdr></w:pPr>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_3_1_CommentsOnlyRestrictionNotEnforced()
        ' An empty latentStyles fills the second Docx argument, and the protection element with
        ' enforcement 0 fills the third.
        Dim protect = Function(edit As String) Docx("<w:p/>", "<w:latentStyles/>", "<w:documentProtection w:edit=""" & edit & """ w:enforcement=""0""/>")
        Assert.True(Verify(Of Verifier3_3_1)(protect("comments")))
        ' The readOnly edit mode fails where comments passes.
        Assert.False(Verify(Of Verifier3_3_1)(protect("readOnly")))
    End Sub

    <Fact>
    Public Sub Verifier3_3_2_ChangesResolvedAndTableValues()
        ' Gives cell text by zero-based (row, cell), since both indexes come from
        ' Enumerable.Range(0, …). Row 4 cell 3 is "2", row 5 cell 3 is "5", row 6 cell 1 is "16",
        ' and every other cell is empty.
        Dim value = Function(row As Integer, cell As Integer) If(row = 4 AndAlso cell = 3, "2", If(row = 5 AndAlso cell = 3, "5", If(row = 6 AndAlso cell = 1, "16", "")))
        ' Builds 7 rows by 4 cells by calling value for every index pair.
        Dim table = "<w:tbl>" & String.Concat(Enumerable.Range(0, 7).Select(Function(row) "<w:tr>" &
            String.Concat(Enumerable.Range(0, 4).Select(Function(cell) "<w:tc>" & P(value(row, cell)) & "</w:tc>")) & "</w:tr>")) & "</w:tbl>"
        ' The title's size sits in the paragraph-mark rPr; sz counts half-points, so 32 is 16 pt.
        Dim title = P("社会人向けビジネス研修のご案内", "<w:rPr><w:sz w:val=""32""/></w:rPr>")
        ' An empty table comes before the filled one, so the filled table is the second table in
        ' the body.
        Assert.True(Verify(Of Verifier3_3_2)(Docx(title & "<w:tbl/>" & table)))
        ' Adding a paragraph whose text is a tracked insertion makes the same document fail.
        Assert.False(Verify(Of Verifier3_3_2)(Docx(title & "<w:p><w:ins w:id=""1"" w:author=""a"">" & R("受講料") & "</w:ins></w:p><w:tbl/>" & table)))
    End Sub

    <Fact>
    Public Sub Verifier3_3_3_CommentOnThePicture()
        ' Places the given run inside comment range 0 and adds a comments part with fixed text;
        ' only what the range encloses varies.
        Dim commented = Function(run As String) Docx(P("当スクールの特徴") & "<w:p><w:commentRangeStart w:id=""0""/>" & run &
                                                      "<w:commentRangeEnd w:id=""0""/><w:r><w:commentReference w:id=""0""/></w:r></w:p>", more:=Comments("教室の写真"))
        Dim answer = commented("<w:r><w:drawing/></w:r>")
        Assert.True(Verify(Of Verifier3_3_3)(answer))
        ' A text run inside the range instead of a drawing fails.
        Assert.False(Verify(Of Verifier3_3_3)(commented(R("特徴")), answer))
        ' No comment range and no comments part yields false.
        Assert.False(VerifyWithoutError(Of Verifier3_3_3)(Docx(P("当スクールの特徴")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_3_4_AutoRecoverEvery20Minutes()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' 10 fails and 20 passes; both writes happen inside the SavedUserState block.
            WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(10)
            Assert.False(Verify(Of Verifier3_3_4)(work))
            WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(20)
            Assert.True(Verify(Of Verifier3_3_4)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier3_4_1_StyleFontsAndBuiltInStylesWithoutRsid()
        ' A Normal style with the given sz plus four fixed styles. sz is in half-points, so 22 is
        ' 11 pt and 21 is 10.5 pt.
        Dim styles = Function(size As Integer) Style("paragraph", "a", "Normal", "<w:rPr><w:sz w:val=""" & size & """/></w:rPr>") &
            Style("paragraph", "1", "heading 1", "<w:rPr><w:b/></w:rPr>") & Style("character", "10", "見出し 1 (文字)", "<w:rPr><w:b/></w:rPr>") &
            Style("character", "a0", "Default Paragraph Font", "") & Style("numbering", "a1", "No List", "")
        Dim answer = Docx("<w:p/>", styles(22))
        Assert.True(Verify(Of Verifier3_4_1)(answer))
        ' Only the Normal size differs, and 21 fails.
        Assert.False(Verify(Of Verifier3_4_1)(Docx("<w:p/>", styles(21)), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_4_2_ThemeSavedBesideTheDocument()
        Dim work = Docx("<w:p/>")
        ' This fails until a file with the theme name exists in the work document's folder; Touch
        ' creates it empty.
        Assert.False(Verify(Of Verifier3_4_2)(work))
        Touch(Path.Combine(Path.GetDirectoryName(work), "卒業論文.thmx"))
        Assert.True(Verify(Of Verifier3_4_2)(work))
    End Sub

    <Fact>
    Public Sub Verifier3_4_3_TableOfContentsAfterHeading()
        ' A heading, one contents entry whose paragraph-mark rFonts takes the given attributes,
        ' and an empty trailing paragraph.
        Dim toc = Function(fonts As String) Docx(P("内容") & Entry("はじめに", "<w:rFonts " & fonts & "/>") & "<w:p/>")
        Dim answer = toc("w:eastAsiaTheme=""minorEastAsia"" w:hAnsiTheme=""minorHAnsi""")
        Dim work = toc("w:eastAsiaTheme=""minorEastAsia""")
        ' The work document lacks hAnsiTheme compared with the answer. It passes in the default
        ' mode but fails under TestMode.Med.
        Assert.True(Verify(Of Verifier3_4_3)(work, answer))
        Assert.False(Verify(Of Verifier3_4_3)(work, answer, TestMode.Med))
        ' An added asciiTheme attribute fails even with the eastAsiaTheme in place.
        Assert.False(Verify(Of Verifier3_4_3)(toc("w:asciiTheme=""minorHAnsi"" w:eastAsiaTheme=""minorEastAsia"""), answer))
        Dim eastAsia = "<w:rFonts w:eastAsiaTheme=""minorEastAsia""/>"
        ' Without the trailing empty paragraph the entry still passes.
        Assert.True(VerifyWithoutError(Of Verifier3_4_3)(Docx(P("内容") & Entry("はじめに", eastAsia)), answer))
        ' The failing shapes from here on are: a hyperlink paragraph with no pPr, an entry with
        ' rPr removed, an entry with empty rPr, and an rPr with fonts but no tab stop.
        Assert.False(VerifyWithoutError(Of Verifier3_4_3)(Docx(P("内容") & "<w:p><w:hyperlink>" & R("はじめに") & "</w:hyperlink></w:p><w:p/>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_4_3)(Docx(P("内容") & Entry("はじめに").Replace("<w:rPr></w:rPr>", "") & "<w:p/>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_4_3)(Docx(P("内容") & Entry("はじめに") & "<w:p/>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_4_3)(Docx(P("内容") & "<w:p><w:pPr><w:rPr>" & eastAsia & "</w:rPr></w:pPr><w:hyperlink>" & R("はじめに") & "</w:hyperlink></w:p><w:p/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_4_4_TableCaptionAndTableList()
        ' The single entry starts a TOC field with \c "表" and an empty result before its hyperlink
        ' text.
        Dim toc = P("参考資料") & Entry("表 4：分析時のカテゴリーの一覧", field:=String.Format(Field, " TOC \h \z \c ""表"" ", ""))
        ' This paragraph ends the TOC field and then breaks the page.
        Dim closing = "<w:p><w:r><w:fldChar w:fldCharType=""end""/></w:r><w:r><w:br w:type=""page""/></w:r></w:p>"
        ' Three empty tables, then a caption with keepNext and a SEQ field showing 4, then a
        ' fourth table. The caption text matches the entry text.
        Dim caption = "<w:tbl/><w:tbl/><w:tbl/><w:p><w:pPr><w:keepNext/></w:pPr>" & R("表 ") &
            "<w:fldSimple w:instr="" SEQ 表 \* ARABIC "">" & R("4") & "</w:fldSimple>" & R("：分析時のカテゴリーの一覧") & "</w:p><w:tbl/>"
        Dim answer = Docx(toc & closing & caption)
        Assert.True(Verify(Of Verifier3_4_4)(answer))
        ' Without keepNext the caption fails.
        Assert.False(Verify(Of Verifier3_4_4)(Docx(toc & closing & caption.Replace("<w:keepNext/>", ""))))
        ' Removing the page break, or the field end on the next line, each fails.
        Assert.False(VerifyWithoutError(Of Verifier3_4_4)(Docx(toc & closing.Replace("<w:br w:type=""page""/>", "") & caption)))
        Assert.False(VerifyWithoutError(Of Verifier3_4_4)(Docx(toc & closing.Replace("<w:fldChar w:fldCharType=""end""/>", "") & caption)))
        ' Entry text that no longer matches the caption fails.
        Assert.False(VerifyWithoutError(Of Verifier3_4_4)(Docx(toc.Replace("分析時", "調査時") & closing & caption)))
        ' The caption placed before the table list fails.
        Assert.False(VerifyWithoutError(Of Verifier3_4_4)(Docx(caption & toc)))
        ' Arial added to the entry's paragraph-mark rPr, that rPr removed, or the tab stop removed
        ' each fails.
        Assert.False(VerifyWithoutError(Of Verifier3_4_4)(Docx(toc.Replace("<w:rPr></w:rPr>", "<w:rPr><w:rFonts w:ascii=""Arial""/></w:rPr>") & closing & caption), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_4_4)(Docx(toc.Replace("<w:rPr></w:rPr>", "") & closing & caption), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_4_4)(Docx(toc.Replace("<w:tabs><w:tab w:val=""right"" w:leader=""dot"" w:pos=""8494""/></w:tabs>", "") & closing & caption), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_4_5_EveryTermMarkedAsIndexEntry()
        ' The term followed by an XE field for the same term with a \y reading switch and an empty
        ' result.
        Dim marked = "<w:p>" & R("臨時教育審議会") & String.Format(Field, " XE ""臨時教育審議会"" \y ""りんじきょういくしんぎかい"" ", "") & "</w:p>"
        Assert.True(Verify(Of Verifier3_4_5)(Docx(marked & marked)))
        ' A second occurrence without its own XE field fails, so every occurrence needs one.
        Assert.False(Verify(Of Verifier3_4_5)(Docx(marked & P("臨時教育審議会の答申"))))
    End Sub

    <Fact>
    Public Sub Verifier3_4_6_MacroSecurityLevel()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' 3 fails and 2 passes.
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(3)
            Assert.False(Verify(Of Verifier3_4_6)(work))
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)
            Assert.True(Verify(Of Verifier3_4_6)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier3_5_1_TerraCottaProofedInItalian()
        ' The lang value is set only on the terra-cotta run; the preceding run has none.
        Dim word = Function(language As String) Docx("<w:p>" & R("made of ") & R("terra-cotta", "<w:lang w:val=""" & language & """/>") & "</w:p>")
        Assert.True(Verify(Of Verifier3_5_1)(word("it-IT")))
        Assert.False(Verify(Of Verifier3_5_1)(word("en-US")))
        ' No matching run, or a lang carrying only an eastAsia value, both give false.
        Assert.False(VerifyWithoutError(Of Verifier3_5_1)(Docx(P("made of clay"))))
        Assert.False(VerifyWithoutError(Of Verifier3_5_1)(Docx("<w:p>" & R("terra-cotta", "<w:lang w:eastAsia=""ja-JP""/>") & "</w:p>")))
    End Sub

    <Fact>
    Public Sub Verifier3_5_2_TableAltTextTitles()
        ' A table whose tblPr carries a tblCaption with the given text.
        Dim table = Function(caption As String) "<w:tbl><w:tblPr><w:tblCaption w:val=""" & caption & """/></w:tblPr></w:tbl>"
        ' In both cases the first table has no caption. Swapping the third captioned table for a
        ' bare one fails.
        Assert.True(Verify(Of Verifier3_5_2)(Docx("<w:tbl/>" & table("用土の種類") & table("肥料の種類"))))
        Assert.False(Verify(Of Verifier3_5_2)(Docx("<w:tbl/>" & table("用土の種類") & "<w:tbl/>")))
    End Sub

    <Fact>
    Public Sub Verifier3_5_3_BookTitlesBoldAndItalic()
        ' Both title runs get the same rPr, and the prefix run stays unformatted.
        Dim titles = Function(rPr As String) Docx("<w:p>" & R("参考：") & R("『ガーデニング", rPr) & R("入門』", rPr) & "</w:p>")
        Assert.True(Verify(Of Verifier3_5_3)(titles("<w:b/><w:i/>")))
        ' Bold without italic fails.
        Assert.False(Verify(Of Verifier3_5_3)(titles("<w:b/>")))
    End Sub

    <Fact>
    Public Sub Verifier3_5_4_HighlightStyleCreatedNotApplied()
        ' A paragraph style based on id "a", with the given content placed after basedOn.
        Dim highlight = Function(content As String) Style("paragraph", "H", "ハイライト", "<w:basedOn w:val=""a""/>" & content)
        Dim shading = "<w:pPr><w:shd w:val=""clear"" w:color=""auto"" w:fill=""FFFF00""/></w:pPr>"
        ' The answer style has both qFormat and fill shading.
        Dim styles = highlight("<w:qFormat/>" & shading)
        Dim answer = Docx("<w:p/>", styles)
        Assert.True(Verify(Of Verifier3_5_4)(answer))
        ' Applying the correct style to a paragraph fails, so the style must exist but stay
        ' unused.
        Assert.False(Verify(Of Verifier3_5_4)(Docx(P("土作り", "<w:pStyle w:val=""H""/>"), styles)))
        ' Dropping qFormat, or dropping the shading on the next line, each fails.
        Assert.False(VerifyWithoutError(Of Verifier3_5_4)(Docx("<w:p/>", highlight(shading)), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_5_4)(Docx("<w:p/>", highlight("<w:qFormat/>")), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_5_TableListAfterHeading()
        Dim answer = Docx(P("文書内の表と写真") & Entry("表 1 用土の種類") & "<w:p/>")
        Assert.True(Verify(Of Verifier3_5_5)(answer))
        ' A heading with no entry fails.
        Assert.False(Verify(Of Verifier3_5_5)(Docx(P("文書内の表と写真") & "<w:p/>"), answer))
        ' The entry without a trailing empty paragraph still passes.
        Assert.True(VerifyWithoutError(Of Verifier3_5_5)(Docx(P("文書内の表と写真") & Entry("表 1 用土の種類")), answer))
        ' An entry with rPr removed, or a hyperlink paragraph with an empty rPr but no tab stop,
        ' fails.
        Assert.False(VerifyWithoutError(Of Verifier3_5_5)(Docx(P("文書内の表と写真") & Entry("表 1 用土の種類").Replace("<w:rPr></w:rPr>", "") & "<w:p/>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_5_5)(Docx(P("文書内の表と写真") & "<w:p><w:pPr><w:rPr/></w:pPr><w:hyperlink>" & R("表 1 用土の種類") & "</w:hyperlink></w:p><w:p/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier3_5_6_FormattingRestrictedToAllowedStyles()
        ' A run of size 36 (18 pt) with formatting protection enforced. Latent styles list Normal
        ' and Title, and normal adds attributes to the Normal exception only.
        Dim protect = Function(normal As String) Docx("<w:p>" & R("手軽に始めるガーデニング", "<w:sz w:val=""36""/>") & "</w:p>",
            "<w:latentStyles><w:lsdException w:name=""Normal""" & normal & "/><w:lsdException w:name=""Title""/></w:latentStyles>",
            "<w:documentProtection w:formatting=""1"" w:enforcement=""1""/>")
        ' locked="0" on Normal passes; with no locked attribute the same document fails.
        Dim answer = protect(" w:locked=""0""")
        Assert.True(Verify(Of Verifier3_5_6)(answer))
        Assert.False(Verify(Of Verifier3_5_6)(protect(""), answer))
        ' Only Normal is listed, unlocked; the run properties and protection attributes are the
        ' varied parts.
        Dim other = Function(rPr As String, protection As String) Docx("<w:p>" & R("手軽に始めるガーデニング", rPr) & "</w:p>",
            "<w:latentStyles><w:lsdException w:name=""Normal"" w:locked=""0""/></w:latentStyles>", "<w:documentProtection " & protection & "/>")
        ' Protection without enforcement fails, and so does enforcement without formatting on the
        ' next line.
        Assert.False(VerifyWithoutError(Of Verifier3_5_6)(other("<w:sz w:val=""36""/>", "w:formatting=""1"""), answer))
        Assert.False(VerifyWithoutError(Of Verifier3_5_6)(other("<w:sz w:val=""36""/>", "w:enforcement=""1"""), answer))
        ' Both protection flags but no run size fails.
        Assert.False(VerifyWithoutError(Of Verifier3_5_6)(other("", "w:formatting=""1"" w:enforcement=""1"""), answer))
    End Sub
End Class
