' Verifies an index-entry field by comparing the work document with the answer document paragraph
' by paragraph, matched by position. If a work paragraph contains a field with begin and separate
' markers, GetRuns collects the runs between them and GetRunsText joins their text, which must
' equal AnswerText exactly. Every paragraph's full InnerText must also equal its answer
' counterpart.
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText = "メモリーカード"
    ''' <summary>
    ''' The expected field instruction, including its leading and trailing spaces, which the Equals
    ''' comparison does not ignore.
    ''' </summary>
    Private Const AnswerText = " XE ""メモリーカード"" \y ""めもりーかーど"" "

    Protected Overrides Function VerifyInner() As Boolean

        Dim workParagraphs = WorkDocument.GetParagraphs()

        ' Only the work list is null-checked; the answer list is used as is.
        If workParagraphs Is Nothing Then
            Return False
        End If

        Dim answerParagraphs = AnswerDocument.GetParagraphs()

        ' The counts must match so that index i pairs each work paragraph with its answer
        ' paragraph.
        If workParagraphs.Count <> answerParagraphs.Count Then
            Return False
        End If

        For i = 0 To answerParagraphs.Count - 1

            Dim workRuns = workParagraphs(i).Elements(Of Run)
            Dim answerRuns = answerParagraphs(i).Elements(Of Run)

            Dim indexRuns = GetRuns(workParagraphs(i))

            ' A paragraph without both a begin and a separate marker skips the field check but
            ' still gets the full-text comparison.
            If Not indexRuns Is Nothing Then

                Dim runText = GetRunsText(indexRuns)

                '索引項目のテキスト比較
                If Not runText.Equals(AnswerText) Then
                    Return False
                End If

            End If

            '全てのテキスト比較
            If Not workParagraphs(i).InnerText.Equals(answerParagraphs(i).InnerText) Then
                Return False
            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' 索引項目の"Run"取得
    ''' </summary>
    ''' <param name="paragraph"></param>
    ''' <returns></returns>
    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)

        Dim paragraphRuns = paragraph.Descendants(Of Run)
        Dim beginRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)

        If beginRun Is Nothing Then
            Return Nothing
        End If

        Dim beginIndex = paragraphRuns.IndexOf(beginRun)

        Dim separateRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Separate)

        If separateRun Is Nothing Then
            Return Nothing
        End If

        Dim separateIndex = paragraphRuns.IndexOf(separateRun)

        ' If the separate run comes before the begin run, no index satisfies both bounds and the
        ' result is empty.
        Return From r In paragraphRuns Where beginIndex < paragraphRuns.IndexOf(r) AndAlso paragraphRuns.IndexOf(r) < separateIndex

    End Function

    ''' <summary>
    ''' 指定のRun配列からテキスト取得
    ''' </summary>
    ''' <param name="Runs"></param>
    ''' <returns></returns>
    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

        Dim runText As New StringBuilder()

        For Each item In Runs
            Dim t = item.InnerText
            If Not t Is Nothing Then
                runText.Append(t)
            End If
        Next

        Return runText.ToString()

    End Function

End Class
