' Requires the work document to have document protection, then checks its latent style exceptions,
' its protection settings and the font sizes of one target paragraph against the answer document.
' A latent entry found in both documents must have a locked attribute with a value when its name
' is in the fixed list, and must have none otherwise. "Balloon Text" follows the list rule only in
' the Ver_1000 test mode. Enforcement and formatting must equal the answer's, while the override,
' theme lock, style set lock and edit settings must be absent.
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.CustomProperties
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 特定の範囲の文書を保護できることを検証します
''' </summary>
Public Class Verifier3_5_6 : Inherits AbstractWordprocessingDocumentVerifier

  Private Const TargetText As String = "手軽に始めるガーデニング"

  ''' <summary>
  ''' 検証の本体を実行します。
  ''' </summary>
  ''' <returns>検証結果がOKの場合に true、検証結果がNGの場合は false を返します。</returns>
  Protected Overrides Function VerifyInner() As Boolean

    Dim workProtection = WorkDocument.Settings.DocumentProtection
    If workProtection Is Nothing Then
      Return False
    End If

    Dim answerProtection = AnswerDocument.Settings.DocumentProtection

    Dim styles = WorkDocument.StyleDefinitionsPart.Styles
    Dim answerStyles = AnswerDocument.StyleDefinitionsPart.Styles
    Dim latents = styles.LatentStyles.Descendants(Of LatentStyleExceptionInfo)()
    Dim answerLatents = answerStyles.LatentStyles.Descendants(Of LatentStyleExceptionInfo)()
    ' Entries missing from the answer's latent styles are skipped, so only names both documents
    ' share are checked.
    For index = 0 To latents.Count - 1
      Dim latentName As String = CStr(latents(index).Name)
      Dim answerLatent = answerLatents.Where(Function(n) latentName.Equals(CStr(n.Name))).FirstOrDefault()
      If answerLatent Is Nothing Then
        Continue For
      End If

      Select Case latentName
        Case "Normal",
          "heading 1",
          "heading 2",
          "index 1",
          "index 2",
          "index 3",
          "index 4",
          "index 5",
          "index 6",
          "index 7",
          "index 8",
          "index 9",
          "header",
          "footer",
          "index heading",
          "caption",
          "table of figures",
          "Default Paragraph Font",
          "Hyperlink",
          "HTML Top of Form",
          "HTML Bottom of Form",
          "Normal Table",
          "No List",
          "Table Grid",
          "Revision",
          "List Paragraph",
          "Subtle Emphasis"
          ' Locked must be present and hold a value. Whether that value is on or off is not
          ' compared.
          If latents(index).Locked Is Nothing OrElse Not latents(index).Locked.HasValue Then
            Return False
          End If
        Case "Balloon Text"
          ' The rule for this entry depends on the current test mode, read from the shared
          ' TestManager instance.
          If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Ver_1000 Then
            If latents(index).Locked Is Nothing OrElse Not latents(index).Locked.HasValue Then
              Return False
            End If
          Else
            If latents(index).Locked IsNot Nothing Then
              Return False
            End If
          End If
        Case Else
          If latents(index).Locked IsNot Nothing Then
            Return False
          End If
      End Select
    Next

    ' Only the work attributes are checked for Nothing. The answer's protection is expected to
    ' carry both values.
    If workProtection.Enforcement Is Nothing OrElse Not workProtection.Enforcement.Value.Equals(answerProtection.Enforcement.Value) Then
      Return False
    End If

    If workProtection.Formatting Is Nothing OrElse Not workProtection.Formatting.Value.Equals(answerProtection.Formatting.Value) Then
      Return False
    End If

    If WorkDocument.Settings.AutoFormatOverride IsNot Nothing Then
      Return False
    End If

    If WorkDocument.Settings.StyleLockThemesPart IsNot Nothing Then
      Return False
    End If

    If WorkDocument.Settings.StyleLockStylesPart IsNot Nothing Then
      Return False
    End If

    ' Any edit restriction set on the protection element fails the check.
    If WorkDocument.Settings.DocumentProtection.Edit IsNot Nothing Then
      Return False
    End If

    ' The same arguments are used for both documents, so the lookup finds the same target
    ' paragraph in each.
    Dim workParagraph As Paragraph = WorkDocument.GetParagraph(TargetText, True, False, True)
    If workParagraph Is Nothing Then
      Return False
    End If

    Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(TargetText, True, False, True)

    Dim workRuns = workParagraph.Elements(Of Run)()
    If workRuns Is Nothing Then
      Return False
    End If

    Dim answerRuns = answerParagraph.Elements(Of Run)()

    ' Runs are paired by position, so both paragraphs must split their text into the same number
    ' of runs.
    If workRuns.Count <> answerRuns.Count Then
      Return False
    End If

    For index = 0 To answerRuns.Count - 1
      Dim workRunProperty = workRuns(index).RunProperties
      Dim answerRunProperty = answerRuns(index).RunProperties

      ' The null-conditional passes Nothing instead of throwing when a work run has no properties,
      ' leaving the outcome to the comparison helper.
      If Not IsSameVal_OpenXmlLeafElement(workRunProperty?.GetFirstChild(Of FontSize), answerRunProperty.GetFirstChild(Of FontSize)) Then
        Return False
      End If
      If Not IsSameVal_OpenXmlLeafElement(workRunProperty?.GetFirstChild(Of FontSizeComplexScript), answerRunProperty.GetFirstChild(Of FontSizeComplexScript)) Then
        Return False
      End If
    Next

    Return True
  End Function

End Class
