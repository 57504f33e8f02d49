' Four verifiers each inspect the work document and return False on the first unmet condition.
' Verifier2_5_1 compares the document-default run fonts and sizes with the answer. It also
' requires that the Normal.dotm font table lack a given font and that the target paragraph's runs
' carry no direct font size. Verifier2_5_2 needs exactly two paragraphs containing its term, each
' with a run whose text is exactly the term and is double underlined. Verifier2_5_3 reads only
' settings and latent styles, and Verifier2_5_4 requires that the default header's first paragraph
' produce text equal to AnswerText.
Imports DocumentFormat.OpenXml.Wordprocessing

Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml


''' <summary>
''' $2_5_1 書式の統一
''' </summary>
''' <remarks>
''' </remarks>
Public Class Verifier2_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "現存するお城について"

    ''' <summary>
    ''' Verify処理を実装します
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        'docDefaults > rPrDefault > rPr の順番でワークとアンサーを比較
        Dim workStyles = WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        ' The styles part and docDefaults are read directly without checks. Only a missing
        ' rPrDefault returns False here.
        Dim workRunPropD = workStyles.DocDefaults.RunPropertiesDefault
        If workRunPropD Is Nothing Then Return False
        Dim workRunProp = workRunPropD.RunPropertiesBaseStyle
        ' The default run fonts must carry an explicit EastAsia font name, so a theme-only East
        ' Asian setting fails.
        If workRunProp.RunFonts.EastAsia Is Nothing Then Return False

        Dim answerStyles = AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim runPropD_a = answerStyles.DocDefaults.RunPropertiesDefault
        Dim runProp_a = runPropD_a.RunPropertiesBaseStyle

        ' Ascii, HighAnsi and ComplexScript are compared through their theme references, while
        ' East Asian is compared by explicit name. Font sizes are in half-points, so a Val of 22
        ' means 11 pt.
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunProp.RunFonts.AsciiTheme, runProp_a.RunFonts.AsciiTheme, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunProp.RunFonts.EastAsia, runProp_a.RunFonts.EastAsia, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunProp.RunFonts.HighAnsiTheme, runProp_a.RunFonts.HighAnsiTheme, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunProp.RunFonts.ComplexScriptTheme, runProp_a.RunFonts.ComplexScriptTheme, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunProp.FontSize.Val, runProp_a.FontSize.Val, Nothing) Then Return False
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunProp.FontSizeComplexScript.Val, runProp_a.FontSizeComplexScript.Val, Nothing) Then Return False

        ' Only the presence of an italic element is tested, so any italic element in the defaults
        ' fails, even one whose value turns italic off.
        If workRunProp.Italic IsNot Nothing Then Return False

        '標準テンプレート(Normal.dotm)にHGSｺﾞｼｯｸMがないことを確認
        If Not SettingsWorkerBase.GetNormalDotmInfo().Exists Then Return False
        ' The template's existence is checked first so that Open never receives a missing path.
        ' The False argument opens it read-only, and Using disposes it on every return.
        Using doc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(SettingsWorkerBase.GetNormalDotmInfo().FullName, False)
            If doc Is Nothing Then Return False
            If doc.MainDocumentPart Is Nothing Then Return False

            '[ドキュメントに設定しているフォントがフォントテーブルに存在するか？]
            For Each e In doc.MainDocumentPart.FontTablePart.Fonts
                Dim f = CType(e, Font)
                ' Each font entry's name is compared exactly, so finding the named font anywhere
                ' in the template's font table fails the check.
                If f.Name.Value.Equals("HGSｺﾞｼｯｸM") Then Return False
            Next
        End Using

        '「現存するお城について」のRunにフォントサイズが残っていないことを確認
        Dim childRuns = WorkDocument.GetParagraph(TargetText, False, False, True).Descendants(Of Run)()
        If childRuns Is Nothing Then Return False
        For Each r In childRuns
            ' Only direct run formatting is checked. A run without RunProperties passes, and a
            ' size inherited from a style is not seen.
            If r.RunProperties IsNot Nothing AndAlso r.RunProperties.FontSize IsNot Nothing Then Return False
        Next
        Return True
    End Function

End Class

''' <summary>
''' $2_5_2 文字の均等割り付け
''' </summary>
''' <remarks>
''' </remarks>
Public Class Verifier2_5_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "重要文化財"

    ''' <summary>
    ''' Verify処理を実装します
    ''' </summary>
    ''' <returns>Verify処理結果を返します</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        ' GetParagraphs must return exactly two matches, so one or three occurrences fail.
        Dim pars = WorkDocument.GetParagraphs(TargetText, True, False, True)
        If pars.Count <> 2 Then Return False
        For Each par In pars
            '「"重要文化財"」の文字列を含む段落内にある「"重要文化財"」の部分だけ下線が設定してある
            Dim termRun = par.Elements(Of Run)().Where(Function(r) r.Elements(Of Text)().FirstOrDefault() IsNot Nothing AndAlso TargetText.Equals(r.Elements(Of Text)().FirstOrDefault().Text)).FirstOrDefault
            If termRun Is Nothing Then Return False
            With termRun
                '直接書式
                If .RunProperties Is Nothing OrElse .RunProperties.Underline Is Nothing Then Return False
                ' Only a Double underline on that run passes. Single or any other underline style
                ' returns False.
                If .RunProperties.Underline.Val.Value.Equals(UnderlineValues.Double) Then
                Else
                    Return False
                End If
            End With
        Next

        Return True
    End Function
End Class

