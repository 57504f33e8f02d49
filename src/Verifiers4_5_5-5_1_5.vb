' Each class checks one exercise in a Word task by reading the work document through Open XML.
' Most classes also compare it with an answer document. VerifyInner returns False at the first
' failed condition and True only after every check passes. The classes share no state; they use
' only the inherited WorkDocument, AnswerDocument, GetParagraph, GetStyleByName and IsSameVal
' helpers. The checks cover a comment anchored on one run, a pasted paragraph's formatting, a
' linked embedded object, default font settings together with the Normal template, a character
' style applied to one phrase, and symbol-width replacements in four lines.
Imports Zalrovan.Mos.Mos2016.Core

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml.Vml.Office
Imports System.Windows.Forms


''' <summary>
''' [4.5.5] コメントの挿入
''' </summary>
Public Class Verifier4_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Text that finds the paragraph just before the one that must carry the comment.
    ''' </summary>
    Private Const TargetBeforeText As String = "証券コード：ｘｘｘｘ"

    ''' <summary>
    ''' The comment's anchor run must hold exactly this text.
    ''' </summary>
    Private Const TargetRunText As String = "平成ｘｘ年５月３０日"

    Protected Overrides Function VerifyInner() As Boolean

        Dim commentsPart As WordprocessingCommentsPart = Me.WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart

        ' Count counts the child elements of the comments root, so there must be exactly one
        ' comment; zero comments, or two or more, fail.
        If commentsPart Is Nothing OrElse commentsPart.Comments.Count <> 1 Then Return False

        ' Only the first paragraph of each document's first comment is compared, so any later
        ' paragraphs in the comment text are ignored.
        Dim basedParagraph As Paragraph = commentsPart.Comments.FirstOrDefault.Elements(Of Paragraph).First

        Dim answerCommentsPart As WordprocessingCommentsPart = Me.AnswerDocument.Document.MainDocumentPart.WordprocessingCommentsPart
        Dim answerBasedParagraph As Paragraph = answerCommentsPart.Comments.FirstOrDefault.Elements(Of Paragraph).First

        If basedParagraph.InnerText <> answerBasedParagraph.InnerText Then Return False

        Dim workComment As Comment = commentsPart.Comments.Descendants(Of Comment).FirstOrDefault
        Dim answerComment As Comment = answerCommentsPart.Comments.Descendants(Of Comment).FirstOrDefault
        ' The search for the markers and the run is limited to the element right after the
        ' paragraph that contains TargetBeforeText.
        Dim targetParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetBeforeText, False, True, True).NextSibling

        ' The comment range start, the range end and the reference mark must all be inside that
        ' paragraph; if any one is missing, the check fails.
        Dim rangeStart As CommentRangeStart = targetParagraph.Descendants(Of CommentRangeStart).FirstOrDefault
        If rangeStart Is Nothing Then Return False

        Dim rangeEnd As CommentRangeEnd = targetParagraph.Descendants(Of CommentRangeEnd).FirstOrDefault
        If rangeEnd Is Nothing Then Return False

        Dim referenceMark As CommentReference = targetParagraph.Descendants(Of CommentReference).FirstOrDefault
        If referenceMark Is Nothing Then Return False

        ' Descendants also reaches runs nested in containers. A run passes only if its whole text
        ' equals TargetRunText, so text split across several runs does not match.
        Dim targetRuns = targetParagraph.Descendants(Of Run)
        For Each targetRun In targetRuns
            If targetRun.InnerText.Equals(TargetRunText) Then
                Return True
            End If
        Next

        Return False

    End Function

End Class



''' <summary>
''' [5.1.1]
''' </summary>
Public Class Verifier5_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const BeforeParagraphText As String = "食物摂取の目安となる「○○kcal」（キロカロリー）という単位は、たんぱく質、脂質、糖質の3大栄要素のエネルギー総量を指します。"
    Private Const TargetParagraphText As String = "一日に必要なカロリー量は、年齢、性別、生活パターンによって異なりますが、ここでは割り出し方の一例を紹介します。"

    Private Const TargetPasteText As String = "一日に必要なカロリー量を計算する"
    Private Const TargetPasteBeforeParagraphText As String = "生活パターンから体重1kgあたりに必要なカロリー値を確認する"

    Protected Overrides Function VerifyInner() As Boolean

        ' The paragraph after BeforeParagraphText must still read exactly TargetParagraphText, or
        ' the check fails.
        Dim targetParagraph As Paragraph = Me.WorkDocument.GetParagraph(BeforeParagraphText, False, False, True).NextSibling(Of Paragraph)
        If targetParagraph.InnerText.Equals(TargetParagraphText) = False Then Return False

        Dim targetPasteBefore As Paragraph = Me.WorkDocument.GetParagraph(TargetPasteBeforeParagraphText, False, False, True)
        Dim targetPaste As Paragraph = targetPasteBefore.NextSibling(Of Paragraph)

        If targetPaste.InnerText.Equals(TargetPasteText) = False Then Return False
        ' The pasted paragraph must use the same paragraph style id as the paragraph just before
        ' it.
        If Me.IsSameVal_OpenXmlSimpleType(targetPasteBefore.ParagraphProperties.ParagraphStyleId.Val, targetPaste.ParagraphProperties.ParagraphStyleId.Val) = False Then Return False

        ' Every run of the pasted paragraph is checked, not just the first. A paragraph with no
        ' runs skips the loop and passes.
        Dim targetRuns = targetPaste.Descendants(Of Run)
        For Each targetRun In targetRuns

            Dim props As RunProperties = targetRun.RunProperties

            If props.Bold Is Nothing Then  '「太字」ではない
                Return False
            End If
            ' The size is compared as a string, so each run must carry the value "24" exactly.
            If props.FontSize.Val.Value.Equals("24") = False Then Return False

        Next

        Return True

    End Function

