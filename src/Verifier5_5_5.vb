' Verifies that the MERGEFIELD field code in the work document carries the DBCHAR format switch.
' It finds the paragraph holding the field. GetRuns then selects the instruction runs between the
' field's begin and separate markers. GetRunsText joins their text, and the result must equal
' AnswerText exactly.
Imports System.Text
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_5
   Inherits AbstractWordprocessingDocumentVerifier

   '結合表示されていない場所
   Private Const TargetText As String = " MERGEFIELD  氏名"

   '変換後の内容
   Private Const AnswerText As String = " MERGEFIELD  氏名 \* DBCHAR "

   Protected Overrides Function VerifyInner() As Boolean

      ' The boolean flags are passed to a helper whose matching rules live in the core library; a
      ' Nothing result fails the check.
      Dim WorkParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
      If WorkParagraph Is Nothing Then
         Return False
      End If

      Dim AnswerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)

      '変換は 1 つのランで行われるため、答え側のランを取得する必要はない。
      Dim WorkRuns As IEnumerable(Of Run) = GetRuns(WorkParagraph)
      Dim WorkRunTexts As String = GetRunsText(WorkRuns)

      '変換の結果が正しいかを答と比較
      If WorkRunTexts.Equals(AnswerText) = False Then
         Return False
      End If
      Return True
   End Function

   ' 取得した Run が含まれる段落内の、フィールドコード全体のラン<フィールドコードの開始ランから区切りランまで>
   Private Function GetRuns(ByVal paragraph As Paragraph) As IEnumerable(Of Run)
      ' This is a lazy query that walks the paragraph again each time it is enumerated, including
      ' on every IndexOf call below.
      Dim Runs As IEnumerable(Of Run) = paragraph.Descendants(Of Run)()

      '変換対象のテキストが含まれるかを判定
      Dim WorkBeginRun As Run = _
      paragraph.Descendants(Of Run)(). _
      FirstOrDefault(Function(r) ( _
                                             r.Descendants(Of FieldChar)().FirstOrDefault IsNot Nothing AndAlso _
                                             r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin))

      If WorkBeginRun Is Nothing Then
         Return Nothing
      End If
      Dim WorkBeginRunIndex As Integer = Runs.IndexOf(WorkBeginRun)

      ' 同様にフィールドコードの区切り
      Dim WorkSeparateRun As Run = _
      paragraph.Descendants(Of Run)(). _
      FirstOrDefault(Function(r) ( _
                                   r.Descendants(Of FieldChar)().FirstOrDefault IsNot Nothing AndAlso _
                                   r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Separate))

      If WorkSeparateRun Is Nothing Then
         Return Nothing

      Else
         Dim WorkSeparateRunIndex As Integer = Runs.IndexOf(WorkSeparateRun)
         '開始フィールドコードと区切りフィールドコードの間がフィールドコード全体
         Return Runs.Where(Function(r) ( _
                                                        WorkBeginRunIndex < Runs.IndexOf(r) AndAlso Runs.IndexOf(r) < WorkSeparateRunIndex))
      End If
   End Function
   ' ランの文字列を取得
   Private Function GetRunsText(ByVal Runs As IEnumerable(Of Run)) As String
      Dim runsText As New StringBuilder()
      For Each WorkRun As Run In Runs
         ' A run's InnerText includes its field instruction text, which is where the field code
         ' itself is stored.
         Dim WorkText As String = WorkRun.InnerText
         If WorkText IsNot Nothing Then
            runsText.Append(WorkText)
         End If
      Next
      Return runsText.ToString()
   End Function

End Class
