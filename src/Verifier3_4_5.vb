' Checks that every work-document paragraph containing 臨時教育審議会 carries the expected XE index-entry
' field code. VerifyInner visits each Text element, moves up to its paragraph, and compares the
' field codes joined by GetFieldCodeText with TargetFieldCode, ignoring spaces.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 問題3.4.5の検証
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_4_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 索引項目の文字列
    ''' </summary>
    ''' <remarks></remarks>
    Const TargetText = "臨時教育審議会"

    ''' <summary>
    ''' 索引項目のフィールドコード
    ''' </summary>
    ''' <remarks></remarks>
    Const TargetFieldCode = "XE""臨時教育審議会"" \y ""りんじきょういくしんぎかい"""

    ''' <summary>
    ''' 検証の実施
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        For Each txt As Text In WorkDocument.Body.Descendants(Of Text)()

            Dim par As Paragraph = txt.Ancestors(Of Paragraph)().FirstOrDefault()

            If par Is Nothing Then
                Continue For
            End If

            Dim targetParagraphStr As String = GetText(par)

            If Not targetParagraphStr.Contains(TargetText) Then
                Continue For
            End If

            ' Spaces are stripped on both sides, so XE "臨時教育審議会" \y and XE"臨時教育審議会"\y compare
            ' equal, but any extra field code in the paragraph breaks the match. A paragraph is
            ' checked once for each Text it holds, and if no paragraph matches, the check passes.
            If Not TargetFieldCode.Replace(" ", String.Empty).Equals(GetFieldCodeText(par).Replace(" ", String.Empty)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' 段落からFieldCodeを取得する
    ''' </summary>
    ''' <param name="paragraph"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetFieldCodeText(ByVal paragraph As Paragraph) As String
        Dim stbFieldCode As New System.Text.StringBuilder()

        For Each fl As DocumentFormat.OpenXml.Wordprocessing.FieldCode In paragraph.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.FieldCode)()
            stbFieldCode.Append(fl.InnerText)
        Next

        Return stbFieldCode.ToString()

    End Function

End Class
