' Checks that each of the four paragraphs listed in TargetTexts holds exactly one check box
' content control. Each text is looked up with GetParagraph and its SdtContentCheckBox descendants
' are counted. A paragraph with none, or with more than one, makes the check fail at once.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml.Office2010.Word
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_3_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String)(New String() {"☐当社Webサイト", "☐雑誌、新聞等の広告", "☐友人・知人などの紹介", "☐その他（ここをクリックまたはタップしてテキストを入力してください。）"})

    Protected Overrides Function VerifyInner() As Boolean
        For Each targetText As String In TargetTexts
            ' The paragraph must hold exactly one check box content control.
            Dim ContentCheckBoxes As IEnumerable(Of SdtContentCheckBox) = Me.WorkDocument.GetParagraph(targetText, False, False, True).Descendants(Of SdtContentCheckBox)
            If ContentCheckBoxes Is Nothing OrElse ContentCheckBoxes.Count <> 1 Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
