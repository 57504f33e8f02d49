' Two checks against the answer document. One compares a named paragraph style's definition and
' confirms a target paragraph uses it. The other inspects the paragraph just before a table for
' its field, trailing text and keep-with-next setting.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "文献情報"

    ''' <summary>
    ''' Paragraphs containing this text are located, and the style is checked on the second match.
    ''' </summary>
    Private Const TargetText As String = "出典：文部科学省ホームページ　（http://www.mext.go.jp/）"

    Protected Overrides Function VerifyInner() As Boolean
        Dim workStyle As Style = Me.WorkDocument.GetStyleByName(TargetStyleName)
        If workStyle Is Nothing Then Return False
        ' The answer document is presumed to define the same style name.
        Dim answerStyle As Style = Me.AnswerDocument.GetStyleByName(TargetStyleName)

        If Not IsSameVal_OpenXmlLeafElement(Of BasedOn)(workStyle.BasedOn, answerStyle.BasedOn) Then
            Return False
        End If

        If Not IsSameVal_OpenXmlLeafElement(Of LinkedStyle)(workStyle.LinkedStyle, answerStyle.LinkedStyle) Then
            Return False
        End If

        '優先度
        If Not IsSameVal_OpenXmlLeafElement(Of UIPriority)(workStyle.UIPriority, answerStyle.UIPriority) Then
            Return False
        End If

        '常に表示
        If workStyle.UnhideWhenUsed IsNot Nothing Then
            ' The visibility and quick-style flags are not compared with the answer; any presence
            ' of them on the worked style fails outright.
            Return False
        End If

        'クイックスタイル
        If workStyle.PrimaryStyle IsNot Nothing Then
            Return False
        End If

        ' Run properties are compared as serialized XML, so element and attribute order must match
        ' too, and both styles need run properties.
        If Not workStyle.StyleRunProperties.OuterXml.Equals(answerStyle.StyleRunProperties.OuterXml) Then
            Return False
        End If

        'スタイルが適用されているか
        Dim targetParagraphs As IEnumerable(Of Paragraph) = Me.WorkDocument.GetParagraphs(TargetText, False, False, True)
        ' Index 1 is the second matching paragraph.
        Dim targetPp As ParagraphProperties = targetParagraphs(1).ParagraphProperties

        If targetPp Is Nothing OrElse targetPp.ParagraphStyleId Is Nothing Then Return False

        ' Matched against the style's id, not its display name.
        If Not targetPp.ParagraphStyleId.Val.Value.Equals(workStyle.StyleId.Value) Then
            Return False
        End If

        Return True

    End Function

End Class

Public Class Verifier2_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const AnswerText As String = "：年表"

    Protected Overrides Function VerifyInner() As Boolean
        ' Each side takes the table the helper returns for 2 and steps to the body element just
        ' before it, which must be a paragraph for the conversion to succeed.
        Dim workTable As Table = Me.WorkDocument.GetTables(2)
        Dim workIndex As Integer = Me.WorkDocument.Body.ChildElements.IndexOf(workTable)
        Dim workParagraph As Paragraph = Me.WorkDocument.Body.ChildElements(workIndex - 1)

        Dim answerTable As Table = Me.AnswerDocument.GetTables(2)
        Dim answerIndex As Integer = Me.AnswerDocument.Body.ChildElements.IndexOf(answerTable)
        Dim answerParagraph As Paragraph = Me.AnswerDocument.Body.ChildElements(answerIndex - 1)


        '表の前の リストと表番号は比較
        Dim workSimpleField As SimpleField = workParagraph.Descendants(Of SimpleField).FirstOrDefault
        Dim answerSimpleField As SimpleField = answerParagraph.Descendants(Of SimpleField).FirstOrDefault

        If workSimpleField Is Nothing Then

            Return False

        End If

        ' The field instructions must match, so the number field before the table must be the same
        ' kind.
        If Not Me.IsSameVal_OpenXmlSimpleType(workSimpleField.Instruction, answerSimpleField.Instruction, Nothing) Then
            Return False
        End If

        '表の前の解説文: 年表 末尾をチェック
        Dim workRun As Run = workParagraph.Descendants(Of Run).LastOrDefault
        ' Only the paragraph's last run is compared, so that run's text must equal the expected
        ' suffix exactly, with nothing else in the run.
        If Not workRun.InnerText.Equals(AnswerText) Then
            Return False
        End If

        '表の前の解説文 段落設定:次の段落と分けない を設定されているか、
        Dim workPp As ParagraphProperties = workParagraph.ParagraphProperties
        If workPp Is Nothing Then Return False
        ' Only the presence of keep-with-next is checked, not its value.
        If workPp.KeepNext Is Nothing Then
            Return False
        End If

        Return True

    End Function

End Class