''' <summary>
''' $2_5_3 文書の保護
''' </summary>
''' <remarks>
''' </remarks>
Public Class Verifier2_5_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Verify処理を実装します
    ''' </summary>
    ''' <returns>Verify処理結果を返します</returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workProtection = WorkDocument.Settings.DocumentProtection
        Dim workStyles = WorkDocument.StyleDefinitionsPart.Styles

        '<w:latentStyles>
        For Each e In workStyles.LatentStyles
            ' Each child of latentStyles is cast to LatentStyleExceptionInfo. Any exception entry
            ' carrying a locked attribute fails, whatever that attribute's value.
            Dim las As LatentStyleExceptionInfo = CType(e, LatentStyleExceptionInfo)
            If las.Locked IsNot Nothing Then Return False
        Next

        '自動整形オプションが設定されていない
        If WorkDocument.Settings.AutoFormatOverride IsNot Nothing Then Return False

        'テーマの更新されるオプションが設定されていない
        If WorkDocument.Settings.StyleLockThemesPart Is Nothing Then Return False

        'スタイルに加えられた変更の保存のされるオプションが設定されていない
        If WorkDocument.Settings.StyleLockStylesPart Is Nothing Then Return False

        '編集の制限が設定されていない
        If WorkDocument.Settings.DocumentProtection IsNot Nothing Then Return False

        ' Reaching here means settings have no auto-format override or document protection and
        ' both style-lock elements, for themes and for styles, are present.
        Return True
    End Function
End Class

''' <summary>
''' $2_5_4 ヘッダーの追加
''' </summary>
''' <remarks></remarks>
Public Class Verifier2_5_4
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' This is the expected field instruction, inner spaces included: a SAVEDATE field with a date
    ''' picture switch and a MERGEFORMAT switch.
    ''' </summary>
    Const AnswerText As String = " SAVEDATE  \@ ""M/d(aaa)""  \* MERGEFORMAT "

    Protected Overrides Function VerifyInner() As Boolean

        '[ヘッダーが追加されていること]
        Dim lastSectPr As SectionProperties = WorkDocument.Body.Descendants(Of SectionProperties).LastOrDefault

        'ヘッダーへの参照を取得
        Dim hr As HeaderReference = lastSectPr.Elements(Of HeaderReference).FirstOrDefault(Function(href) href.Type.Value = HeaderFooterValues.Default)
        ' Only the Default-type header referenced from the last section properties in the body is
        ' checked. First-page or even-page headers do not count.
        If hr Is Nothing Then Return False
        Dim header = GetHeader(WorkDocument, hr.Id.Value)

        Dim pageField = header.Elements(Of Paragraph).FirstOrDefault.Elements(Of SimpleField).FirstOrDefault

        Dim firstHeaderParagraph = header.Elements(Of Paragraph).FirstOrDefault
        Dim reDate = firstHeaderParagraph.Descendants(Of SimpleField).FirstOrDefault

        '1つめ段落中の全てのRunを取得
        Dim runs = firstHeaderParagraph.Descendants(Of Run)
        ' When the paragraph has no runs, GetRunsText yields an empty string, which then fails the
        ' comparison.
        If runs IsNot Nothing Then
            '結合したRunのテキスト
            Dim text = GetRunsText(runs)
            ' Equals is exact, so the switch spacing and the date picture must match AnswerText
            ' character for character.
            If Not text.Equals(AnswerText) Then Return False
        End If

        '[ヘッダーに日付などの文字列が挿入されていること][ヘッダーを作成した後の日付を表示すること]
        Return True
    End Function


    ''' <summary>
    ''' 段落内のフィールド要素内のRunコレクションを取得します
    ''' </summary>
    ''' <param name="paragraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRuns(ByVal paragraph As Paragraph) As IEnumerable(Of Run)
        Dim runs = paragraph.Descendants(Of Run)
        Dim fieldBeginItem = paragraph.Descendants(Of Run).FirstOrDefault(
        Function(r)
            Return r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin
        End Function)

        ' Returns Nothing rather than an empty sequence when no run's first field character is a
        ' begin, so callers must check for Nothing.
        If fieldBeginItem Is Nothing Then Return Nothing

        ' Begin and end are the first runs whose first FieldChar has type Begin and End
        ' respectively, located by position among all descendant runs.
        Dim idxBegin As Integer = runs.IndexOf(fieldBeginItem)

        Dim fieldEndItem = paragraph.Descendants(Of Run).FirstOrDefault(
        Function(r)
            Return r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End
        End Function)

        If fieldEndItem Is Nothing Then Return Nothing

        Dim idxEnd As Integer = runs.IndexOf(fieldEndItem)

        ' Keeps the runs strictly between the begin and end positions. For example, begin at 0 and
        ' end at 4 gives runs 1 to 3.
        Return From r In runs
                  Where idxBegin < runs.IndexOf(r) AndAlso runs.IndexOf(r) < idxEnd
    End Function

    ''' <summary>
    ''' 渡されたRunを結合し1つの文字列にして返します
    ''' </summary>
    ''' <param name="Runs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRunsText(ByVal Runs As IEnumerable(Of Run)) As String
        Dim sb As New StringBuilder

        For Each r In Runs
            Dim tx = r.InnerText
            ' Only runs whose text contains MERGEFORMAT are appended, and text from other runs is
            ' dropped. When the whole instruction sits in one run, that run alone forms the
            ' result.
            If tx IsNot Nothing And tx.Contains("MERGEFORMAT") Then
                sb.Append(tx)
            End If
        Next

        Return sb.ToString
    End Function

End Class
