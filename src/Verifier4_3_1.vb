' Checks that a paragraph's DATE field instruction matches an expected string exactly. VerifyInner
' locates the paragraph by TargetText. GetRuns picks the runs lying strictly between the first
' field Begin and End characters. GetFieldCodeText joins the FieldCode text of those runs so it
' can be compared with AnswerText, which makes the result independent of how the instruction is
' split across runs.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' TargetText is the lookup text given to GetParagraph: the paragraph's visible label followed
    ''' by the field instruction text.
    ''' </summary>
    Private Const TargetText As String = "アンケート回答日： DATE  \@ ""MM/d/yyyy""  \* MERGEFORMAT "
    ''' <summary>
    ''' AnswerText keeps the leading and trailing spaces of the instruction, because the comparison
    ''' below is an exact Equals on the joined field code text.
    ''' </summary>
    Private Const AnswerText As String = " DATE  \@ ""MM/d/yyyy""  \* MERGEFORMAT "

    ''' <summary>
    ''' 文書の検証メソッドです.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetText, True, False, True)
        Dim ansParagraph As Paragraph = Me.AnswerDocument.GetParagraph(TargetText, True, False, True)
        Dim workRuns As IEnumerable(Of Run) = Me.GetRuns(workParagraph)
        '文字列に変換して比較する
        Dim workFieldCode As String = Me.GetFieldCodeText(workRuns)
        ' Example: an instruction stored in two runs as " DATE  \@ " and ""MM/d/yyyy""  \*
        ' MERGEFORMAT " is joined into one string before this comparison, so it matches
        ' AnswerText.
        If Not workFieldCode.Equals(AnswerText) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' 段落に含まれる各ランを列挙する
    ''' </summary>
    ''' <param name="targetParagraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRuns(targetParagraph As Paragraph) As IEnumerable(Of Run)

        ' Word 側を考慮し、段落に含まれる全てのランを列挙
        Dim fieldCharStartIndex As Integer
        ' Positions below come from IndexOf over this same run sequence, in document order.
        Dim runs As IEnumerable(Of Run) = targetParagraph.Descendants(Of Run)()

        ' The Begin run is the first run whose first FieldChar is of type Begin, so only the first
        ' field in the paragraph is considered; Nothing is returned when there is none.
        Dim startRun = targetParagraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
        If startRun Is Nothing Then Return Nothing
        fieldCharStartIndex = runs.IndexOf(startRun)

        Dim fieldCharEndIndex As Integer
        ' The End run is likewise the first run whose first FieldChar is of type End, taken in
        ' document order.
        Dim endRun = targetParagraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault().FieldCharType.Value = FieldCharValues.End)
        If endRun Is Nothing Then Return Nothing
        fieldCharEndIndex = runs.IndexOf(endRun)

        ' FieldChar.Begin から FieldChar.End の範囲を対象
        Dim fieldCodeRuns = runs.Where(Function(r) fieldCharStartIndex < runs.IndexOf(r) AndAlso runs.IndexOf(r) < fieldCharEndIndex)

        Return fieldCodeRuns
    End Function

    ''' <summary>
    ''' ラン内のフィールドコードを文字列に変換する
    ''' </summary>
    ''' <param name="Runs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFieldCodeText(Runs As IEnumerable(Of Run)) As String

        Dim fieldCodeText As New StringBuilder()

        For Each workRun As Run In Runs
            ' Only FieldCode elements add text, so field characters and result text in the
            ' selected runs contribute nothing; null text is skipped.
            For Each fieldCodeElement As FieldCode In workRun.Descendants(Of FieldCode)()
                Dim t = fieldCodeElement.InnerText
                If t IsNot Nothing Then
                    fieldCodeText.Append(t)
                End If
            Next
        Next

        Return fieldCodeText.ToString()
    End Function

End Class