End Class

''' <summary>
''' [5.1.2] リンク貼り付けされたオブジェクトの確認
''' </summary>
Public Class Verifier5_1_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const AfterParagraphText1 As String = "● カロリー値"
    Private Const AfterParagraphText2 As String = "●カロリー値"

    Protected Overrides Function VerifyInner() As Boolean

        Dim AfterParagraphText As String = ""
        Dim AnswerAfterParagraphText As String = ""

        ' The mode only decides whether a space follows the bullet in the heading text; the work
        ' and answer documents are searched with the same string.
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Test Then
            AfterParagraphText = AfterParagraphText1
            AnswerAfterParagraphText = AfterParagraphText1
        Else
            AfterParagraphText = AfterParagraphText2
            AnswerAfterParagraphText = AfterParagraphText2
        End If

        Dim targetParagraphBefore As Paragraph = Me.WorkDocument.GetParagraph(AfterParagraphText, True, True, True)

        Dim answerParagraphBefore As Paragraph = Me.AnswerDocument.GetParagraph(AnswerAfterParagraphText, True, True, True)

        ' The object is expected in the paragraph right after the heading. If the heading has no
        ' following paragraph, the check fails.
        Dim targetParagraph As Paragraph = Me.WorkDocument.GetParagraph(AfterParagraphText, True, True, True).NextSibling(Of Paragraph)

        If targetParagraph Is Nothing Then
            Return False
        End If

        Dim answerParagraph As Paragraph = Me.AnswerDocument.GetParagraph(AnswerAfterParagraphText, True, True, True).NextSibling(Of Paragraph)

        ' LastOrDefault takes the last embedded object in the paragraph, so when there are
        ' several, only the last one is checked.
        Dim obj As EmbeddedObject = targetParagraph.Descendants(Of EmbeddedObject).LastOrDefault
        If obj Is Nothing Then
            Return False
        End If
        Dim answerObj As EmbeddedObject = answerParagraph.Descendants(Of EmbeddedObject).LastOrDefault

        ' LinkType, LockedField and FieldCodes come from the VML Office namespace inside the
        ' object. Each must exist in the work object, and its text must equal the answer's.
        Dim workLinkType As LinkType = obj.Descendants(Of LinkType).LastOrDefault

        If workLinkType Is Nothing Then
            Return False
        End If
        Dim answerLinkType As LinkType = answerObj.Descendants(Of LinkType).LastOrDefault
        If Not workLinkType.Text.Equals(answerLinkType.Text) Then
            Return False
        End If

        Dim workLockedField As LockedField = obj.Descendants(Of LockedField).LastOrDefault
        If workLockedField Is Nothing Then
            Return False
        End If
        Dim answerLockedField As LockedField = answerObj.Descendants(Of LockedField).LastOrDefault
        If Not workLockedField.Text.Equals(answerLockedField.Text) Then
            Return False
        End If

        Dim workFieldCodes As FieldCodes = obj.Descendants(Of FieldCodes).LastOrDefault
        If workFieldCodes Is Nothing Then
            Return False
        End If
        Dim answerFieldCodes As FieldCodes = answerObj.Descendants(Of FieldCodes).LastOrDefault
        If Not workFieldCodes.Text.Equals(answerFieldCodes.Text) Then
            Return False
        End If

        Dim objFormulas = obj.Descendants(Of Formula)
        If objFormulas Is Nothing Then
            Return False
        End If

        ' The formula counts must match first, so the loop below can compare the two lists by
        ' position.
        Dim answerFormulas = answerObj.Descendants(Of Formula)
        If objFormulas.Count <> answerFormulas.Count Then
            Return False
        End If

        ' Formulas are compared index by index, so order matters. For example, three formulas are
        ' compared pairwise at indexes 0, 1 and 2.
        Dim cnt As Integer = answerFormulas.Count - 1
        For i As Integer = 0 To cnt
            If Me.IsSameVal_OpenXmlLeafElement(objFormulas.ElementAtOrDefault(i), answerFormulas.ElementAtOrDefault(i)) = False Then
                Return False
            End If
        Next

        Return True

    End Function

End Class

''' <summary>
''' [5.1.3] 既定フォントの設定
''' </summary>
Public Class Verifier5_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly TargetStyleNames As New List(Of String)(
        {"heading 1", "heading 2"})

    Protected Overrides Function VerifyInner() As Boolean

        Dim workStyles As Styles = Me.WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim workDefault As DocDefaults = workStyles.DocDefaults
        Dim workDefRunProp As RunPropertiesDefault = workDefault.RunPropertiesDefault
        ' The work document must declare default run properties, and its base style must not set
        ' an explicit East Asian font.
        If workDefRunProp Is Nothing Then
            Return False
        End If

        Dim workDefBaseStyle As RunPropertiesBaseStyle = workDefRunProp.RunPropertiesBaseStyle
        If workDefBaseStyle.RunFonts.EastAsia IsNot Nothing Then
            Return False
        End If

        Dim ansStyles As Styles = Me.AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles
        Dim ansDefault As DocDefaults = ansStyles.DocDefaults
        Dim ansDefRunProp As RunPropertiesDefault = ansDefault.RunPropertiesDefault
        Dim ansDefBaseStyle As RunPropertiesBaseStyle = ansDefRunProp.RunPropertiesBaseStyle

        ' The default run's theme colour, tint, colour value and size must each equal the
        ' answer's, and italic must be absent.
        If Me.IsSameVal_OpenXmlSimpleType(workDefBaseStyle.RunFonts.EastAsia, ansDefBaseStyle.RunFonts.EastAsia) = False Then
            Return False
        End If
        If Me.IsSameVal_OpenXmlSimpleType(workDefBaseStyle.Color.ThemeColor, ansDefBaseStyle.Color.ThemeColor) = False Then
            Return False
        End If
        If Me.IsSameVal_OpenXmlSimpleType(workDefBaseStyle.Color.ThemeTint, ansDefBaseStyle.Color.ThemeTint) = False Then
            Return False
        End If
        If Me.IsSameVal_OpenXmlSimpleType(workDefBaseStyle.Color.Val, ansDefBaseStyle.Color.Val) = False Then
            Return False
        End If
        If Me.IsSameVal_OpenXmlSimpleType(workDefBaseStyle.FontSize.Val, ansDefBaseStyle.FontSize.Val) = False Then
            Return False
        End If
        If workDefBaseStyle.Italic IsNot Nothing Then
            Return False
        End If

        ' The Normal template file must exist. It is opened read-only and disposed when the Using
        ' block ends.
        If SettingsWorkerBase.GetNormalDotmInfo.Exists = False Then Return False

        Using normalDoc As WordprocessingDocument = WordprocessingDocument.Open(SettingsWorkerBase.GetNormalDotmInfo.FullName, False)
            If normalDoc Is Nothing Then
                Return False
            End If

            If normalDoc.MainDocumentPart Is Nothing Then
                Return False
            End If

            Dim normalStyles As Styles = normalDoc.MainDocumentPart.StyleDefinitionsPart.Styles
            Dim normalDefault As DocDefaults = normalStyles.DocDefaults
            Dim normalDefRunProp As RunPropertiesDefault = normalDefault.RunPropertiesDefault
            Dim normalDefBaseStyle As RunPropertiesBaseStyle = normalDefRunProp.RunPropertiesBaseStyle

            ' The template's default run must set no colour. A size of "21" or a complex-script
            ' size of "22" fails, while sizes that are absent pass.
            If normalDefBaseStyle.Color IsNot Nothing Then
                Return False
            End If
            If normalDefBaseStyle.FontSize IsNot Nothing Then
                If normalDefBaseStyle.FontSize.Val.Value.Equals("21") Then
                    Return False
                End If
            End If
            If normalDefBaseStyle.FontSizeComplexScript IsNot Nothing Then
                If normalDefBaseStyle.FontSizeComplexScript.Val.Value.Equals("22") Then
                    Return False
                End If
            End If
        End Using

        ' The heading 1 and heading 2 styles are looked up by name, and each one's font size must
        ' equal the answer's.
        Dim target As Style
        For Each t As String In TargetStyleNames

            target = Me.WorkDocument.GetStyleByName(t)
            If target Is Nothing Then
                Return False
            End If

            Dim targetAnswer As Style = Me.AnswerDocument.GetStyleByName(t)

            If Me.IsSameVal_OpenXmlSimpleType(target.StyleRunProperties.FontSize.Val, targetAnswer.StyleRunProperties.FontSize.Val) = False Then
                Return False
            End If

        Next

        Return True

    End Function

