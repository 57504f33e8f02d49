' Checks a CREATEDATE field in the paragraph containing 発行日. GetRuns picks the runs between the
' field's begin and separate characters, and GetFieldCodeText joins their field-code text. The
' result must equal one of two accepted format strings exactly, spaces included. GetRunTextIndex
' then compares where CREATEDATE and 発行日 appear among the paragraph's runs.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.Text

Public Class Verifier3_2_2
  Inherits AbstractWordprocessingDocumentVerifier

  Private Const TargetText1 As String = "発行日"
  Private Const TargetText2 As String = "CREATEDATE"
  ' フィールドコードの入力形式は二つあります。
  Private Const AnswerText1 As String = " CREATEDATE  \@ ""yyyy'年'M'月'""  \* MERGEFORMAT "
  Private Const AnswerText2 As String = " CREATEDATE  \@ ""yyyy年M月""  \* MERGEFORMAT "

  Protected Overrides Function VerifyInner() As Boolean

    Dim wtp = WorkDocument.GetParagraph(TargetText1, True, False, True)
    Dim atp = AnswerDocument.GetParagraph(TargetText1, True, False, True)
    If wtp Is Nothing Then
      Return False
    End If

    Dim wru As IEnumerable(Of Run) = Me.GetRuns(wtp)
    ' Nothing means no run's first field character is a begin, or none is a separate, so there is
    ' no field code to read.
    If wru Is Nothing Then
      Return False
    End If
    Dim wfc As String = Me.GetFieldCodeText(wru)

    ' The two constants differ only in whether 年 and 月 are quoted inside the date picture.
    If (wfc.Equals(AnswerText1) Or wfc.Equals(AnswerText2)) = False Then
      Return False
    End If

    Dim wrtiText2 As Integer
    ' Both indexes are run positions in the whole paragraph, so the field must come after the
    ' text 発行日.
    wrtiText2 = Me.GetRunTextIndex(wtp.Descendants(Of Run)(), TargetText2)
    Dim wrtiText1 As Integer
    wrtiText1 = Me.GetRunTextIndex(wtp.Descendants(Of Run)(), TargetText1)

    If wrtiText2 < wrtiText1 Then
      Return False
    End If

    Return True

  End Function

  ''' <summary>引数の段落からフィールドコードに属するRunをIEnumerable(Of Run)で返却します。</summary>
  Private Function GetRuns(ByVal paragraph As Paragraph) As IEnumerable(Of Run)

    Dim Runs As IEnumerable(Of Run) = paragraph.Descendants(Of Run)()

    ' Both markers are the first matching runs in the paragraph, so with several fields only the
    ' first begin and the first separate are used.
    Dim before_start As Run = paragraph.Descendants(Of Run)().FirstOrDefault(
        Function(r As Run) r.Descendants(Of FieldChar)().FirstOrDefault IsNot Nothing AndAlso
                           r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin)
    If before_start Is Nothing Then
      Return Nothing
    End If

    Dim index_bf_start As Integer = Runs.IndexOf(before_start)

    Dim before_separate As Run = paragraph.Descendants(Of Run)().FirstOrDefault(
        Function(r As Run) r.Descendants(Of FieldChar)().FirstOrDefault IsNot Nothing AndAlso
                           r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Separate)
    If before_separate Is Nothing Then
      Return Nothing
    End If

    Dim index_bf_separate As Integer = Runs.IndexOf(before_separate)

    ' Only runs strictly between the two markers are returned; for example, begin at 1 and
    ' separate at 4 gives runs 2 and 3.
    Return Runs.Where(
        Function(r As Run) index_bf_start < Runs.IndexOf(r) AndAlso
                           Runs.IndexOf(r) < index_bf_separate)

  End Function

  Private Function GetFieldCodeText(ByVal Runs As IEnumerable(Of Run)) As String

    Dim FieldCodeText As New StringBuilder()

    ' Word can split one instruction over several runs, so the pieces are appended in run order to
    ' rebuild the whole code.
    For Each r As Run In Runs

      ' FieldCodeのテキストを読み取ります。
      For Each code As FieldCode In r.Descendants(Of FieldCode)()

        Dim t As String = code.InnerText
        If t IsNot Nothing Then
          FieldCodeText.Append(t)
        End If

      Next

    Next

    Return FieldCodeText.ToString()

  End Function

  ''' <summary>
  ''' Counts the runs before the first one containing the text, starting from -1, so a match in run
  ''' 0 gives -1 and a match in run 3 gives 2; with no match the result is the run count minus one.
  ''' </summary>
  Private Function GetRunTextIndex(ByVal Runs As IEnumerable(Of Run), ByVal TargetText As String) As Integer

    Dim index As Integer = -1

    For Each r As Run In Runs

      If r.InnerText.Contains(TargetText) = True Then
        Exit For
      End If

      index = index + 1

    Next

    Return index

  End Function

End Class
