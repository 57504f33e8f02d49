' Passes only when the work document's paragraph containing the target text holds a field whose
' runs, read between the field's begin and end markers, give exactly the expected instruction and
' displayed text. VerifyInner finds the paragraph, GetRuns cuts out the runs inside the field, and
' GetRunsText joins their text for an exact, case- and space-sensitive comparison.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Const TargetText = "テーマ：ゆとり教育の変遷"
    ''' <summary>
    ''' Expected join of every run between the begin and end markers: the instruction text with its
    ''' leading and padding spaces, immediately followed by the result text, since the
    ''' separate-marker run adds no text.
    ''' </summary>
    Const answerText = " TITLE   \* MERGEFORMAT ゆとり教育の変遷"

    Protected Overrides Function VerifyInner() As Boolean

        Dim answerParagraph As Paragraph
        Dim workParagraph As Paragraph

        workParagraph = WorkDocument.GetParagraph(TargetText, False, True, True)
        If workParagraph Is Nothing Then
            Return False
        End If

        answerParagraph = AnswerDocument.GetParagraph(TargetText, False, True, True)

        Dim runs1 As IEnumerable(Of Run) = workParagraph.Elements(Of Run)()
        Dim runs2 As IEnumerable(Of Run) = answerParagraph.Elements(Of Run)()

        ' GetRuns returns Nothing when the paragraph has no begin or no end field character, and
        ' then the check fails.
        Dim fieldRuns = GetRuns(workParagraph)
        If fieldRuns Is Nothing Then Return False

        If fieldRuns IsNot Nothing AndAlso Not fieldRuns Is Nothing Then

            Dim text = GetRunsText(fieldRuns)
            If text.Equals(answerText) = False Then
                Return False

            End If
        End If

        Return True

    End Function

    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)
        Dim beginIndex As Integer
        Dim iAllRuns = paragraph.Descendants(Of Run)()

        ' Only the first FieldChar of each run is inspected, and the first run whose first marker
        ' is Begin is taken, so only the paragraph's first field is considered.
        Dim iBeginRun = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r)
                                                                           Return Not r.Descendants(Of FieldChar)().FirstOrDefault Is Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin
                                                                       End Function)

        If iBeginRun Is Nothing Then
            Return Nothing
        End If

        beginIndex = iAllRuns.IndexOf(iBeginRun)

        Dim endIndex As Integer
        Dim endRun = paragraph.Descendants(Of Run)().FirstOrDefault(Function(r)
                                                                        Return Not r.Descendants(Of FieldChar)().FirstOrDefault Is Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault.FieldCharType.Value = FieldCharValues.End
                                                                    End Function)

        If endRun Is Nothing Then
            Return Nothing
        End If

        endIndex = iAllRuns.IndexOf(endRun)

        ' Keeps only runs strictly between the two markers, so both marker runs are left out: for
        ' runs text, begin, instr, separate, result, end at positions 0 to 5, positions 2 to 4 are
        ' returned. An end run that comes before the begin run gives an empty result, an empty
        ' string and a failed check.
        Return iAllRuns.Where(Function(r)
                                              Return beginIndex < iAllRuns.IndexOf(r) AndAlso iAllRuns.IndexOf(r) < endIndex
                                          End Function)

    End Function


    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String
        Dim text As New System.Text.StringBuilder
        For Each run In Runs
            Dim runText = run.InnerText
            If runText IsNot Nothing Then
                text.Append(runText)
            End If

        Next

        Return text.toString

    End Function

End Class
