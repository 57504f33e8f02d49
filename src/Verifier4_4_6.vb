' Checks that the default header of the last section shows a TITLE field and the document title
' text. VerifyInner delegates to IsSame_Pattern. That method finds the last sectPr, follows its
' default header reference to the header part, and examines only that header's first paragraph.
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_4_6
    Inherits AbstractWordprocessingDocumentVerifier

#Region "定数"
    Private Const answerText1 As String = "TITLE   \* MERGEFORMAT"
    Private Const answerText2 As String = "日本茶について"

#End Region


    Protected Overrides Function VerifyInner() As Boolean

        'ヘッダーにTITLEフィールドを挿入し、ドキュメントタイトルを表示する

        If Not Me.IsSame_Pattern() Then Return False


        Return True
    End Function

    Private Function IsSame_Pattern() As Boolean

        ' The last SectionProperties in the body belongs to the final section, so only that
        ' section's header is checked.
        Dim workSectionProperties As SectionProperties = Me.WorkDocument.Body.Descendants(Of SectionProperties)().LastOrDefault()
        Dim workHeaderReference As HeaderReference = workSectionProperties.Elements(Of HeaderReference)().FirstOrDefault(Function(hr) hr.Type.Value = HeaderFooterValues.Default)
        If workHeaderReference Is Nothing Then Return False
        Dim workHeader As Header = Me.GetHeader(Me.WorkDocument, workHeaderReference.Id.Value)
        ' Only the first header paragraph is examined, so a field or title placed in a later
        ' paragraph of the header is not found.
        Dim workParagraph As Paragraph = workHeader.Elements(Of Paragraph)().FirstOrDefault()

        ' フィールドがテキストとして表示されている場合とSimpleFieldとして表示されている場合
        If Not workParagraph.InnerText.Contains(answerText1) Then
            ' If the instruction is not in the paragraph's text as a complex field's code, a
            ' fldSimple whose instruction contains the same string is accepted instead; the title
            ' text must appear in either case.
            Dim workSimpleField As SimpleField = workParagraph.Descendants(Of SimpleField)().FirstOrDefault()
            If workSimpleField Is Nothing OrElse Not workSimpleField.Instruction.InnerText.Contains(answerText1) Then
                Return False
            End If
        End If

        ' ドキュメントタイトルが表示されている
        If Not workParagraph.InnerText.Contains(answerText2) Then Return False

        Return True
    End Function

End Class
