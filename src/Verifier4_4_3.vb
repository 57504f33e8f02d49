' Checks that a tracked insertion with the expected text sits just before the target paragraph,
' and that the paragraph two before it matches the answer's text. It also checks that revision
' tracking is off in the work document's settings.
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "お茶の栽培方法"
    Private Const AnswerText As String = "番茶"

    Protected Overrides Function VerifyInner() As Boolean
        ' PreviousSibling() without a type takes whatever element precedes the target; only its
        ' first direct InsertedRun child is checked, and its whole text must equal AnswerText
        ' exactly.
        Dim inserted As InsertedRun = _
            Me.WorkDocument.GetParagraph(TargetText, False, True, True). _
            PreviousSibling(). _
            Elements(Of InsertedRun)().FirstOrDefault()
        If inserted Is Nothing Then Return False
        If Not inserted.InnerText.Equals(AnswerText) Then Return False

        Dim workTea As Paragraph = _
            Me.WorkDocument.GetParagraph(TargetText, False, True, True). _
            PreviousSibling(Of Paragraph)().PreviousSibling(Of Paragraph)()
        If workTea Is Nothing Then Return False

        Dim answerTea As Paragraph = _
            Me.AnswerDocument.GetParagraph(TargetText, False, True, True). _
            PreviousSibling(Of Paragraph)().PreviousSibling(Of Paragraph)()

        If Not workTea.InnerText.Equals(answerTea.InnerText) Then Return False

        Dim settings As Settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings
        If settings Is Nothing Then Return False

        Dim trackRevisions As TrackRevisions = settings.Elements(Of TrackRevisions)().FirstOrDefault()
        ' A trackRevisions element in settings means tracking is still on, which fails.
        If trackRevisions IsNot Nothing Then Return False

        Return True
    End Function

End Class
