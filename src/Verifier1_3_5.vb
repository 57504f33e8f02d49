' Checks page-break and paragraph layout in the work body. VerifyInner first fails if any body
' paragraph holds a single page break, as defined by the filter below. It then calls
' IsSameParagraphsBefore for two heading texts, and that method requires the two paragraphs just
' before each heading to have the same text as in the answer document.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Packaging
Imports Vml = DocumentFormat.OpenXml.Vml
Imports Wp = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports a = DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Office.Word
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier1_3_5
    Inherits AbstractWordprocessingDocumentVerifier

    Public Sub New()

    End Sub
    Protected Overrides Function VerifyInner() As Boolean

        Dim pageBreakIndex As Integer = -1
        For i As Integer = 0 To WorkDocument.Body.Elements.Count - 1
            Dim bdEl = WorkDocument.Body.Elements(i)
            If TypeOf bdEl Is Paragraph Then
                Dim pg = CType(bdEl, Paragraph)
                ' A paragraph matches only when exactly one of its direct runs has exactly one
                ' page-type break. For example, a run holding br type=page plus a run holding a
                ' text-wrapping break gives a count of 1 and matches. Two page-break runs do not
                ' match.
                If pg.Elements(Of Run).Where(Function(r) r.Elements(Of Break).Where(Function(br) br.Type IsNot Nothing AndAlso br.Type.Value = BreakValues.Page).Count() = 1).Count() = 1 Then
                    pageBreakIndex = i
                    Exit For
                End If
            End If
        Next
        ' The first matching paragraph ends the scan, and finding one fails the check.
        If pageBreakIndex <> -1 Then Return False

        If Not IsSameParagraphsBefore("■■■返品・交換カード■■■") Then Return False
        If Not IsSameParagraphsBefore("革靴のお手入れ方法") Then Return False


        Return True
    End Function
    Private Function IsSameParagraphsBefore(targetText As String) As Boolean

        Dim wPg = WorkDocument.GetParagraph(targetText, False, True, True)
        Dim wPgPos = WorkDocument.Body.Elements(Of Paragraph)().IndexOf(wPg)
        ' At least two paragraphs must come before the target, so that ElementAt(wPgPos - 2) stays
        ' in range; the answer position is not checked this way.
        If wPgPos < 2 Then Return False
        Dim aPg = AnswerDocument.GetParagraph(targetText, False, True, True)
        Dim aPgPos = AnswerDocument.Body.Elements(Of Paragraph)().IndexOf(aPg)

        ' i = 1 is the paragraph directly above the target and i = 2 is the one above that; only
        ' InnerText is compared, not formatting.
        For i As Integer = 1 To 2
            Dim wPg2 = WorkDocument.Body.Elements(Of Paragraph)().ElementAt(wPgPos - i)
            Dim aPg2 = AnswerDocument.Body.Elements(Of Paragraph)().ElementAt(aPgPos - i)
            If Not wPg2.InnerText.Equals(aPg2.InnerText) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
