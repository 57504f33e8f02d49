Imports System.IO
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Office2013.Word
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class Exam4VerifierTests
    Private Const Field As String = "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">{0}</w:instrText></w:r>" &
        "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>{1}</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>"

    ''' <summary>
    ''' rPr is written even when empty, so every run built here has an rPr element.
    ''' </summary>
    Private Shared Function R(text As String, Optional rPr As String = "") As String
        Return "<w:r><w:rPr>" & rPr & "</w:rPr><w:t xml:space=""preserve"">" & text & "</w:t></w:r>"
    End Function

    ''' <summary>
    ''' A single-run paragraph; this helper takes no paragraph properties.
    ''' </summary>
    Private Shared Function P(text As String, Optional rPr As String = "") As String
        Return "<w:p>" & R(text, rPr) & "</w:p>"
    End Function

    Private Shared Function F(code As String, result As String) As String
        Return String.Format(Field, code, result)
    End Function

    ''' <summary>
    ''' Name and content come first; type defaults to paragraph and id to "s", so repeated calls
    ''' without id share the id "s".
    ''' </summary>
    Private Shared Function Style(name As String, content As String, Optional type As String = "paragraph", Optional id As String = "s") As String
        Return String.Format("<w:style w:type=""{0}"" w:styleId=""{1}""><w:name w:val=""{2}""/>{3}</w:style>", type, id, name, content)
    End Function

    ''' <summary>
    ''' A MERGEFIELD showing result, followed by the fixed title text; both 4_2_2 and 4_2_3 reuse
    ''' it.
    ''' </summary>
    Private Shared Function Title(result As String) As String
        Return "<w:p>" & F(" MERGEFIELD 年度 ", result) & R("理事会開催のお知らせ") & "</w:p>"
    End Function

    <Fact>
    Public Sub Verifier4_1_1_NormalStyleAndMacro()
        ' Builds a Normal style with the given size, three empty character styles, and a heading
        ' character style with head1Size. When macro is not Nothing, it also adds a VBA project
        ' part whose data part names that macro in vbaSuppData.
        Dim doc = Function(size As String, macro As String, head1Size As String) Docx("<w:p/>",
            Style("Normal", "<w:qFormat/><w:pPr/><w:rPr><w:rFonts w:eastAsia=""ＭＳ 明朝""/>" & size & "</w:rPr>") &
            String.Concat({"見出し 2 (文字)", "ヘッダー (文字)", "フッター (文字)"}.Select(Function(n) Style(n, "", "character"))) &
            Style("見出し 1 (文字)", "<w:rPr>" & head1Size & "</w:rPr>", "character"),
            more:=Sub(m) If macro IsNot Nothing Then m.AddNewPart(Of VbaProjectPart)().AddNewPart(Of VbaDataPart)().VbaSuppData = New VbaSuppData(
                "<wne:vbaSuppData xmlns:wne=""http://schemas.microsoft.com/office/word/2006/wordml""><wne:mcds><wne:mcd wne:macroName=""" & macro & """/></wne:mcds></wne:vbaSuppData>"))
        ' sz counts half-points, so sz28 is 14 pt and sz32 is 16 pt.
        Dim sz28 = "<w:sz w:val=""28""/>", sz32 = "<w:sz w:val=""32""/>", macroName = "PROJECT.NEWMACROS.拡大太字"
        Dim answer = doc(sz28, macroName, sz32)
        Assert.True(Verify(Of Verifier4_1_1)(answer))
        ' Each failing case below changes one input: Normal size, macro name, no VBA part, no
        ' Normal size, or no heading size.
        Assert.False(Verify(Of Verifier4_1_1)(doc("<w:sz w:val=""21""/>", macroName, sz32), answer))
        Assert.False(Verify(Of Verifier4_1_1)(doc(sz28, "PROJECT.NEWMACROS.Macro1", sz32), answer))
        ' Passing Nothing skips the VBA part entirely.
        Assert.False(VerifyWithoutError(Of Verifier4_1_1)(doc(sz28, Nothing, sz32), answer))
        Assert.False(VerifyWithoutError(Of Verifier4_1_1)(doc("", macroName, sz32), answer))
        Assert.False(VerifyWithoutError(Of Verifier4_1_1)(doc(sz28, macroName, ""), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_1_2_LinkedTextBoxes()
        ' One inline shape inside AlternateContent: a wps choice holding the caller's shape child,
        ' and a VML roundrect fallback with the given id and textbox style.
        Dim box = Function(shape As String, id As String, style As String) "<w:p><w:r><mc:AlternateContent><mc:Choice Requires=""wps""><w:drawing><wp:inline><a:graphic>" &
            "<a:graphicData uri=""http://schemas.microsoft.com/office/word/2010/wordprocessingShape""><wps:wsp>" & shape & "</wps:wsp></a:graphicData></a:graphic></wp:inline></w:drawing>" &
            "</mc:Choice><mc:Fallback><w:pict><v:roundrect id=""" & id & """><v:textbox style=""" & style & """/></v:roundrect></w:pict></mc:Fallback></mc:AlternateContent></w:r></w:p>"
        ' Box r1 takes first with an empty style; box r2 takes source and nextBox as its fallback
        ' style.
        Dim doc = Function(first As String, source As String, nextBox As String) Docx(box(first, "r1", "") & box(source, "r2", nextBox))
        Dim linked = "<wps:linkedTxbx id=""1"" seq=""1""/>"
        ' A linkedTxbx and a txbx share id 1, and r2's fallback style names r1 as the next text
        ' box.
        Assert.True(Verify(Of Verifier4_1_2)(doc(linked, "<wps:txbx id=""1""/>", "mso-next-textbox:#r1")))
        ' With the fallback link style empty, the same wps markup fails.
        Assert.False(Verify(Of Verifier4_1_2)(doc(linked, "<wps:txbx id=""1""/>", "")))
        ' A txbx without id, or two unlinked boxes, must give false.
        Assert.False(VerifyWithoutError(Of Verifier4_1_2)(doc(linked, "<wps:txbx/>", "mso-next-textbox:#r1")))
        Assert.False(VerifyWithoutError(Of Verifier4_1_2)(doc("<wps:txbx/>", "<wps:txbx/>", "")))
    End Sub

    <Fact>
    Public Sub Verifier4_1_3_NoRestrictions()
        ' The latentStyles fragment stays fixed, and settings fills the third argument.
        Dim doc = Function(settings As String) Docx("<w:p/>", "<w:latentStyles><w:lsdException w:name=""Normal""/></w:latentStyles>", settings)
        Assert.True(Verify(Of Verifier4_1_3)(doc("")))
        ' styleLockTheme alone fails, as does read-only protection with it.
        Assert.False(Verify(Of Verifier4_1_3)(doc("<w:styleLockTheme/>")))
        Assert.False(Verify(Of Verifier4_1_3)(doc("<w:documentProtection w:edit=""readOnly"" w:enforcement=""1""/><w:styleLockTheme/>")))
    End Sub

    <Fact>
    Public Sub Verifier4_1_4_FirstOccurrenceMarkedAndIndex()
        ' The first paragraph holds the term plus mark. After it come body text, the index
        ' heading, an empty paragraph, one index line and then last.
        Dim doc = Function(mark As String, last As String) Docx("<w:p>" & R("シャーベット") & mark & "</w:p>" & P("シャーベットの作り方") & P("用語索引") & "<w:p/>" &
            P("シャーベット, 1") & last)
        ' An XE field with begin, instruction and end runs but no separate or result run.
        Dim xe = "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve""> XE ""シャーベット"" \y ""しゃーべっと"" </w:instrText></w:r>" &
            "<w:r><w:fldChar w:fldCharType=""end""/></w:r>"
        Dim answer = doc(xe, "<w:p/>")
        Assert.True(Verify(Of Verifier4_1_4)(answer))
        Assert.False(Verify(Of Verifier4_1_4)(doc("", "<w:p/>"), answer))
        ' Dropping the final empty paragraph still passes.
        Assert.True(Verify(Of Verifier4_1_4)(doc(xe, "")))
    End Sub

    <Fact>
    Public Sub Verifier4_1_5_MisspellingReplaced()
        Dim answer = Docx(P("アイスクリームの歴史"))
        Assert.True(Verify(Of Verifier4_1_5)(answer))
        ' A misspelled word, or the word removed, fails.
        Assert.False(Verify(Of Verifier4_1_5)(Docx(P("アイスクリムの歴史")), answer))
        Assert.False(Verify(Of Verifier4_1_5)(Docx(P("の歴史")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_1_CharacterStyles()
        ' The character style id applied by rStyle to both runs.
        Dim styled = "<w:rStyle w:val=""a5""/>"
        Dim answer = Docx(P("4月10日", styled) & P("電話番号00-1234-xxxx", styled))
        Assert.True(Verify(Of Verifier4_2_1)(answer))
        ' Leaving the second paragraph unstyled fails.
        Assert.False(Verify(Of Verifier4_2_1)(Docx(P("4月10日", styled) & P("電話番号00-1234-xxxx")), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_2_MergeFieldInTitle()
        ' The placeholder result passes in the default mode, and a merged result is checked under
        ' TestMode.Test.
        Assert.True(Verify(Of Verifier4_2_2)(Docx(Title("«年度»"))))
        Assert.True(Verify(Of Verifier4_2_2)(Docx(Title("第3期")), mode:=TestMode.Test))
        ' A title with no merge field fails.
        Assert.False(Verify(Of Verifier4_2_2)(Docx(P("理事会開催のお知らせ"))))
    End Sub

    <Fact>
    Public Sub Verifier4_2_3_MergedPreview()
        ' Four merge fields in the address lines, then the title field; v supplies their shown
        ' results, v(0) to v(4), in that order.
        Dim doc = Function(v As String()) Docx("<w:p>" & F(" MERGEFIELD 棟番号 ", v(0)) & F(" MERGEFIELD 部屋番号 ", v(1)) & R("号室") & "</w:p><w:p>" &
            F(" MERGEFIELD 姓 ", v(2)) & F(" MERGEFIELD 名 ", v(3)) & R("　様") & "</w:p>" & Title(v(4)))
        Assert.True(Verify(Of Verifier4_2_3)(doc({"ウエスト棟", "904", "山田", "太郎", "第3期"})))
        ' The same fields showing «» placeholders fail.
        Assert.False(Verify(Of Verifier4_2_3)(doc({"«棟番号»", "«部屋番号»", "«姓»", "«名»", "«年度»"})))
    End Sub

    <Fact>
    Public Sub Verifier4_2_4_ThemeColorsAndPageBorders()
        ' Page borders on all four sides in one color, plus a theme whose accent1 uses accent
        ' while the other listed scheme colors share one fixed value.
        Dim doc = Function(accent As String, border As String) Docx("<w:p/><w:sectPr><w:pgBorders>" &
            String.Concat({"top", "left", "bottom", "right"}.Select(Function(s) "<w:" & s & " w:val=""single"" w:color=""" & border & """/>")) & "</w:pgBorders></w:sectPr>",
            more:=Sub(m) m.AddNewPart(Of ThemePart)().Theme = New DocumentFormat.OpenXml.Drawing.Theme(
                "<a:theme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><a:themeElements><a:clrScheme name=""c"">" &
                "<a:dk1><a:sysClr val=""windowText""/></a:dk1><a:lt1><a:sysClr val=""window""/></a:lt1>" &
                String.Concat({"dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink"}.Select(
                    Function(n) "<a:" & n & "><a:srgbClr val=""" & If(n = "accent1", accent, "44546A") & """/></a:" & n & ">")) &
                "</a:clrScheme></a:themeElements></a:theme>"))
        Dim answer = doc("5B9BD5", "70AD47")
        Assert.True(Verify(Of Verifier4_2_4)(answer))
        ' Another accent1 value fails, as does border color auto.
        Assert.False(Verify(Of Verifier4_2_4)(doc("4472C4", "70AD47"), answer))
        Assert.False(Verify(Of Verifier4_2_4)(doc("5B9BD5", "auto"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_2_5_ReplyToComment()
        ' Each comment holds an annotationRef run and one text run.
        Dim comment = Function(id As Integer, text As String) String.Format("<w:comment w:id=""{0}"" w:author=""a""><w:p><w:r><w:annotationRef/></w:r>{1}</w:p></w:comment>", id, R(text))
        ' The comments part holds comments 0 and 1. The commentsEx part's second entry names
        ' paraId 1 as its paraIdParent, which marks it as a reply.
        Dim doc = Function(reply As String) Docx("<w:p/>", more:=
            Sub(m)
                m.AddNewPart(Of WordprocessingCommentsPart)().Comments = New W.Comments(Wrap("comments", comment(0, "日程は？") & comment(1, reply)))
                m.AddNewPart(Of WordprocessingCommentsExPart)().CommentsEx = New CommentsEx(
                    "<w15:commentsEx xmlns:w15=""http://schemas.microsoft.com/office/word/2012/wordml""><w15:commentEx w15:paraId=""1"" w15:done=""0""/>" &
                    "<w15:commentEx w15:paraId=""2"" w15:paraIdParent=""1"" w15:done=""0""/></w15:commentsEx>")
            End Sub)
        ' Only the reply text differs between the passing and failing cases.
        Assert.True(Verify(Of Verifier4_2_5)(doc("変更なしになりました")))
        Assert.False(Verify(Of Verifier4_2_5)(doc("変更します")))
    End Sub

    <Fact>
    Public Sub Verifier4_3_1_DateFieldFormat()
        ' A label followed by a DATE field whose shown result is fixed, so only the code differs.
        Dim doc = Function(code As String) Docx("<w:p>" & R("アンケート回答日：") & F(code, "04/1/2017") & "</w:p>")
        Assert.True(Verify(Of Verifier4_3_1)(doc(" DATE  \@ ""MM/d/yyyy""  \* MERGEFORMAT ")))
        ' The yyyy/MM/dd picture fails.
        Assert.False(Verify(Of Verifier4_3_1)(doc(" DATE  \@ ""yyyy/MM/dd""  \* MERGEFORMAT ")))
    End Sub

    <Fact>
    Public Sub Verifier4_3_2_DeveloperTab()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' 0 fails and 1 passes inside the SavedUserState block.
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(0)
            Assert.False(Verify(Of Verifier4_3_2)(work))
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
            Assert.True(Verify(Of Verifier4_3_2)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier4_3_3_CheckBoxContentControls()
        Dim texts = {"当社Webサイト", "雑誌、新聞等の広告", "友人・知人などの紹介", "その他（ここをクリックまたはタップしてテキストを入力してください。）"}
        ' An unchecked checkbox content control whose shown content is a box symbol.
        Dim box = "<w:sdt><w:sdtPr><w14:checkbox><w14:checked w14:val=""0""/></w14:checkbox></w:sdtPr><w:sdtContent>" & R("☐") & "</w:sdtContent></w:sdt>"
        Assert.True(Verify(Of Verifier4_3_3)(Docx(String.Concat(texts.Select(Function(t) "<w:p>" & box & R(t) & "</w:p>")))))
        ' The same symbol typed as plain text fails.
        Assert.False(Verify(Of Verifier4_3_3)(Docx(String.Concat(texts.Select(Function(t) P("☐" & t))))))
    End Sub

    <Fact>
    Public Sub Verifier4_3_4_MultiLineTextControlWithStyle()
        ' A block-level sdt with the given multiLine flag, holding a paragraph whose run has
        ' rStyle a5.
        Dim doc = Function(multiLine As String) Docx("<w:sdt><w:sdtPr><w:text w:multiLine=""" & multiLine & """/></w:sdtPr><w:sdtContent>" &
            P("ご意見", "<w:rStyle w:val=""a5""/>") & "</w:sdtContent></w:sdt>")
        Dim answer = doc("1")
        Assert.True(Verify(Of Verifier4_3_4)(answer))
        ' multiLine 0 fails.
        Assert.False(Verify(Of Verifier4_3_4)(doc("0"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_3_5_FillingInFormsNotEnforced()
        ' The protection edit mode is the only input, with enforcement 0 in every case.
        Dim doc = Function(edit As String) Docx("<w:p/>", "<w:latentStyles/>", "<w:documentProtection w:edit=""" & edit & """ w:enforcement=""0""/>")
        Dim answer = doc("forms")
        Assert.True(Verify(Of Verifier4_3_5)(answer))
        Assert.False(Verify(Of Verifier4_3_5)(doc("readOnly"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_4_1_HeadingsColoredAndBold()
        ' All three paragraphs get the same rPr.
        Dim doc = Function(rPr As String) Docx(String.Concat({"日本茶についてあれこれ", "お茶を栽培するには、年間を通して作業が必要です。", "画像の一覧"}.Select(Function(t) P(t, rPr))))
        Assert.True(Verify(Of Verifier4_4_1)(doc("<w:b/><w:color w:val=""83992A""/>")))
        ' Color without bold fails.
        Assert.False(Verify(Of Verifier4_4_1)(doc("<w:color w:val=""83992A""/>")))
    End Sub

    <Fact>
    Public Sub Verifier4_4_2_ThemeDefaultFontSavedToNormal()
        ' docDefaults rFonts with the given eastAsiaTheme and an optional size, plus two heading
        ' styles of 16 and 14 pt.
        Dim doc = Function(eastAsiaTheme As String, size As String) Docx("<w:p/>", "<w:docDefaults><w:rPrDefault><w:rPr><w:rFonts w:asciiTheme=""minorHAnsi"" w:eastAsiaTheme=""" &
            eastAsiaTheme & """ w:hAnsiTheme=""minorHAnsi"" w:cstheme=""minorBidi""/>" & size & "<w:szCs w:val=""22""/></w:rPr></w:rPrDefault></w:docDefaults>" &
            Style("heading 1", "<w:rPr><w:sz w:val=""32""/></w:rPr>", id:="1") & Style("heading 2", "<w:rPr><w:sz w:val=""28""/></w:rPr>", id:="2"))
        Using New SavedUserState()
            Dim answer = doc("minorEastAsia", "")
            Dim normal = Profile("Templates", "Normal.dotm")
            ' The template is deleted first so the first check runs with no template file.
            If File.Exists(normal) Then File.Delete(normal)
            Assert.False(Verify(Of Verifier4_4_2)(answer))
            ' The template path is touched, then overwritten with a docx whose defaults add size
            ' 21.
            Touch(normal)
            File.Copy(doc("minorEastAsia", "<w:sz w:val=""21""/>"), normal, True)
            ' The minorEastAsia document passes; majorEastAsia fails.
            Assert.True(Verify(Of Verifier4_4_2)(answer))
            Assert.False(Verify(Of Verifier4_4_2)(doc("majorEastAsia", ""), answer))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier4_4_3_TrackedInsertionThenTrackingOff()
        ' The middle paragraph holds line, and settings is passed by name.
        Dim doc = Function(line As String, settings As String) Docx(P("お茶の種類") & "<w:p>" & line & "</w:p>" & P("お茶の栽培方法"), settings:=settings)
        Dim inserted = "<w:ins w:id=""1"" w:author=""a"">" & R("番茶") & "</w:ins>"
        ' A tracked insertion passes. Plain text fails, and so does a trackRevisions setting left
        ' on.
        Assert.True(Verify(Of Verifier4_4_3)(doc(inserted, "")))
        Assert.False(Verify(Of Verifier4_4_3)(doc(R("番茶"), "")))
        Assert.False(Verify(Of Verifier4_4_3)(doc(inserted, "<w:trackRevisions/>")))
    End Sub

    <Fact>
    Public Sub Verifier4_4_4_IndentStyleCreatedNotApplied()
        ' Style a5 is based on "a", with qFormat and a left indent.
        Dim doc = Function(body As String) Docx(body, Style("字下げ", "<w:basedOn w:val=""a""/><w:qFormat/><w:pPr><w:ind w:leftChars=""200"" w:left=""420""/></w:pPr>", id:="a5"))
        Assert.True(Verify(Of Verifier4_4_4)(doc("<w:p/>")))
        ' Applying a5 to a paragraph fails.
        Assert.False(Verify(Of Verifier4_4_4)(doc("<w:p><w:pPr><w:pStyle w:val=""a5""/></w:pPr></w:p>")))
    End Sub

    <Fact>
    Public Sub Verifier4_4_5_TableOfFigures()
        ' A heading, then one hyperlinked entry per caption with its text, a tab and "1"; each pPr
        ' has the given tabs and an empty rPr. last is appended.
        Dim doc = Function(figures As String(), tabs As String, last As String) Docx(P("画像の一覧") & String.Concat(figures.Select(
            Function(f) "<w:p><w:pPr>" & tabs & "<w:rPr/></w:pPr><w:hyperlink w:anchor=""_Toc1"">" & R(f & vbTab & "1") & "</w:hyperlink></w:p>")) & last)
        Dim captions = {"図 1：お茶の木", "図 2：お茶農家の年間の作業", "図 3：生成後のお茶の木", "図 4：お茶の入れ方"}
        Dim answer = doc(captions, "", "<w:p/>")
        ' This passes with or without the trailing paragraph, and in TestMode.Home.
        Assert.True(Verify(Of Verifier4_4_5)(answer))
        Assert.True(Verify(Of Verifier4_4_5)(doc(captions, "", "")))
        Assert.True(Verify(Of Verifier4_4_5)(answer, mode:=TestMode.Home))
        ' Swapping the first two captions fails in both modes, so entry order counts.
        Dim swapped = doc({"図 2：お茶農家の年間の作業", "図 1：お茶の木", "図 3：生成後のお茶の木", "図 4：お茶の入れ方"}, "", "<w:p/>")
        Assert.False(Verify(Of Verifier4_4_5)(swapped, answer))
        Assert.False(Verify(Of Verifier4_4_5)(swapped, answer, TestMode.Home))
        ' Adding a tab stop to the entries fails.
        Assert.False(VerifyWithoutError(Of Verifier4_4_5)(doc(captions, "<w:tabs><w:tab w:val=""right"" w:leader=""dot"" w:pos=""8494""/></w:tabs>", "<w:p/>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier4_4_6_TitleFieldInHeader()
        ' The body's sectPr references header part rH, whose single paragraph holds header.
        Dim doc = Function(header As String) Docx("<w:p/><w:sectPr><w:headerReference w:type=""default"" r:id=""rH""/></w:sectPr>",
            more:=Sub(m) m.AddNewPart(Of HeaderPart)("rH").Header = New W.Header(Wrap("hdr", "<w:p>" & header & "</w:p>")))
        ' A TITLE field passes both as a complex field and as fldSimple.
        Assert.True(Verify(Of Verifier4_4_6)(doc(F(" TITLE   \* MERGEFORMAT ", "日本茶について"))))
        Assert.True(Verify(Of Verifier4_4_6)(doc("<w:fldSimple w:instr="" TITLE   \* MERGEFORMAT "">" & R("日本茶について") & "</w:fldSimple>")))
        ' Plain header text, or no header reference at all, gives false.
        Assert.False(VerifyWithoutError(Of Verifier4_4_6)(doc(R("日本茶について"))))
        Assert.False(VerifyWithoutError(Of Verifier4_4_6)(Docx("<w:p/><w:sectPr/>")))
    End Sub

    <Fact>
    Public Sub Verifier4_5_1_AllChangesAccepted()
        Dim doc = Function(last As String) Docx(P("さて、本日開催の当社第５０期定時株主総会において、下記のとおり報告ならびに決議されましたのでご通知申し上げます。") &
            "<w:p>" & R("本件は、上記の各内容を") & last & "</w:p>")
        Assert.True(Verify(Of Verifier4_5_1)(doc(R("報告いたしました。"))))
        ' The same text left as a tracked insertion fails.
        Assert.False(Verify(Of Verifier4_5_1)(doc("<w:ins w:id=""1"" w:author=""a"">" & R("報告いたしました。") & "</w:ins>")))
    End Sub

    <Fact>
    Public Sub Verifier4_5_2_PageBreakBeforeTitle()
        ' The title paragraph takes pPr and has a lastRenderedPageBreak before its text.
        Dim doc = Function(pPr As String) Docx("<w:p><w:pPr>" & pPr & "</w:pPr><w:r><w:lastRenderedPageBreak/><w:t>配当金のお支払いについてのお知らせ</w:t></w:r></w:p>")
        Assert.True(Verify(Of Verifier4_5_2)(doc("<w:pageBreakBefore/>")))
        ' Adding keepNext beside pageBreakBefore fails.
        Assert.False(Verify(Of Verifier4_5_2)(doc("<w:keepNext/><w:pageBreakBefore/>")))
    End Sub

    <Fact>
    Public Sub Verifier4_5_3_TemplateSavedInQuickStyles()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            Dim template = Profile("QuickStyles", "株主総会.dotx")
            ' The template is deleted first so the first check sees no file; Touch then creates it
            ' empty.
            If File.Exists(template) Then File.Delete(template)
            Assert.False(Verify(Of Verifier4_5_3)(work))
            Touch(template)
            Assert.True(Verify(Of Verifier4_5_3)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier4_5_4_TitleStyleBold()
        ' A Title style whose rPr has the given element followed by size 40 (20 pt).
        Dim doc = Function(rPr As String) Docx("<w:p/>", Style("Title", "<w:rPr>" & rPr & "<w:sz w:val=""40""/></w:rPr>"))
        Assert.True(Verify(Of Verifier4_5_4)(doc("<w:b/>")))
        ' Italic instead of bold fails.
        Assert.False(Verify(Of Verifier4_5_4)(doc("<w:i/>")))
    End Sub
End Class
