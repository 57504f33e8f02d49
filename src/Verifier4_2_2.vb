' Checks that a mail-merge field with the expected instruction text sits in the target paragraph.
' The search text depends on the test mode. GetRuns picks the runs between the paragraph's field
' begin and separate characters, and GetRunsText joins their text for an exact comparison with
' AnswerText.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text

Public Class Verifier4_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    'テスト文書の検索文字列(模試)
    Private Const TargetText_Practice As String = " MERGEFIELD 年度 «年度»理事会開催のお知らせ"
    'テスト文書の検索文字列(本番)
    Private Const TargetText_Real As String = " MERGEFIELD 年度 第3期理事会開催のお知らせ"
    Private Const AnswerText As String = " MERGEFIELD 年度 "

    Protected Overrides Function VerifyInner() As Boolean
        Dim targetText As String = ""
        ' The two search strings differ only in the text after the field instruction, so each mode
        ' searches for its own document's wording.
        If TestManager.Instance.CurrentTestContent.TestMode = Zalrovan.Mos.Mos2016.Core.TestMode.Practice Then
            targetText = TargetText_Practice
        Else
            targetText = TargetText_Real
        End If

        'テストの中にある目的の文字列の中にあるフィールド(合成文書の差し込みフィールドをすべて取得する
        Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(targetText, True, False, True)
        If workParagraph Is Nothing Then
            Return False
        End If
        '答え文書の段落を取得する
        Dim answerParagraph As Paragraph = Me.AnswerDocument.GetParagraph(targetText, True, False, True)

        '差し込みフィールドの中にあるRunを取得
        Dim runList As IEnumerable(Of Run) = Me.GetRuns(workParagraph)
        Dim workRunsText As String = Me.GetRunsText(runList)

        '差し込みフィールドの文字列が正解かどうか
        If Not workRunsText.Equals(AnswerText) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Uses the first begin and the first separate field char in the paragraph, so with several
    ''' fields only the first field's instruction runs are returned. For runs [begin, instruction,
    ''' separate, result, end] the indexes are 0 and 2, giving only the run at index 1. Nothing is
    ''' returned when either marker is missing.
    ''' </summary>
    Private Function GetRuns(ByVal targetParagraph As Paragraph) As IEnumerable(Of Run)
        Dim beginIndex As Integer
        Dim separateIndex As Integer

        Dim runs As IEnumerable(Of Run) = targetParagraph.Descendants(Of Run)()
        Dim beginRun As Run = targetParagraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
        If beginRun Is Nothing Then
            Return Nothing
        End If
        beginIndex = runs.IndexOf(beginRun)
        Dim separateRun As Run = targetParagraph.Descendants(Of Run)().FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Separate)
        If separateRun Is Nothing Then
            Return Nothing
        End If
        separateIndex = runs.IndexOf(separateRun)

        Return runs.Where(Function(r) beginIndex < runs.IndexOf(r) AndAlso runs.IndexOf(r) < separateIndex)
    End Function

    Private Function GetRunsText(ByVal Runs As IEnumerable(Of Run)) As String
        ' Runに含まれるテキストを全部結合する
        Dim instrText As StringBuilder = New StringBuilder()
        For Each r As Run In Runs
            ' A run's InnerText includes the text of its field code elements, which is how the
            ' instruction text reaches the comparison.
            Dim runText As String = r.InnerText
            If runText IsNot Nothing Then
                instrText.Append(runText)
            End If
        Next
        Return instrText.ToString()
    End Function
End Class
