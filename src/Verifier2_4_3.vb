' Checks the first block-level content control in the body. It must be a plain-text control with
' multi-line turned on. The first paragraph of its content must start with three runs that match
' AnswerTexts by position. The middle run must be empty and hold a Break, which places the third
' text on a new line inside the same paragraph.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_4_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The middle entry is empty because the run holding the line break carries no text, so its
    ''' InnerText is empty.
    ''' </summary>
    Private Shared ReadOnly AnswerTexts As List(Of String) = New List(Of String)({"お問い合わせは⇒ワード旅行株式会社", "", "★担当：虎辺留太郎"})


    Protected Overrides Function VerifyInner() As Boolean

        Dim workSdtBlock = Me.WorkDocument.Body.Descendants(Of SdtBlock)().FirstOrDefault()
        If workSdtBlock Is Nothing Then
            Return False
        End If

        Dim workSdtProps = workSdtBlock.SdtProperties

        If workSdtProps Is Nothing Then
            Return False
        End If

        Dim workSdtContentText = workSdtProps.Elements(Of SdtContentText)().FirstOrDefault()

        If workSdtContentText Is Nothing Then
            Return False
        End If

        ' A missing MultiLine attribute is treated the same as multi-line being off.
        If workSdtContentText.MultiLine Is Nothing OrElse workSdtContentText.MultiLine.Value = False Then
            Return False
        End If

        Dim workSdtContentBlock = workSdtBlock.Elements(Of SdtContentBlock)().FirstOrDefault()
        If workSdtContentBlock Is Nothing Then
            Return False
        End If

        Dim workParagraph = workSdtContentBlock.Elements(Of Paragraph)().FirstOrDefault()
        If workParagraph Is Nothing Then
            Return False
        End If

        Dim workRuns = workParagraph.Descendants(Of Run)()
        ' Fewer runs than expected fails. Runs after the third are not checked.
        If workRuns.Count < AnswerTexts.Count Then
            Return False
        End If

        If workRuns(0).InnerText.Equals(AnswerTexts(0)) = False Then
            Return False
        End If

        If workRuns(1).InnerText.Equals(AnswerTexts(1)) = False Then
            Return False
        End If

        ' An empty middle run passes the text check above whether or not it holds a break, so the
        ' Break must be checked on its own.
        Dim workBreak = workRuns(1).Descendants(Of Break)().FirstOrDefault()

        If workBreak Is Nothing Then
            Return False
        End If

        If workRuns(2).InnerText.Equals(AnswerTexts(2)) = False Then
            Return False
        End If


        Return True
    End Function
End Class
