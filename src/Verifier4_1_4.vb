' Checks an index task with three conditions. The first paragraph containing the search word must
' hold exactly the expected XE index-entry field code, and the second such paragraph must not. The
' index generated after the heading paragraph must list the same entries as the answer document.
' GetFieldCodeText joins a paragraph's field code text for the entry comparison.
' GetSakuinParagraphs collects the run of index entry paragraphs from both documents, and their
' texts are then compared in order.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text

Public Class Verifier4_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    '検索するテキスト
    Private Const TargetText As String = "シャーベット"
    '索引登録に成功している場合となるテキスト
    Private Const AnswerText As String = " XE ""シャーベット"" \y ""しゃーべっと"" "
    '検索するテキスト
    Private Const SakuinText As String = "用語索引"

    Protected Overrides Function VerifyInner() As Boolean

        '本文を検索
        Dim paragraphs As IEnumerable(Of Paragraph) = Me.WorkDocument.GetParagraphs(TargetText, True, False, True)
        If paragraphs Is Nothing Then
            Return False
        End If

        '本文中の索引項目にこれがはいっているか確認
        If Not AnswerText.Equals(Me.GetFieldCodeText(paragraphs(0))) Then
            Return False
        End If
        ' Marking the second occurrence with the same entry fails, so only one of the two
        ' paragraphs may carry it.
        If AnswerText.Equals(Me.GetFieldCodeText(paragraphs(1))) Then
            Return False
        End If

        '用語集のParagraphを取得する
        Dim sakuinParagraph As Paragraph = Me.WorkDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)()
        Dim answerSakuinParagraph As Paragraph = Me.AnswerDocument.GetParagraph(SakuinText, False, False, True).NextSibling(Of Paragraph)()

        If sakuinParagraph Is Nothing Then
            Return False
        End If

        Dim workParagraphs As IEnumerable(Of Paragraph) = Me.GetSakuinParagraphs(sakuinParagraph)
        Dim answerParagraphs As IEnumerable(Of Paragraph) = Me.GetSakuinParagraphs(answerSakuinParagraph)

        If workParagraphs.Count = 0 Then
            Return False
        End If

        '索引項目の数が一致しているか確認
        If Not (workParagraphs.Count = answerParagraphs.Count) Then
            Return False
        End If

        ' Entries are compared pairwise by position, so the same entries in a different order
        ' fail.
        For index As Integer = 0 To workParagraphs.Count - 1
            Dim workParagraph As Paragraph = workParagraphs(index)
            Dim answerParagraph As Paragraph = answerParagraphs(index)

            If Not String.Equals(Me.GetText(workParagraph), Me.GetText(answerParagraph)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 指定した段落に含まれるフィールドコードのテキストを取得する
    ''' </summary>
    Private Function GetFieldCodeText(ByVal targetParagraph As Paragraph) As String
        Dim fieldCodeText As StringBuilder = New StringBuilder()
        ' Only the paragraph's direct child runs are read, and only the first field code element
        ' of each, so runs nested inside other elements are skipped.
        For Each runItem As Run In targetParagraph.Elements(Of Run)
            If runItem.GetFirstChild(Of FieldCode)() IsNot Nothing Then
                fieldCodeText.Append(runItem.GetFirstChild(Of FieldCode)().Text)
            End If
        Next
        Return fieldCodeText.ToString()
    End Function
    ''' <summary>
    ''' 指定した段落に続く索引項目のParagraphを取得する
    ''' </summary>
    Private Function GetSakuinParagraphs(ByVal startParagraph As Paragraph) As IEnumerable(Of Paragraph)
        Dim returnList As List(Of Paragraph) = New List(Of Paragraph)
        Dim nextPara As Paragraph = startParagraph
        nextPara = nextPara.NextSibling(Of Paragraph)
        ' Textを含み、終了のFieldCharではない Paragraph の間、索引項目リストに追加する
        While nextPara IsNot Nothing AndAlso Not (nextPara.Descendants(Of Text).FirstOrDefault() Is Nothing OrElse (nextPara.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso nextPara.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.[End]))
            returnList.Add(nextPara)

            nextPara = nextPara.NextSibling(Of Paragraph)
        End While

        Return returnList
    End Function

    Private Shadows Function IsSameTabs(ByVal work As Tabs, ByVal answer As Tabs) As Boolean
        If work Is Nothing AndAlso answer Is Nothing Then
            Return True
        End If
        If work Is Nothing OrElse answer Is Nothing Then
            Return False
        End If

        Dim workTabStopList As IEnumerable(Of TabStop) = work.Elements(Of TabStop)()
        Dim answerTabStopList As IEnumerable(Of TabStop) = answer.Elements(Of TabStop)()

        If workTabStopList.Count <> answerTabStopList.Count Then
            Return False
        End If

        For i As Integer = 0 To workTabStopList.Count - 1 Step 1
            Dim workTabStop As TabStop = workTabStopList(i)
            Dim answerTabStop As TabStop = answerTabStopList(i)

            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopValues))(workTabStop.Val, answerTabStop.Val, Nothing) Then
                Return False
            End If
            If Not IsSameVal_OpenXmlSimpleType(Of EnumValue(Of TabStopLeaderCharValues))(workTabStop.Leader, answerTabStop.Leader, Nothing) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
