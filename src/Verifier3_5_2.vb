' Passes only when the second and third tables in the work document's body each have a table
' caption property whose value equals the expected text for that position.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 表に図表番号 (SEQ) を挿入できることを検証します
''' </summary>
Public Class Verifier3_5_2 : Inherits AbstractWordprocessingDocumentVerifier

  Private Const CaptionText1 As String = "用土の種類"
  Private Const CaptionText2 As String = "肥料の種類"

  ''' <summary>
  ''' 検証の本体を実行します。
  ''' </summary>
  ''' <returns>検証結果がOKの場合に true、検証結果がNGの場合は false を返します。</returns>
  Protected Overrides Function VerifyInner() As Boolean
    Dim tables = WorkDocument.Body.Descendants(Of Table)()
    If tables Is Nothing Then Return False

    ' Indexes are zero-based, so 1 and 2 pick the second and third tables in document order.
    ' Nested tables count too, because Descendants walks the whole body.
    Dim caption1 = tables(1).Descendants(Of TableCaption)().FirstOrDefault()
    If caption1 Is Nothing Then Return False
    ' Equals is an exact, case-sensitive match, so a caption with extra spaces fails.
    If Not caption1.Val.Value.Equals(CaptionText1) Then Return False

    Dim caption2 = tables(2).Descendants(Of TableCaption)().FirstOrDefault()
    If caption2 Is Nothing Then Return False
    If Not caption2.Val.Value.Equals(CaptionText2) Then Return False

    Return True
  End Function

End Class