End Class

''' <summary>
''' [5.1.4] 文字スタイルの設定
''' </summary>
Public Class Verifier5_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "重要フレーズ"
    Private Const TargetText As String = "3つの大きな働き"

    Protected Overrides Function VerifyInner() As Boolean

        Dim target As Style = Me.WorkDocument.GetStyleByName(TargetStyleName)

        If target Is Nothing Then
            Return False
        End If

        Dim answer As Style = Me.AnswerDocument.GetStyleByName(TargetStyleName)

        ' BasedOn, LinkedStyle and UIPriority must match the answer. UnhideWhenUsed must be
        ' absent. PrimaryStyle must be present with no Val attribute.
        If Me.IsSameVal_OpenXmlLeafElement(Of BasedOn)(target.BasedOn, answer.BasedOn) = False Then
            Return False
        ElseIf Me.IsSameVal_OpenXmlLeafElement(Of LinkedStyle)(target.LinkedStyle, answer.LinkedStyle) = False Then
            Return False
        ElseIf Me.IsSameVal_OpenXmlLeafElement(Of UIPriority)(target.UIPriority, answer.UIPriority) = False Then
            Return False
        ElseIf target.UnhideWhenUsed IsNot Nothing Then
            Return False
        ElseIf target.PrimaryStyle Is Nothing OrElse target.PrimaryStyle.Val IsNot Nothing Then
            Return False
        ElseIf target.StyleRunProperties.OuterXml.Equals(answer.StyleRunProperties.OuterXml) = False Then
            Return False
        End If

        Dim targetRuns = Me.WorkDocument.GetParagraph(TargetText, True, False, True).Descendants(Of Run)

        Dim rtn As Boolean = False

        ' Runs are walked in document order. A run before the phrase that already uses the style
        ' fails at once. For example, runs "x" (styled) then the phrase give False, while an
        ' unstyled "x" followed by a styled phrase gives True.
        For Each r As Run In targetRuns

            If r.InnerText.Equals(TargetText) Then
                ' The null-conditional passes Nothing when the matching run has no run style.
                Dim rStyle = r.Descendants(Of RunStyle).FirstOrDefault
                rtn = Me.IsSameVal_OpenXmlSimpleType(rStyle?.Val, target.StyleId)
                Exit For
            End If

            Dim rs As RunStyle = r.Descendants(Of RunStyle).FirstOrDefault
            If rs IsNot Nothing Then
                If Me.IsSameVal_OpenXmlSimpleType(rs.Val, target.StyleId) Then
                    Return False
                End If
            End If
        Next

        ' If no run's whole text equals TargetText, rtn stays False.
        Return rtn

    End Function

End Class
''' <summary>
''' [5.1.5]
''' </summary>
Public Class Verifier5_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Both lists hold the same four lines. The first uses half-width "=" and "=&gt;" with spaces;
    ''' the second uses full-width "＝" and "＝＞".
    ''' </summary>
    Private Shared ReadOnly TargetTexts1 As New List(Of String)({"● 標準体重の計算 => 身長（m）×身長（m）×22=標準体重", "● 必要なカロリー数の計算 =>標準体重×カロリー値=一日に必要なカロリー", "● カロリー値", "63.58 × 25～30 =1590～1907Kcalが必要ということになります。"})
    Private Shared ReadOnly TargetTexts2 As New List(Of String)({"●標準体重の計算＝＞身長（m）×身長（m）×22＝標準体重", "●必要なカロリー数の計算＝＞標準体重×カロリー値＝一日に必要なカロリー", "●カロリー値", "63.58×25～30＝1590～1907Kcalが必要ということになります。"})

    Protected Overrides Function VerifyInner() As Boolean

        ' No paragraph matching any line of the first form may remain in the work document.
        For Each rWork As String In TargetTexts1
            Dim par As Paragraph = Me.WorkDocument.GetParagraph(rWork, True, False, True)
            If par IsNot Nothing Then
                Return False
            End If
        Next

        ' Every line of the second form must be found in the work document.
        For Each rAns As String In TargetTexts2
            Dim par As Paragraph = Me.WorkDocument.GetParagraph(rAns, True, False, True)
            If par Is Nothing Then
                Return False
            End If
        Next

        Return True

    End Function

End Class
