Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Microsoft.Office.Interop.Word
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' Each test builds small documents from WordprocessingML fragments, usually one variant expected
''' to pass and others that differ from it in one detail, and asserts what the verifier returns for
''' each. Where a second document is passed, it is built with the same helper.
''' </summary>
Public Class Exam1VerifierTests
    ''' <summary>
    ''' These are the begin, instruction and separate runs of a complex field, with the instruction
    ''' text in {0}. Used alone, it leaves the field without a result or an end, which the last case
    ''' of the mail-merge test relies on.
    ''' </summary>
    Private Const FieldStart As String = "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">{0}</w:instrText></w:r>" &
        "<w:r><w:fldChar w:fldCharType=""separate""/></w:r>"
    ''' <summary>
    ''' This is a whole complex field: FieldStart, then one result run with the text {1}, then the
    ''' end run.
    ''' </summary>
    Private Const Field As String = FieldStart & "<w:r><w:t>{1}</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>"
    ''' <summary>
    ''' This is a paragraph with one inline drawing. {0} is the docPr name, and {1} holds extra raw
    ''' attributes such as title and descr, or is empty.
    ''' </summary>
    Private Const Picture As String = "<w:p><w:r><w:drawing><wp:inline><wp:docPr id=""1"" name=""{0}"" {1}/></wp:inline></w:drawing></w:r></w:p>"

    ''' <summary>Paragraphs of one run each, with these texts.</summary>
    Private Shared Function P(ParamArray texts As String()) As String
        ' Texts are put into the XML as they are, so markup characters must already be escaped.
        ' For example, P("A", "B") gives two paragraphs, and P() with no texts gives an empty
        ' string.
        Return String.Concat(texts.Select(Function(t) "<w:p><w:r><w:t>" & t & "</w:t></w:r></w:p>"))
    End Function

    ''' <summary>A package with an empty body at that path, and what fill adds to its main part.</summary>
    Private Shared Sub Package(file As String, type As WordprocessingDocumentType, fill As Action(Of MainDocumentPart))
        ' WordprocessingDocument.Create fails when the folder does not exist, so the folder is
        ' created first.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        ' Create overwrites an existing file at the path, which lets a test call the same writer
        ' twice. The package is saved when the Using block disposes it.
        Using document = WordprocessingDocument.Create(file, type)
            Dim main = document.AddMainDocumentPart()
            ' The body starts empty, so fill only adds parts beside the main document, such as a
            ' glossary or a font table.
            main.Document = New W.Document(New W.Body())
            fill(main)
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_1_1_ComboBoxOffersTheTwoItems()
        ' The combo box offers a placeholder with an empty value, then "会員各位", then the item
        ' passed in. Only "委員会通信" as the last item is expected to pass.
        Dim combo = Function(last As String) Docx("<w:sdt><w:sdtPr><w:comboBox><w:listItem w:displayText=""アイテムを選択してください。"" w:value=""""/>" &
            "<w:listItem w:displayText=""会員各位"" w:value=""会員各位""/><w:listItem w:displayText=""" & last & """ w:value=""" & last & """/>" &
            "</w:comboBox></w:sdtPr><w:sdtContent><w:p/></w:sdtContent></w:sdt>")
        Assert.True(Verify(Of Verifier1_1_1)(combo("委員会通信")))
        Assert.False(Verify(Of Verifier1_1_1)(combo("会報")))
        ' A body with no content control at all is expected to give False.
        Assert.False(VerifyWithoutError(Of Verifier1_1_1)(Docx("<w:p/>")))
    End Sub

    <Fact>
    Public Sub Verifier1_1_2_LineNumbersOnEveryLineContinuous()
        ' The line numbering sits in the body's final sectPr. The passing and failing cases differ
        ' only in countBy: 1 passes and 5 fails, while restart stays continuous.
        Dim lines = Function(countBy As Integer) Docx("<w:p/><w:sectPr><w:lnNumType w:countBy=""" & countBy & """ w:restart=""continuous""/></w:sectPr>")
        Assert.True(Verify(Of Verifier1_1_2)(lines(1)))
        Assert.False(Verify(Of Verifier1_1_2)(lines(5)))
    End Sub

    <Fact>
    Public Sub Verifier1_1_3_CaptionUnderThePicture()
        Dim school = String.Format(Picture, "学校.jpg", "")
        ' The caption follows the picture paragraph directly. It is the text "イメージ ", whose
        ' trailing space xml:space keeps, then a SEQ field with the result 1, then the rest of the
        ' label. Replacing it with an empty paragraph is expected to fail.
        Dim caption = "<w:p><w:r><w:t xml:space=""preserve"">イメージ </w:t></w:r>" & String.Format(Field, " SEQ イメージ \* ARABIC ", "1") & "<w:r><w:t>：使用可能なイラスト</w:t></w:r></w:p>"
        Assert.True(Verify(Of Verifier1_1_3)(Docx(school & caption)))
        Assert.False(Verify(Of Verifier1_1_3)(Docx(school & "<w:p/>")))
    End Sub

    <Fact>
    Public Sub Verifier1_1_4_TitleAndDescriptionOfThePicture()
        ' The picture's docPr carries the title and descr attributes, and only the description
        ' varies. An empty descr, no attributes at all, and a title without descr are each
        ' expected to give False.
        Dim scroll = Function(description As String) Docx(String.Format(Picture, "スクロール: 横 3", "title=""委員会通信"" descr=""" & description & """"))
        Dim answer = scroll("巻物の図形")
        Assert.True(Verify(Of Verifier1_1_4)(scroll("巻物の図形"), answer))
        Assert.False(Verify(Of Verifier1_1_4)(scroll(""), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_1_4)(Docx(String.Format(Picture, "スクロール: 横 3", "")), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_1_4)(Docx(String.Format(Picture, "スクロール: 横 3", "title=""委員会通信""")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_1_5_TitleAndSubtitleStyles()
        ' Each style has its styleId equal to its name, is centred, and has w:sz in half-points,
        ' so 32 is 16 pt. The failing cases change the Subtitle size from 24 to 28, or give only a
        ' bare Title style with no Subtitle.
        Dim style = Function(name As String, size As Integer) "<w:style w:type=""paragraph"" w:styleId=""" & name & """><w:name w:val=""" & name & """/>" &
            "<w:basedOn w:val=""a""/><w:next w:val=""a""/><w:uiPriority w:val=""10""/><w:qFormat/><w:pPr><w:jc w:val=""center""/></w:pPr><w:rPr><w:sz w:val=""" & size & """/></w:rPr></w:style>"
        Dim answer = Docx("<w:p/>", style("Title", 32) & style("Subtitle", 24))
        Assert.True(Verify(Of Verifier1_1_5)(Docx("<w:p/>", style("Title", 32) & style("Subtitle", 24)), answer))
        Assert.False(Verify(Of Verifier1_1_5)(Docx("<w:p/>", style("Title", 32) & style("Subtitle", 28)), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_1_5)(Docx("<w:p/>", "<w:style w:type=""paragraph"" w:styleId=""Title""><w:name w:val=""Title""/><w:qFormat/></w:style>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_2_1_IndexEntryMarked()
        ' This is an XE index entry with a \y reading, placed after the visible word. The same
        ' word as plain text, without the field, is expected to fail.
        Dim answer = Docx("<w:p><w:r><w:t>メモリーカード</w:t></w:r>" & String.Format(Field, " XE ""メモリーカード"" \y ""めもりーかーど"" ", "") & "</w:p>")
        Assert.True(Verify(Of Verifier1_2_1)(answer, answer))
        Assert.False(Verify(Of Verifier1_2_1)(Docx(P("メモリーカード")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_2_2_PictureSavedAsQuickPart()
        ' These tests change per-user state: files in the profile, and values under
        ' HKEY_CURRENT_USER. The Using block ends SavedUserState even when an assertion throws.
        Using New SavedUserState()
            ' This writes the building blocks template with one entry, "カメラのイラスト", in category
            ' "全般"; only the gallery value varies. The gallery "docParts" is expected to pass and
            ' "autoTxt" to fail.
            Dim save = Sub(gallery As String) Package(Profile("Document Building Blocks", "1041", "16", "Building Blocks.dotx"), WordprocessingDocumentType.Template,
                Sub(main) main.AddNewPart(Of GlossaryDocumentPart)().GlossaryDocument = New W.GlossaryDocument(Wrap("glossaryDocument",
                    "<w:docParts><w:docPart><w:docPartPr><w:name w:val=""カメラのイラスト""/><w:category><w:name w:val=""全般""/><w:gallery w:val=""" & gallery & """/></w:category>" &
                    "<w:behaviors><w:behavior w:val=""content""/></w:behaviors></w:docPartPr><w:docPartBody><w:p><w:r><w:drawing/></w:r></w:p></w:docPartBody></w:docPart></w:docParts>")))
            ' The work document stays empty, so the outcome depends only on the template. The
            ' second save overwrites the first at the same path.
            Dim work = Docx("<w:p/>")
            save("docParts")
            Assert.True(Verify(Of Verifier1_2_2)(work))
            save("autoTxt")
            Assert.False(Verify(Of Verifier1_2_2)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_2_3_TextBoxesLinked()
        ' Each text box is an mc:AlternateContent with a wps drawing as the choice and a VML oval
        ' as the fallback. content goes inside wps:wsp, and fallback becomes raw attributes of
        ' v:textbox.
        Dim box = Function(content As String, fallback As String) "<w:p><w:r><mc:AlternateContent><mc:Choice Requires=""wps""><w:drawing><wp:anchor><a:graphic><a:graphicData><wps:wsp>" &
            content & "</wps:wsp></a:graphicData></a:graphic></wp:anchor></w:drawing></mc:Choice><mc:Fallback><w:pict><v:oval><v:textbox " & fallback & "/></v:oval></w:pict></mc:Fallback></mc:AlternateContent></w:r></w:p>"
        ' There are three boxes. The first has the content under test. The second holds story 1
        ' with its text and the given fallback style. The third is empty.
        Dim boxes = Function(first As String, style As String) Docx(box(first, "") & box("<wps:txbx id=""1""><w:txbxContent>" & P("デジタル一眼レフに使用できる機種") & "</w:txbxContent></wps:txbx>",
            style) & box("", ""))
        ' In the answer, the first box continues story 1 (linkedTxbx id 1, seq 1), and the second
        ' box's VML style names "#楕円 3" as its next text box. A first box with its own story 2
        ' fails, and so does one lacking that style.
        Dim answer = boxes("<wps:linkedTxbx id=""1"" seq=""1""/>", "style=""mso-next-textbox:#楕円 3""")
        Assert.True(Verify(Of Verifier1_2_3)(answer, answer))
        Assert.False(Verify(Of Verifier1_2_3)(boxes("<wps:txbx id=""2""><w:txbxContent><w:p/></w:txbxContent></wps:txbx>", ""), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_2_3)(boxes("<wps:linkedTxbx id=""1"" seq=""1""/>", ""), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_2_4_DefaultFontSavedInNormal()
        Using New SavedUserState()
            ' This writes Normal.dotm with a font table holding just the one font passed in.
            Dim normal = Sub(font As String) Package(Profile("Templates", "Normal.dotm"), WordprocessingDocumentType.MacroEnabledTemplate,
                Sub(main) main.AddNewPart(Of FontTablePart)().Fonts = New W.Fonts(Wrap("fonts", "<w:font w:name=""" & font & """/>")))
            ' The work document's defaults set 游明朝 as the East Asian font. Normal holding that
            ' font is expected to pass, and ＭＳ ゴシック to fail.
            Dim work = Docx(P("～フィルム一眼レフとデジタル一眼レフの違いについてまとめてみました～"), "<w:docDefaults><w:rPrDefault><w:rPr><w:rFonts w:eastAsia=""游明朝""/>" &
                "<w:color w:val=""2F5496"" w:themeColor=""accent1"" w:themeShade=""BF""/><w:sz w:val=""22""/></w:rPr></w:rPrDefault></w:docDefaults>")
            normal("游明朝")
            Assert.True(Verify(Of Verifier1_2_4)(work, work))
            normal("ＭＳ ゴシック")
            Assert.False(Verify(Of Verifier1_2_4)(work, work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_2_5_AutoRecoverEverySevenMinutesKeepingVersions()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' SetValueToRegistry creates the key under HKEY_CURRENT_USER when it is missing. An
            ' interval of 7 together with KeepUnsavedChanges 1 is expected to pass.
            WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(7)
            WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(1)
            Assert.True(Verify(Of Verifier1_2_5)(work))
            ' Only KeepUnsavedChanges changes here, to 0, so this case fails on that value alone.
            WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(0)
            Assert.False(Verify(Of Verifier1_2_5)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_3_1_MergeFieldAfterPostMark()
        ' This is "〒" followed by a field whose displayed result is «郵便番号». A field naming 住所
        ' fails. So does the same text typed without any field.
        Dim paragraph = Function(code As String) Docx("<w:p><w:r><w:t>〒</w:t></w:r>" & String.Format(Field, code, "«郵便番号»") & "</w:p>")
        Assert.True(Verify(Of Verifier1_3_1)(paragraph(" MERGEFIELD 郵便番号 ")))
        Assert.False(Verify(Of Verifier1_3_1)(paragraph(" MERGEFIELD 住所 ")))
        Assert.False(VerifyWithoutError(Of Verifier1_3_1)(Docx(P("〒 MERGEFIELD 郵便番号"))))
    End Sub

    <Fact>
    Public Sub Verifier1_3_2_PaymentInTheListAndMergedFields()
        ' Each entry is a field name and its result, split at the first space only. So "お届け先
        ' 神奈川県横浜市戸塚区品濃町 x-xx-123" keeps the space inside the address, and "商品2 " gives the name
        ' 商品2 with an empty result.
        Dim fields = {"郵便番号 244-0801", "お届け先 神奈川県横浜市戸塚区品濃町 x-xx-123", "姓 山田", "商品1 モカシン", "金額1 9560", "商品2 ", "金額2 "}
        Dim paragraph = Function(f As String) "<w:p>" & String.Format(Field, " MERGEFIELD " & f.Split({" "c}, 2)(0) & " ", f.Split({" "c}, 2)(1)) & "</w:p>"
        Dim merged = Function(count As Integer, more As String) As String
                         ' This takes the first count fields, one paragraph each, and appends
                         ' more. It then writes 発送先リスト_bp.mdb beside the document, with one row in
                         ' リスト whose 支払い is '済'.
                         Dim file = Docx(String.Concat(fields.Take(count).Select(paragraph)) & more)
                         Database(Path.Combine(Path.GetDirectoryName(file), "発送先リスト_bp.mdb"), "CREATE TABLE リスト (お客様ID INTEGER, 姓 TEXT, 名 TEXT, 支払い TEXT)",
                                  "INSERT INTO リスト VALUES (201302, '山田', '花子', '済')")
                         Return file
                     End Function
        Dim work = merged(7, "")
        Assert.True(Verify(Of Verifier1_3_2)(work))
        ' The same document is expected to fail once the row's 支払い becomes '未'.
        Database(Path.Combine(Path.GetDirectoryName(work), "発送先リスト_bp.mdb"), "UPDATE リスト SET 支払い = '未'")
        Assert.False(Verify(Of Verifier1_3_2)(work))
        ' Six fields lack 金額2, which is expected to fail. So are a second 金額2 field after all
        ' seven, and a 金額2 field left without a result or an end.
        Assert.False(Verify(Of Verifier1_3_2)(merged(6, "")))
        Assert.False(VerifyWithoutError(Of Verifier1_3_2)(merged(7, paragraph("金額2 "))))
        Assert.False(VerifyWithoutError(Of Verifier1_3_2)(merged(6, "<w:p>" & String.Format(FieldStart, " MERGEFIELD 金額2 ") & "</w:p>")))
    End Sub

    <Fact>
    Public Sub Verifier1_3_3_DatePickerFormat()
        Dim control = Function(properties As String) "<w:sdt><w:sdtPr>" & properties & "</w:sdtPr><w:sdtContent><w:r><w:t>終了日</w:t></w:r></w:sdtContent></w:sdt>"
        ' The two controls show the same text, "終了日", and differ only in their sdtPr: the second
        ' is a date picker. "yyyy'年'M'月'd'日'" is expected to pass and "yyyy/MM/dd" to fail.
        Dim dates = Function(format As String) Docx("<w:p>" & control("") & control("<w:date><w:dateFormat w:val=""" & format & """/></w:date>") & "</w:p>")
        Assert.True(Verify(Of Verifier1_3_3)(dates("yyyy'年'M'月'd'日'")))
        Assert.False(Verify(Of Verifier1_3_3)(dates("yyyy/MM/dd")))
    End Sub

    <Fact>
    Public Sub Verifier1_3_4_CompanyNameStyleAndMacro()
        ' These are Normal, header and footer, plus "社名": based on Normal, Century font, colour
        ' FFFFFF and w:sz 28 (14 pt).
        Dim styles = "<w:style w:type=""paragraph"" w:styleId=""a""><w:name w:val=""Normal""/></w:style><w:style w:type=""paragraph"" w:styleId=""h""><w:name w:val=""header""/></w:style>" &
            "<w:style w:type=""paragraph"" w:styleId=""f""><w:name w:val=""footer""/></w:style><w:style w:type=""paragraph"" w:styleId=""s""><w:name w:val=""社名""/><w:basedOn w:val=""a""/><w:qFormat/>" &
            "<w:rPr><w:rFonts w:ascii=""Century"" w:hAnsi=""Century""/><w:color w:val=""FFFFFF""/><w:sz w:val=""28""/></w:rPr></w:style>"
        ' This adds a VBA project part whose data part lists one macro name.
        ' "PROJECT.NEWMACROS.太字幅" is expected to pass and "Macro1" to fail. With no VBA part at
        ' all, the result is expected to be False.
        Dim macro = Function(name As String) Docx("<w:p/>", styles, more:=Sub(main) main.AddNewPart(Of VbaProjectPart)().AddNewPart(Of VbaDataPart)().VbaSuppData =
            New DocumentFormat.OpenXml.Office.Word.VbaSuppData(New DocumentFormat.OpenXml.Office.Word.Mcds(New DocumentFormat.OpenXml.Office.Word.Mcd() With {.MacroName = name})))
        Assert.True(Verify(Of Verifier1_3_4)(macro("PROJECT.NEWMACROS.太字幅")))
        Assert.False(Verify(Of Verifier1_3_4)(macro("PROJECT.NEWMACROS.Macro1")))
        Assert.False(VerifyWithoutError(Of Verifier1_3_4)(Docx("<w:p/>", styles)))
    End Sub

    <Fact>
    Public Sub Verifier1_3_5_NoManualPageBreakBeforeTheHeadings()
        ' The break paragraph goes between "B" and "C". An empty break passes, and a page break
        ' there fails.
        Dim cards = Function(break As String) Docx(P("革靴のお手入れ方法は裏面をご覧ください。", "A", "■■■返品・交換カード■■■", "B") & break & P("C", "革靴のお手入れ方法"))
        Dim answer = cards("")
        Assert.True(Verify(Of Verifier1_3_5)(answer, answer))
        Assert.False(Verify(Of Verifier1_3_5)(cards("<w:p><w:r><w:br w:type=""page""/></w:r></w:p>"), answer))
        ' A plain w:br, with no type, used as both work and answer, is expected to pass.
        Dim lineBreak = cards("<w:p><w:r><w:br/></w:r></w:p>")
        Assert.True(VerifyWithoutError(Of Verifier1_3_5)(lineBreak, lineBreak))
        ' A document holding only "A" is expected to give False.
        Assert.False(VerifyWithoutError(Of Verifier1_3_5)(Docx(P("A")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_4_1_NormalStyleItalicOrangeAndHeadingsKept()
        ' Five body paragraphs have an empty pPr, and four headings use pStyle "1". The Normal
        ' style (id "a") always has the colour, while the italic marks vary: with w:i and w:iCs it
        ' passes, and without them it fails.
        Dim document = Function(italic As String) Docx(String.Concat({"踏み切りは前向きか、後ろ向きか", "エッジで踏み切るか、トウで突いて飛ぶか", "左右どちらの足か、またエッジを使って踏み切るか", "回転数が多い", "難しいとされているジャンプ"}.
                Select(Function(t) "<w:p><w:pPr/><w:r><w:t>" & t & "</w:t></w:r></w:p>")) &
            String.Concat({"フィギュアスケートの世界", "ジャンプの種類", "前向きに飛ぶジャンプ：アクセル", "エッジジャンプ：サルコウとループ"}.
                Select(Function(t) "<w:p><w:pPr><w:pStyle w:val=""1""/></w:pPr><w:r><w:t>" & t & "</w:t></w:r></w:p>")),
            "<w:style w:type=""paragraph"" w:styleId=""a""><w:name w:val=""Normal""/><w:rPr>" & italic & "<w:color w:val=""F4B083"" w:themeColor=""accent2"" w:themeTint=""99""/></w:rPr></w:style>")
        Dim answer = document("<w:i/><w:iCs/>")
        Assert.True(Verify(Of Verifier1_4_1)(document("<w:i/><w:iCs/>"), answer))
        Assert.False(Verify(Of Verifier1_4_1)(document(""), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_4_2_SimpleFieldInTheByline()
        ' The AUTHOR field is a fldSimple, not a complex field. The same visible text typed
        ' plainly fails.
        Dim answer = Docx("<w:p><w:r><w:t>文：</w:t></w:r><w:fldSimple w:instr="" AUTHOR  \* MERGEFORMAT ""><w:r><w:t>Hanako tanaka</w:t></w:r></w:fldSimple></w:p>")
        Assert.True(Verify(Of Verifier1_4_2)(answer, answer))
        Assert.False(Verify(Of Verifier1_4_2)(Docx(P("文：Hanako tanaka")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_4_3_AllMarkupFinalViewAndBalloons()
        Using New SavedUserState()
            WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(1)
            Dim work = Docx("<w:p/>")
            Dim manager As New Word16Manager()
            WorkInWord(manager, work)
            Assert.False(Verify(Of Verifier1_4_3)(work, manager:=manager))
            ' The change lives in the manager's Application, so it stays for the later cases. The
            ' last case therefore differs from the passing ones only by RevModeBalloons, set to 2.
            WorkInWord(manager, work, Sub(word) word.ActiveWindow.View.RevisionsFilter.Markup = WdRevisionsMarkup.wdRevisionsMarkupAll)
            Assert.True(Verify(Of Verifier1_4_3)(work, manager:=manager))
            Assert.True(Verify(Of Verifier1_4_3)(work, mode:=TestMode.Test, manager:=manager))
            WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(2)
            Assert.False(Verify(Of Verifier1_4_3)(work, manager:=manager))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_4_4_TableOfContentsAfterMokuji()
        ' {2} is the pPr tabs, {0} the runs before the link (the TOC field start on the first
        ' entry only), and {1} both the link text and the end of its "_Toc" anchor.
        Dim entry = "<w:p><w:pPr>{2}<w:rPr><w:noProof/></w:rPr></w:pPr>{0}<w:hyperlink w:anchor=""_Toc{1}""><w:r><w:t>{1}</w:t></w:r></w:hyperlink></w:p>"
        Dim tabs = "<w:tabs><w:tab w:val=""right"" w:leader=""dot"" w:pos=""8494""/></w:tabs>"
        ' The order is "目次", then the entry carrying the TOC field with the given \o levels, then
        ' a second entry, then last. For example, levels "1-2" changes only the switch, and that
        ' case fails.
        Dim contents = Function(levels As String, tabStops As String, last As String) Docx(P("目次") & String.Format(entry, String.Format(FieldStart, " TOC \o """ & levels & """ \h \z \u "), "ジャンプの種類", tabStops) &
            String.Format(entry, "", "ジャンプの基礎点", tabStops) & last)
        ' The field's end and a page break share one paragraph. An empty paragraph, nothing at
        ' all, or a line break in place of the page break each fail, as does dropping the tab
        ' stops.
        Dim fieldEnd = "<w:p><w:r><w:fldChar w:fldCharType=""end""/></w:r><w:r><w:br w:type=""page""/></w:r></w:p>"
        Dim answer = contents("1-3", tabs, fieldEnd)
        Assert.True(Verify(Of Verifier1_4_4)(answer, answer))
        Assert.False(Verify(Of Verifier1_4_4)(contents("1-2", tabs, fieldEnd), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_4_4)(contents("1-3", "", fieldEnd), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_4_4)(contents("1-3", tabs, "<w:p/>"), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_4_4)(contents("1-3", tabs, ""), answer))
        Assert.False(VerifyWithoutError(Of Verifier1_4_4)(contents("1-3", tabs, "<w:p><w:r><w:fldChar w:fldCharType=""end""/></w:r><w:r><w:br/></w:r></w:p>"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_4_5_DeveloperTab()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' A DeveloperTools value of 0 is expected to give False, and 1 to give True.
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(0)
            Assert.False(Verify(Of Verifier1_4_5)(work))
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
            Assert.True(Verify(Of Verifier1_4_5)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_4_6_MacroSecurityNotifyForSignedOnly()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            ' A VBAWarnings value of 3 is expected to pass, and 2 to fail.
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(3)
            Assert.True(Verify(Of Verifier1_4_6)(work))
            WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)
            Assert.False(Verify(Of Verifier1_4_6)(work))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_5_1_LinkedObjectFromTheIngredientsFile()
        ' The object is an OLEObject of Type Link whose r:id points to an external oleObject
        ' relationship, rIdLink, targeting the given file name. It sits between the ingredients
        ' line and "作り方".
        Dim linked = Function(file As String, link As String) Docx(P("材料9個分　1個143kcal、塩分0.4g") & "<w:p><w:r><w:object><v:shapetype><v:formulas><v:f eqn=""sum @0 1 0""/></v:formulas></v:shapetype>" &
            "<o:OLEObject Type=""Link"" r:id=""rIdLink"">" & link & "</o:OLEObject></w:object></w:r></w:p>" & P("作り方"),
            more:=Sub(main) main.AddExternalRelationship("http://schemas.openxmlformats.org/officeDocument/2006/relationships/oleObject", New Uri("file:///C:/recipe/" & file), "rIdLink"))
        ' Each failing case changes one part: the target file, LinkType to Picture, LockedField to
        ' true, or an added \a in FieldCodes.
        Dim metafile = "<o:LinkType>EnhancedMetaFile</o:LinkType><o:LockedField>false</o:LockedField><o:FieldCodes>\f 0</o:FieldCodes>"
        Dim answer = linked("材料（9個分）_bp.docx", metafile)
        Assert.True(Verify(Of Verifier1_5_1)(answer, answer))
        Assert.False(Verify(Of Verifier1_5_1)(linked("作り方_bp.docx", metafile), answer))
        Assert.False(Verify(Of Verifier1_5_1)(linked("材料（9個分）_bp.docx", metafile.Replace("EnhancedMetaFile", "Picture")), answer))
        Assert.False(Verify(Of Verifier1_5_1)(linked("材料（9個分）_bp.docx", metafile.Replace("false", "true")), answer))
        Assert.False(Verify(Of Verifier1_5_1)(linked("材料（9個分）_bp.docx", metafile.Replace("\f 0", "\a \f 0")), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_2_CustomThemeColors()
        ' This is a theme part with the colour scheme "パン". dk1 and lt1 are fixed, and every other
        ' slot gets 808080 except accent2. C55A11 is expected to pass and ED7D31 to fail.
        Dim colors = Function(accent2 As String) Docx("<w:p/>", more:=Sub(main) main.AddNewPart(Of ThemePart)().Theme = New DocumentFormat.OpenXml.Drawing.Theme(
            "<a:theme xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main""><a:themeElements><a:clrScheme name=""パン""><a:dk1><a:srgbClr val=""000000""/></a:dk1>" &
            "<a:lt1><a:sysClr val=""window"" lastClr=""FFFFFF""/></a:lt1>" & String.Concat({"dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink"}.
                Select(Function(c) String.Format("<a:{0}><a:srgbClr val=""{1}""/></a:{0}>", c, If(c = "accent2", accent2, "808080")))) & "</a:clrScheme></a:themeElements></a:theme>"))
        Dim answer = colors("C55A11")
        Assert.True(Verify(Of Verifier1_5_2)(answer, answer))
        Assert.False(Verify(Of Verifier1_5_2)(colors("ED7D31"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_3_StepsHaveTheAnswersStyle()
        ' Splitting on "|" gives thirteen step paragraphs, all with pStyle "s". Only the style's
        ' display name varies: "手順" passes and "List Paragraph" fails.
        Dim steps = Function(name As String) Docx(String.Concat(("ボールに強力粉、砂糖、塩をふるい入れ、さらにドライイーストを入れて軽くまぜる。|次に牛乳、溶き卵を入れて混ぜこむ。|" &
            "生地がまとまってきたら、柔らかくしたバターを入れてさらに混ぜる。|生地をひとまとめにして、打ち粉をふった台の上でこねる。|生地を丸めてバターを塗ったボールに入れ、ラップをかける。※1次発酵|" &
            "室温25度で50分、レンジを使う場合は40分ほどおく。|生地を9等分して、小さく丸める。|ラップをかけて20分ほどおく。|生地を細めの涙形にめん棒でのばし、太い方から転がすように巻いていく。|" &
            "天板に並べ、濡れ布巾をかける。※2次発酵|室温25度で30分、レンジを使う場合は40分ほどおく。|オーブンを180℃に予熱する間に、パンの表面にドリュールをはけで塗る。|予熱が完了したら、22~24分ほど焼く。").
            Split("|"c).Select(Function(t) "<w:p><w:pPr><w:pStyle w:val=""s""/></w:pPr><w:r><w:t>" & t & "</w:t></w:r></w:p>")),
            "<w:style w:type=""paragraph"" w:styleId=""s""><w:name w:val=""" & name & """/><w:rPr><w:i/><w:color w:val=""C00000""/></w:rPr></w:style>")
        Dim answer = steps("手順")
        Assert.True(Verify(Of Verifier1_5_3)(answer, answer))
        Assert.False(Verify(Of Verifier1_5_3)(steps("List Paragraph"), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_4_ThreeCommentsAsInTheAnswer()
        ' This builds one comment per text, with ids 0, 1, 2 taken from the Select index. Dropping
        ' the third comment is expected to fail.
        Dim comments = Function(texts As String()) Docx("<w:p/>", more:=Sub(main) main.AddNewPart(Of WordprocessingCommentsPart)().Comments =
            New W.Comments(Wrap("comments", String.Concat(texts.Select(Function(t, i) "<w:comment w:id=""" & i & """ w:author=""a"">" & P(t) & "</w:comment>")))))
        Dim answer = comments({"ドリュールとは何ですか。", "強力粉とは？", "発酵の温度"})
        Assert.True(Verify(Of Verifier1_5_4)(comments({"ドリュールとは何ですか。", "強力粉とは？", "発酵の温度"}), answer))
        Assert.False(Verify(Of Verifier1_5_4)(comments({"ドリュールとは何ですか。", "強力粉とは？"}), answer))
    End Sub

    <Fact>
    Public Sub Verifier1_5_5_FormattingRestrictedOnly()
        ' There are four paragraphs with a direct run size of 28, a latentStyles entry for Normal,
        ' and documentProtection with formatting and enforcement on. Adding w:edit="readOnly" is
        ' expected to fail.
        Dim restricted = Function(protection As String) Docx(
            String.Concat({"簡単に作れる！ロールパンのレシピ", "作り方", "※1次発酵", "※2次発酵"}.Select(Function(t) "<w:p><w:r><w:rPr><w:sz w:val=""28""/></w:rPr><w:t>" & t & "</w:t></w:r></w:p>")),
            "<w:latentStyles><w:lsdException w:name=""Normal""/></w:latentStyles>", "<w:documentProtection " & protection & " w:formatting=""1"" w:enforcement=""1""/>")
        Dim answer = restricted("")
        Assert.True(Verify(Of Verifier1_5_5)(restricted(""), answer))
        Assert.False(Verify(Of Verifier1_5_5)(restricted("w:edit=""readOnly"""), answer))
    End Sub
End Class
