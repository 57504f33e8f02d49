' Collects each run whose first text element holds a passage in 『』 brackets, either inside one run
' or spread from a run that starts with 『 to a run that ends with 』. Passes only if at least one
' such run exists and every collected run has both a bold and an italic element. Runs with no text
' element are skipped and do not end a span.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml
Imports System
Imports System.Text.RegularExpressions

''' <summary>
''' 指定された文字列に 斜体 や 太字 が設定できることを検証します
''' </summary>
Public Class Verifier3_5_3 : Inherits AbstractWordprocessingDocumentVerifier

  ''' <summary>
  ''' SingleFormat matches a bracket pair anywhere in the text, while StartFormat and EndFormat are
  ''' anchored: a run must begin with 『 to open a span or end with 』 to close one.
  ''' </summary>
  Private Const SingleFormat As String = "『.*』"
  Private Const StartFormat As String = "^『"
  Private Const EndFormat As String = "』$"
  ''' <summary>
  ''' 検証の本体を実行します。
  ''' </summary>
  ''' <returns>検証結果がOKの場合に true、検証結果がNGの場合は false を返します。</returns>
  Protected Overrides Function VerifyInner() As Boolean

    Dim quotedRuns As New List(Of Run)
    Dim inQuote As Boolean = False
    For Each run In WorkDocument.Document.MainDocumentPart.Document.Descendants(Of Run)()
      Dim firstText = run.Elements(Of Text)().FirstOrDefault
      If firstText Is Nothing Then
        Continue For
      End If

      ' This test comes first, so a run holding both brackets never opens a span.
      If Regex.IsMatch(firstText.Text, SingleFormat) Then
        quotedRuns.Add(run)
      ElseIf Regex.IsMatch(firstText.Text, StartFormat) Then
        inQuote = True
        quotedRuns.Add(run)
      ElseIf inQuote Then
        If Regex.IsMatch(firstText.Text, EndFormat) Then
          inQuote = False
        End If
        quotedRuns.Add(run)
      End If

    Next
    If quotedRuns.Count = 0 Then
      Return False
    End If

    For Each objRun In quotedRuns
      Dim runProperty = objRun.RunProperties
      If runProperty Is Nothing Then
        Return False
      End If

      If runProperty.Bold Is Nothing Then
        Return False
      End If

      If runProperty.Italic Is Nothing Then
        Return False
      End If
    Next
    Return True

  End Function

End Class
