Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core
Imports A = DocumentFormat.OpenXml.Drawing
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Runs xUnit facts against the Verifier5_x_y classes (plus Verifier4_5_5), each building small
''' Word packages from WordprocessingML fragments through Docx and asserting the result of Verify or
''' VerifyWithoutError. The string templates Field, FieldEnd and Marked and the helpers P, Comment
''' and Entries compose body markup that is shared across tests. Most tests build a document that
''' meets the task and expect True, then change a single property and expect False. Many calls also
''' pass an answer document as a second argument. Tests that write a profile file or a Word registry
''' value do so inside a SavedUserState Using block.
''' </summary>
Public Class Exam5VerifierTests
    ''' <summary>
    ''' Settings fragment passed as settings:= to switch on revision tracking in the generated
    ''' package; the 5_2 tests and some 5_3 cases depend on it.
    ''' </summary>
    Private Const Track As String = "<w:trackRevisions/>"
    ''' <summary>
    ''' Opens a complex field: begin marker, instruction text {0}, separate marker, then displayed
    ''' result {1}. It leaves the field open, so callers append FieldEnd in the same paragraph
    ''' (single-paragraph fields) or in a later paragraph (the spanning fields built by Entries).
    ''' </summary>
    Private Const Field As String = "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">{0}</w:instrText></w:r>" &
        "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>{1}</w:t></w:r>"
    Private Const FieldEnd As String = "<w:r><w:fldChar w:fldCharType=""end""/></w:r>"
    Private Const Marked As String = "<w:commentRangeStart w:id=""0""/><w:r><w:t xml:space=""preserve"">{0}</w:t></w:r><w:commentRangeEnd w:id=""0""/>{1}" &
        "<w:r><w:commentReference w:id=""0""/></w:r>"

    ''' <summary>A paragraph of one run.</summary>
    Private Shared Function P(text As String, Optional pPr As String = "", Optional rPr As String = "") As String
        ' Always emits pPr and rPr, even when they are empty, so callers can pass just a style or
        ' just run formatting. xml:space preserve keeps spaces in the text, such as the trailing
        ' space in the marked date.
        Return String.Format("<w:p><w:pPr>{0}</w:pPr><w:r><w:rPr>{1}</w:rPr><w:t xml:space=""preserve"">{2}</w:t></w:r></w:p>", pPr, rPr, text)
    End Function

    ''' <summary>
    ''' Returns a callback for Docx's more: parameter that adds a comments part holding one comment,
    ''' id 0, author "a", whose paragraph holds the given text; the default text is 確認.
    ''' </summary>
    Private Shared Function Comment(Optional text As String = "確認") As Action(Of MainDocumentPart)
        Return Sub(m) m.AddNewPart(Of WordprocessingCommentsPart)().Comments =
            New W.Comments(Wrap("comments", "<w:comment w:id=""0"" w:author=""a""><w:p><w:r><w:t>" & text & "</w:t></w:r></w:p></w:comment>"))
    End Function

    ''' <summary>A heading, the paragraph that opens the field, two entries with a tab of that leader (none without one) and that mark, and the field's end.</summary>
    Private Shared Function Entries(heading As String, code As String, leader As String, Optional mark As String = "<w:rPr><w:b/></w:rPr>") As String
        ' With an empty leader the tabs element is left out entirely, which gives the no-tab-stop
        ' case. mark is written after tabs inside pPr, which follows the schema order, and the
        ' second run holds a tab followed by the page number 2.
        Dim entry = "<w:p><w:pPr>" & If(leader = "", "", "<w:tabs><w:tab w:val=""right"" w:leader=""" & leader & """ w:pos=""4000""/></w:tabs>") & mark & "</w:pPr>" &
            "<w:r><w:t>{0}</w:t></w:r><w:r><w:tab/><w:t>2</w:t></w:r></w:p>"
        ' The field begins in its own paragraph with placeholder result あ and ends in a paragraph
        ' that holds only FieldEnd, so both entry paragraphs sit inside the field's result.
        Return Docx(P(heading) & "<w:p>" & String.Format(Field, code, "あ") & "</w:p>" & String.Format(entry, "株価") & String.Format(entry, "出来高") &
            "<w:p>" & FieldEnd & "</w:p>")
    End Function

    <Fact>
    Public Sub Verifier4_5_5_CommentOnTheDate()
        ' The date text wrapped in a comment range with nothing placed between the range end and
        ' the reference.
        Dim dated = String.Format(Marked, "平成ｘｘ年５月３０日", "")
        ' Code line as a plain paragraph, then the commented date, with the matching comment part
        ' added; this is the passing shape.
        Assert.True(Verify(Of Verifier4_5_5)(Docx(P("証券コード：ｘｘｘｘ") & "<w:p>" & dated & "</w:p>", more:=Comment())))
        ' Identical body with no comments part, so the reference points at nothing; the check must
        ' fail without throwing.
        Assert.False(VerifyWithoutError(Of Verifier4_5_5)(Docx(P("証券コード：ｘｘｘｘ") & "<w:p>" & dated & "</w:p>")))
        ' The comment range moves onto the code line and the date becomes plain text, so the
        ' comment sits on the wrong paragraph.
        Dim onCode = Docx("<w:p>" & String.Format(Marked, "証券コード：ｘｘｘｘ", "") & "</w:p>" & P("平成ｘｘ年５月３０日"), more:=Comment())
        Assert.False(Verify(Of Verifier4_5_5)(onCode))
    End Sub

    <Fact>
    Public Sub Verifier5_1_1_HeadingPastedWithItsFormatting()
        ' Four paragraphs, the last two styled with pStyle 2; only the run properties of the last
        ' heading change between cases.
        Dim doc = Function(rPr As String) Docx(P("食物摂取の目安となる「○○kcal」（キロカロリー）という単位は、たんぱく質、脂質、糖質の3大栄要素のエネルギー総量を指します。") &
            P("一日に必要なカロリー量は、年齢、性別、生活パターンによって異なりますが、ここでは割り出し方の一例を紹介します。") &
            P("生活パターンから体重1kgあたりに必要なカロリー値を確認する", "<w:pStyle w:val=""2""/>") &
            P("一日に必要なカロリー量を計算する", "<w:pStyle w:val=""2""/>", rPr))
        Assert.True(Verify(Of Verifier5_1_1)(doc("<w:b/><w:sz w:val=""24""/>")))
        ' The only difference from the passing case is the missing w:b, so bold on the second
        ' heading decides the outcome.
        Assert.False(Verify(Of Verifier5_1_1)(doc("<w:sz w:val=""24""/>")))
    End Sub

    <Fact>
    Public Sub Verifier5_1_2_LinkedObjectUnderTheHeading()
        ' Heading paragraph followed by a run holding a VML shape and an OLEObject of Type Link;
        ' ole supplies the OLEObject's child elements.
        Dim doc = Function(heading As String, ole As String) Docx(P(heading) & "<w:p><w:r><w:object><v:shape><v:formulas><v:f eqn=""sum @0 1 0""/></v:formulas></v:shape>" &
            "<o:OLEObject Type=""Link"">" & ole & "</o:OLEObject></w:object></w:r></w:p>")
        Const Link As String = "<o:LinkType>EnhancedMetaFile</o:LinkType>"
        Const Locked As String = "<o:LockedField>false</o:LockedField>"
        Const Codes As String = "<o:FieldCodes>\f 0</o:FieldCodes>"
        Dim answer = doc("●カロリー値", Link & Locked & Codes)
        Assert.True(Verify(Of Verifier5_1_2)(answer))
        ' In TestMode.Test a heading with an extra space after ● still passes.
        Assert.True(Verify(Of Verifier5_1_2)(doc("● カロリー値", Link & Locked & Codes), mode:=TestMode.Test))
        ' Leaving out LinkType alone makes the check fail.
        Assert.False(Verify(Of Verifier5_1_2)(doc("●カロリー値", Locked & Codes)))
        Assert.False(Verify(Of Verifier5_1_2)(doc("●カロリー値", "<o:LinkType>Picture</o:LinkType>" & Locked & Codes), answer))
        Assert.False(Verify(Of Verifier5_1_2)(doc("●カロリー値", Link & "<o:LockedField>true</o:LockedField>" & Codes), answer))
        Assert.False(Verify(Of Verifier5_1_2)(doc("●カロリー値", Link & Locked & "<o:FieldCodes>\a \f 0</o:FieldCodes>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_1_3_DefaultFontAndNormalTemplate()
        ' Builds a styles fragment whose docDefaults run properties are rPr; it is used both for
        ' the work file and for the Normal template copies.
        Dim defaults = Function(rPr As String) "<w:docDefaults><w:rPrDefault><w:rPr>" & rPr & "</w:rPr></w:rPrDefault></w:docDefaults>"
        Const Colored As String = "<w:rFonts w:asciiTheme=""minorHAnsi""/><w:color w:val=""1F4E79"" w:themeColor=""accent1"" w:themeShade=""80""/><w:sz w:val=""24""/>"
        ' The work document keeps the Colored defaults and two heading styles sized 28 in every
        ' case, so only the Normal.dotm contents copied below change the outcome.
        Dim work = Docx("<w:p/>", defaults(Colored) & String.Concat({"1", "2"}.Select(Function(n) "<w:style w:type=""paragraph"" w:styleId=""" & n &
            """><w:name w:val=""heading " & n & """/><w:rPr><w:sz w:val=""28""/></w:rPr></w:style>")))
        Using New SavedUserState()
            ' Touch is called on the profile path before each copy overwrites it with a generated
            ' package.
            Dim normal = Profile("Templates", "Normal.dotm")
            Touch(normal)
            ' A template that carries the theme font and colour along with size 24 fails.
            File.Copy(Docx("<w:p/>", defaults(Colored)), normal, True)
            Assert.False(Verify(Of Verifier5_1_3)(work))
            File.Copy(Docx("<w:p/>", defaults("<w:sz w:val=""24""/>")), normal, True)
            Assert.True(Verify(Of Verifier5_1_3)(work))
            File.Copy(Docx("<w:p/>", defaults("<w:sz w:val=""21""/>")), normal, True)
            Assert.False(Verify(Of Verifier5_1_3)(work))
            File.Copy(Docx("<w:p/>", defaults("<w:sz w:val=""24""/><w:szCs w:val=""22""/>")), normal, True)
            Assert.False(Verify(Of Verifier5_1_3)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier5_1_4_CharacterStyleOnThePhrase()
        ' The phrase run gets rStyle, and the document defines character style a1 (重要フレーズ, bold,
        ' based on a0) with an optional qFormat.
        Dim doc = Function(rStyle As String, qFormat As String) Docx("<w:p><w:r><w:t>体の</w:t></w:r><w:r><w:rPr>" & rStyle & "</w:rPr><w:t>3つの大きな働き</w:t></w:r></w:p>",
            "<w:style w:type=""character"" w:customStyle=""1"" w:styleId=""a1""><w:name w:val=""重要フレーズ""/><w:basedOn w:val=""a0""/>" &
            "<w:uiPriority w:val=""1""/>" & qFormat & "<w:rPr><w:b/></w:rPr></w:style>")
        Assert.True(Verify(Of Verifier5_1_4)(doc("<w:rStyle w:val=""a1""/>", "<w:qFormat/>")))
        ' The style exists but the phrase is not linked to it.
        Assert.False(VerifyWithoutError(Of Verifier5_1_4)(doc("", "<w:qFormat/>")))
        ' The phrase uses a1 but the style lacks qFormat; both cases must fail without throwing.
        Assert.False(VerifyWithoutError(Of Verifier5_1_4)(doc("<w:rStyle w:val=""a1""/>", "")))
    End Sub

    <Fact>
    Public Sub Verifier5_1_5_SymbolsAndSpacesReplaced()
        ' Three body lines that use full-width symbols, followed by the heading that the two cases
        ' vary.
        Dim lines = {"●標準体重の計算＝＞身長（m）×身長（m）×22＝標準体重", "●必要なカロリー数の計算＝＞標準体重×カロリー値＝一日に必要なカロリー",
            "63.58×25～30＝1590～1907Kcalが必要ということになります。"}
        Assert.True(Verify(Of Verifier5_1_5)(Docx(String.Concat(lines.Select(Function(l) P(l))) & P("●カロリー値"))))
        Assert.False(Verify(Of Verifier5_1_5)(Docx(String.Concat(lines.Select(Function(l) P(l))) & P("● カロリー値"))))
    End Sub

    <Fact>
    Public Sub Verifier5_2_1_TrackedFormattingAsTheAnswers()
        ' The paragraph's jc carries a pPrChange recording the earlier alignment, and the run
        ' (bold, size 28) carries an rPrChange recording its earlier size 21, so the formatting
        ' shows as tracked changes.
        Dim doc = Function(jc As String, before As String) Docx("<w:p><w:pPr><w:jc w:val=""" & jc & """/><w:pPrChange w:id=""1"" w:author=""a""><w:pPr>" &
            "<w:jc w:val=""" & before & """/></w:pPr></w:pPrChange></w:pPr><w:r><w:rPr><w:b/><w:sz w:val=""28""/><w:rPrChange w:id=""2"" w:author=""a"">" &
            "<w:rPr><w:sz w:val=""21""/></w:rPr></w:rPrChange></w:rPr><w:t>※タオル、持ち帰り容器はご用意ください。</w:t></w:r></w:p>", settings:=Track)
        Dim answer = doc("center", "left")
        Assert.True(Verify(Of Verifier5_2_1)(answer))
        Assert.False(Verify(Of Verifier5_2_1)(doc("right", "left"), answer))
        Assert.False(Verify(Of Verifier5_2_1)(doc("center", "both"), answer))
        ' Same final formatting applied with no paragraph change record; rPr can add a run change
        ' record.
        Dim untracked = Function(rPr As String) Docx(P("※タオル、持ち帰り容器はご用意ください。", "<w:jc w:val=""center""/>", "<w:b/><w:sz w:val=""28""/>" & rPr), settings:=Track)
        Assert.False(VerifyWithoutError(Of Verifier5_2_1)(untracked(""), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_2_1)(untracked("<w:rPrChange w:id=""2"" w:author=""a""><w:rPr><w:sz w:val=""21""/></w:rPr></w:rPrChange>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_2_ThemeFontsAsTheAnswersWhileTracking()
        ' Adds a theme part whose font scheme is named イベント with fixed major fonts; only the minor
        ' Latin typeface varies.
        Dim doc = Function(minor As String) Docx("<w:p/>", settings:=Track, more:=Sub(m) m.AddNewPart(Of ThemePart)().Theme = New A.Theme(
            "<a:theme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" name=""t""><a:themeElements><a:fontScheme name=""イベント"">" &
            "<a:majorFont><a:latin typeface=""Arial""/><a:ea typeface=""游ゴシック""/><a:cs typeface=""""/></a:majorFont><a:minorFont><a:latin typeface=""" & minor &
            """/><a:ea typeface=""游明朝""/><a:cs typeface=""""/></a:minorFont></a:fontScheme></a:themeElements></a:theme>"))
        Dim answer = doc("Century")
        Assert.True(Verify(Of Verifier5_2_2)(answer))
        Assert.False(Verify(Of Verifier5_2_2)(doc("Arial"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_2_3_ThemeFileSavedBesideTheDocument()
        Dim work = Docx("<w:p/>", settings:=Track)
        ' No theme file next to the document fails; after Touch on イベント.thmx in the same folder
        ' the check passes.
        Assert.False(Verify(Of Verifier5_2_3)(work))
        Touch(Path.Combine(Path.GetDirectoryName(work), "イベント.thmx"))
        Assert.True(Verify(Of Verifier5_2_3)(work))
    End Sub

    <Fact>
    Public Sub Verifier5_2_4_ProtectionRemovedWhileTracking()
        ' The settings hold the protection fragment, styleLockQFSet and Track, and the styles hold
        ' a latent-style exception for Normal.
        Dim doc = Function(protection As String) Docx("<w:p/>", "<w:latentStyles><w:lsdException w:name=""Normal""/></w:latentStyles>",
            protection & "<w:styleLockQFSet/>" & Track)
        Assert.True(Verify(Of Verifier5_2_4)(doc("")))
        ' Enforced read-only protection fails while the other settings stay the same.
        Assert.False(Verify(Of Verifier5_2_4)(doc("<w:documentProtection w:edit=""readOnly"" w:enforcement=""1""/>")))
    End Sub

    <Fact>
    Public Sub Verifier5_2_5_AltTextAsTheAnswers()
        ' Inline drawing whose docPr is named 図表 5; altText adds title and/or descr attributes to
        ' docPr.
        Dim doc = Function(altText As String) Docx("<w:p><w:r><w:drawing><wp:inline><wp:extent cx=""1"" cy=""1""/><wp:docPr id=""1"" name=""図表 5"" " &
            altText & "/></wp:inline></w:drawing></w:r></w:p>", settings:=Track)
        Dim answer = doc("title=""行事"" descr=""日程""")
        Assert.True(Verify(Of Verifier5_2_5)(answer))
        Assert.False(Verify(Of Verifier5_2_5)(doc("title=""行事"" descr=""予定"""), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_2_5)(doc("descr=""日程"""), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_2_5)(doc("title=""行事"""), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_3_1_Heading3OnTheNineTerms()
        ' The nine terms in document order; the last one is the paragraph the cases vary.
        Dim terms = {"出来高", "出来高10位占有率", "取組高", "売買代金", "値付率", "配当利回り", "株価収益率（PER）", "株価純資産倍率（PBR）", "株価キャッシュフロー倍率（PCFR）"}
        ' Seven paragraphs in style 1, then the terms; every term gets style 3 except the last,
        ' which gets last. The terms are distinct, so the value comparison with terms.Last()
        ' matches only the final one.
        Dim doc = Function(last As String) Docx(String.Concat({"株式投資入門", "株式とは", "国内の市場", "外国株式", "売買の単位", "株の取引", "指標"}.Select(
            Function(t) P(t, "<w:pStyle w:val=""1""/>"))) & String.Concat(terms.Select(Function(t) P(t, If(t = terms.Last(), last, "<w:pStyle w:val=""3""/>")))),
            "<w:style w:type=""paragraph"" w:styleId=""3""><w:name w:val=""heading 3""/></w:style>", "")
        Assert.True(Verify(Of Verifier5_3_1)(doc("<w:pStyle w:val=""3""/>")))
        Assert.False(Verify(Of Verifier5_3_1)(doc("")))
        ' The full answer is still expected to fail under TestMode.EditModeJudge.
        Assert.False(Verify(Of Verifier5_3_1)(doc("<w:pStyle w:val=""3""/>"), mode:=TestMode.EditModeJudge))
    End Sub

    <Fact>
    Public Sub Verifier5_3_2_TablePagination()
        ' Caption 表1 with keepNext, then a one-cell table whose paragraph properties vary.
        Dim doc = Function(pPr As String) Docx(P("表1", "<w:keepNext/>") & "<w:tbl><w:tr><w:tc><w:p><w:pPr>" & pPr & "</w:pPr></w:p></w:tc></w:tr></w:tbl>", settings:="")
        Assert.True(Verify(Of Verifier5_3_2)(doc("<w:keepNext/>")))
        ' Adding keepLines to the cell paragraph fails, so keepNext alone passes.
        Assert.False(Verify(Of Verifier5_3_2)(doc("<w:keepNext/><w:keepLines/>")))
    End Sub

    <Fact>
    Public Sub Verifier5_3_3_TableOfFiguresAfterItsHeading()
        ' Run mark of bold, complex-script bold and size 21 placed in each entry's paragraph
        ' properties.
        Const Mark As String = "<w:rPr><w:b/><w:bCs/><w:sz w:val=""21""/></w:rPr>"
        ' {0} is the entry number used both for the _Toc bookmark and after 表, {1} is the caption
        ' title, and {2} is the pPr content.
        Dim entry = "<w:p><w:pPr>{2}</w:pPr><w:hyperlink w:anchor=""_Toc{0}""><w:r><w:instrText> HYPERLINK \l </w:instrText></w:r>" &
            "<w:r><w:t>表 {0}{1}</w:t></w:r><w:r><w:instrText> PAGEREF _Toc{0} \h </w:instrText></w:r></w:hyperlink></w:p>"
        ' Heading 表の一覧 followed by the first n captions, numbered from i + 1; for example n = 1
        ' gives only 表 1海外のおもな株式市場 with anchor _Toc1.
        Dim list = Function(n As Integer, pPr As String) P("表の一覧") & String.Concat(
            {"海外のおもな株式市場", "国内株の取引手数料の例"}.Take(n).Select(Function(t, i) String.Format(entry, i + 1, t, pPr)))
        ' Appends an empty paragraph after the list and lets the caller choose the settings.
        Dim doc = Function(n As Integer, settings As String) Docx(list(n, Mark) & "<w:p/>", settings:=settings)
        Assert.True(Verify(Of Verifier5_3_3)(doc(2, "")))
        ' Only one of the two entries fails.
        Assert.False(Verify(Of Verifier5_3_3)(doc(1, "")))
        Assert.True(Verify(Of Verifier5_3_3)(doc(2, Track), mode:=TestMode.DoNotTrack))
        Assert.False(Verify(Of Verifier5_3_3)(doc(2, ""), mode:=TestMode.DoNotTrack))
        Assert.False(VerifyWithoutError(Of Verifier5_3_3)(Docx(list(2, "<w:rPr><w:b/><w:bCs/></w:rPr>") & "<w:p/>", settings:="")))
        Assert.False(VerifyWithoutError(Of Verifier5_3_3)(Docx(list(2, "") & "<w:p/>", settings:="")))
        Assert.True(VerifyWithoutError(Of Verifier5_3_3)(Docx(list(2, Mark), settings:="")))
        Dim tabbed = Docx(list(2, "<w:tabs><w:tab w:val=""right"" w:leader=""dot"" w:pos=""4000""/></w:tabs>" & Mark) & "<w:p/>", settings:=Track)
        Assert.False(VerifyWithoutError(Of Verifier5_3_3)(doc(2, Track), tabbed, mode:=TestMode.DoNotTrack))
        Assert.False(VerifyWithoutError(Of Verifier5_3_3)(Docx(list(2, "") & "<w:p/>", settings:=Track), doc(2, Track), mode:=TestMode.DoNotTrack))
        Assert.True(VerifyWithoutError(Of Verifier5_3_3)(Docx(list(2, Mark), settings:=Track), mode:=TestMode.DoNotTrack))
    End Sub

    <Fact>
    Public Sub Verifier5_3_4_EnableAllMacros()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>", settings:="")
            ' Inside SavedUserState, VBAWarnings set to 2 fails and 1 passes, on the same work
            ' file.
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)
            Assert.False(Verify(Of Verifier5_3_4)(work))
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(1)
            Assert.True(Verify(Of Verifier5_3_4)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier5_3_5_RevisionsProcessedAndTrackingOff()
        Assert.True(Verify(Of Verifier5_3_5)(Docx(P("a"), settings:="")))
        ' An insertion left unaccepted fails, while plain text with tracking off passes.
        Assert.False(Verify(Of Verifier5_3_5)(Docx("<w:p><w:ins w:id=""1"" w:author=""a""><w:r><w:t>a</w:t></w:r></w:ins></w:p>", settings:="")))
    End Sub

    <Fact>
    Public Sub Verifier5_4_1_CommentsResolved()
        ' Adds a commentsEx part with one entry whose done flag varies: 1 passes, 0 fails.
        Dim doc = Function(done As String) Docx("<w:p/>", more:=Sub(m) m.AddNewPart(Of WordprocessingCommentsExPart)().CommentsEx =
            New DocumentFormat.OpenXml.Office2013.Word.CommentsEx("<w15:commentsEx " & Namespaces & "><w15:commentEx w15:paraId=""00000001"" w15:done=""" & done &
            """/></w15:commentsEx>"))
        Assert.True(Verify(Of Verifier5_4_1)(doc("1")))
        Assert.False(Verify(Of Verifier5_4_1)(doc("0")))
    End Sub

    <Fact>
    Public Sub Verifier5_4_2_HeadingStylesAsTheAnswers()
        ' Both heading styles, based on style a and marked qFormat, share the same size, so one
        ' argument changes both.
        Dim doc = Function(sz As String) Docx("<w:p/>", String.Concat({"1", "2"}.Select(Function(n) "<w:style w:type=""paragraph"" w:styleId=""" & n &
            """><w:name w:val=""heading " & n & """/><w:basedOn w:val=""a""/><w:next w:val=""a""/><w:uiPriority w:val=""9""/><w:qFormat/><w:pPr><w:keepNext/></w:pPr>" &
            "<w:rPr><w:sz w:val=""" & sz & """/></w:rPr></w:style>")))
        Dim answer = doc("28")
        Assert.True(Verify(Of Verifier5_4_2)(answer))
        ' Size 24 against the answer's 28 fails.
        Assert.False(Verify(Of Verifier5_4_2)(doc("24"), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_4_3_AutoRecoverWithoutKeepingUnsaved()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' Autosave interval 10 with KeepUnsavedChanges 1 fails; switching only that value to 0
            ' passes.
            WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(10)
            WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(1)
            Assert.False(Verify(Of Verifier5_4_3)(work))
            WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(0)
            Assert.True(Verify(Of Verifier5_4_3)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier5_4_4_IndexAfterItsHeading()
        ' INDEX field code used for the answer and every failing case.
        Const Index As String = " INDEX \c ""2"" \z ""1041"" "
        Dim answer = Entries("索引", Index, "dot")
        Assert.True(Verify(Of Verifier5_4_4)(answer))
        ' An underscore leader instead of dot fails.
        Assert.False(Verify(Of Verifier5_4_4)(Entries("索引", Index, "underscore"), answer))
        ' The field is opened and closed within one paragraph with no entries, so there is no
        ' entry for the check to find.
        Assert.False(VerifyWithoutError(Of Verifier5_4_4)(Docx(P("索引") & "<w:p>" & String.Format(Field, Index, "あ") & FieldEnd & "</w:p>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_4_4)(Entries("索引", Index, "dot", ""), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_4_4)(Entries("索引", Index, ""), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_4_5_RecordedMacroAndFormattingRemoved()
        ' VBA source of the recorded macro, with its lines joined by CRLF.
        Dim macro = String.Join(vbCrLf, {"Sub 下線と網かけ()", "'", "' 下線と網かけ Macro", "'", "'", "    Selection.Font.UnderlineColor = wdColorAutomatic",
            "    Selection.Font.Underline = wdUnderlineSingle", "    With Selection.Font.Shading", "        If .Texture = wdTextureNone Then",
            "            .Texture = wdTexture15Percent", "            .ForegroundPatternColor = wdColorBlack", "            .BackgroundPatternColor = wdColorWhite",
            "        Else", "            .Texture = wdTextureNone", "        End If", "    End With", "End Sub"})
        ' Paragraph 会員 with the given run properties, plus a customization part mapping key code
        ' key to macro PROJECT.NEWMACROS.下線と網かけ.
        Dim doc = Function(rPr As String, key As String) Docx(P("会員", rPr:=rPr), more:=Sub(m) m.AddNewPart(Of CustomizationPart)().TemplateCommandGroup =
            New DocumentFormat.OpenXml.Office.Word.TemplateCommandGroup(New DocumentFormat.OpenXml.Office.Word.KeyMapCustomizations(New DocumentFormat.OpenXml.Office.Word.KeyMapEntry(
            New DocumentFormat.OpenXml.Office.Word.MacroKeyboardCustomization() With {.MacroName = "PROJECT.NEWMACROS.下線と網かけ"}) With {.KeyCodePrimary = key})))
        Dim work = doc("<w:u w:val=""single""/>", "0269")
        ' One manager is reused for all the Word work and every check in this test.
        Dim manager As New Word16Manager()
        WorkInWord(manager, work)
        ' Before the macro code is added to Word, the check must fail without error.
        Assert.False(VerifyWithoutError(Of Verifier5_4_5)(work, manager:=manager))
        ' Adds the macro source to the NewMacros module of Word's Normal template.
        WorkInWord(manager, work, Sub(word) word.NormalTemplate.VBProject.VBComponents("NewMacros").CodeModule.AddFromString(macro))
        Assert.True(Verify(Of Verifier5_4_5)(work, manager:=manager))
        Assert.True(Verify(Of Verifier5_4_5)(work, mode:=TestMode.Test, manager:=manager))
        ' Underline plus leftover pct15 shading on the paragraph fails.
        Assert.False(Verify(Of Verifier5_4_5)(doc("<w:u w:val=""single""/><w:shd w:val=""pct15"" w:color=""auto"" w:fill=""FFFFFF""/>", "0269"), manager:=manager))
        ' Mapping the macro to key code 0268 instead of 0269 fails in both default and Test modes.
        Dim otherKey = doc("<w:u w:val=""single""/>", "0268")
        Assert.False(Verify(Of Verifier5_4_5)(otherKey, manager:=manager))
        Assert.False(Verify(Of Verifier5_4_5)(otherKey, mode:=TestMode.Test, manager:=manager))
    End Sub

    <Fact>
    Public Sub Verifier5_4_6_TableOfContentsAfterItsHeading()
        Const Toc As String = " TOC \o ""1-3"" \h \z \u "
        Dim answer = Entries("目次", Toc, "dot")
        Assert.True(Verify(Of Verifier5_4_6)(answer))
        Assert.False(Verify(Of Verifier5_4_6)(Entries("目次", Toc, "hyphen"), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_4_6)(Docx(P("目次") & "<w:p>" & String.Format(Field, Toc, "あ") & FieldEnd & "</w:p>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_4_6)(Entries("目次", Toc, "dot", ""), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_4_6)(Entries("目次", Toc, ""), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_5_1_DefaultFontAndLineSpacingAsTheAnswers()
        ' Document defaults set Meiryo UI for ASCII and East Asian text; the paragraph defaults
        ' include spacing only when line is non-empty.
        Dim doc = Function(line As String) Docx("<w:p/>", "<w:docDefaults><w:rPrDefault><w:rPr><w:rFonts w:ascii=""Meiryo UI"" w:eastAsia=""Meiryo UI"" " &
            "w:hAnsiTheme=""minorHAnsi"" w:cstheme=""minorBidi""/></w:rPr></w:rPrDefault><w:pPrDefault><w:pPr>" & If(line = "", "", "<w:spacing w:line=""" & line &
            """ w:lineRule=""auto""/>") & "</w:pPr></w:pPrDefault></w:docDefaults>")
        ' With lineRule auto, w:line counts 240ths of a line, so 360 is 1.5 lines; single spacing
        ' (240) fails and no spacing element fails without error.
        Dim answer = doc("360")
        Assert.True(Verify(Of Verifier5_5_1)(answer))
        Assert.False(Verify(Of Verifier5_5_1)(doc("240"), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_5_1)(doc(""), answer))
    End Sub

    <Fact>
    Public Sub Verifier5_5_2_CommentOnTheReplyDate()
        ' Paragraph 以上, then a paragraph with lead single-x runs before the commented date (which
        ' has a trailing space) and the text that follows it outside the range.
        Dim doc = Function(lead As Integer, more As Action(Of MainDocumentPart)) Docx(P("以上") & "<w:p>" & String.Concat(Enumerable.Repeat("<w:r><w:t>x</w:t></w:r>", lead)) &
            String.Format(Marked, "新年１月９日 ", "<w:r><w:t>までに出欠をお知らせください。</w:t></w:r>") & "</w:p>", more:=more)
        Dim answer = doc(8, Comment("プレゼン資料完成後"))
        Assert.True(Verify(Of Verifier5_5_2)(answer))
        ' Wrong comment text fails; no comments part at all (more is Nothing) fails without error.
        Assert.False(Verify(Of Verifier5_5_2)(doc(8, Comment("確認")), answer))
        Assert.False(VerifyWithoutError(Of Verifier5_5_2)(doc(8, Nothing), answer))
        ' The only change from the answer is that the eight leading runs are dropped, and no
        ' comparison document is passed.
        Assert.False(VerifyWithoutError(Of Verifier5_5_2)(doc(0, Comment("プレゼン資料完成後"))))
    End Sub

    <Fact>
    Public Sub Verifier5_5_3_QuickPartSaved()
        ' Glossary part with one building block named さくら背面 in category 全般; gallery is the element
        ' that varies.
        Dim blocks = Function(gallery As String) Docx("<w:p/>", more:=Sub(m) m.AddNewPart(Of GlossaryDocumentPart)().GlossaryDocument = New W.GlossaryDocument(
            Wrap("glossaryDocument", "<w:docParts><w:docPart><w:docPartPr><w:name w:val=""さくら背面""/><w:category><w:name w:val=""全般""/><w:gallery w:val=""" &
            gallery & """/></w:category></w:docPartPr><w:docPartBody><w:p/></w:docPartBody></w:docPart></w:docParts>")))
        Using New SavedUserState()
            ' Building Blocks.dotx under the user profile, reached through the 1041 and 16 folder
            ' segments.
            Dim file = Profile("Document Building Blocks", "1041", "16", "Building Blocks.dotx")
            Touch(file)
            ' The work document is an empty paragraph in both cases, so the result depends only on
            ' the gallery: autoTxt fails and docParts passes.
            IO.File.Copy(blocks("autoTxt"), file, True)
            Assert.False(Verify(Of Verifier5_5_3)(Docx("<w:p/>")))
            IO.File.Copy(blocks("docParts"), file, True)
            Assert.True(Verify(Of Verifier5_5_3)(Docx("<w:p/>")))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier5_5_4_MergeWithTheEditedStudentList()
        Dim work = Docx("<w:p/>")
        Dim list = Path.Combine(Path.GetDirectoryName(work), "生徒名簿_bp.xlsx")
        ' Adds a settings part that declares a form-letter mail merge whose connection string
        ' points at the workbook beside the document.
        Using document = WordprocessingDocument.Open(work, True)
            document.MainDocumentPart.AddNewPart(Of DocumentSettingsPart)().Settings = New W.Settings(Wrap("settings", "<w:mailMerge><w:mainDocumentType w:val=""formLetters""/>" &
                "<w:connectString w:val=""Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & list & ";Mode=Read""/></w:mailMerge>"))
        End Using
        ' Recreates the workbook at list each time it is called, holding one sheet with a single
        ' string cell.
        Dim workbook = Sub(address As String)
                           Using x = SpreadsheetDocument.Create(list, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
                               Dim part = x.AddWorkbookPart()
                               Dim sheet = part.AddNewPart(Of WorksheetPart)()
                               ' The address goes into E5 as an inline string value; the row
                               ' carries no index.
                               sheet.Worksheet = New S.Worksheet(New S.SheetData(New S.Row(New S.Cell(New S.CellValue(address)) With {.CellReference = "E5", .DataType = S.CellValues.String})))
                               ' The sheet entry links to the worksheet part through its
                               ' relationship id, which exists only after the part is added above.
                               part.Workbook = New S.Workbook(New S.Sheets(New S.Sheet With {.Name = "Sheet1", .SheetId = 1UI, .Id = part.GetIdOfPart(sheet)}))
                           End Using
                       End Sub
        ' The full address fails; the version ending in 1-* passes.
        workbook("千葉県千葉市美浜区中瀬1-3")
        Assert.False(Verify(Of Verifier5_5_4)(work))
        workbook("千葉県千葉市美浜区中瀬1-*")
        Assert.True(Verify(Of Verifier5_5_4)(work))
    End Sub

    <Fact>
    Public Sub Verifier5_5_5_DoubleByteSwitchOnTheNameField()
        ' MERGEFIELD with result «氏名», opened and closed within one paragraph.
        Dim doc = Function(code As String) Docx("<w:p>" & String.Format(Field, code, "«氏名»") & FieldEnd & "</w:p>")
        Assert.True(Verify(Of Verifier5_5_5)(doc(" MERGEFIELD  氏名 \* DBCHAR ")))
        ' Without the \* DBCHAR switch the same field fails.
        Assert.False(Verify(Of Verifier5_5_5)(doc(" MERGEFIELD  氏名 ")))
    End Sub
End Class
