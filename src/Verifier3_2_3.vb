' Compares the character formatting of the paragraph containing 入館は無料です。プレイルームのみ100円です。 between
' the work and answer documents. The run properties in each paragraph are paired by position, so
' both must have the same number of them. Each pair must agree on bold, complex-script bold, caps,
' small caps, font size, color and underline.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier3_2_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "入館は無料です。プレイルームのみ100円です。"

    Protected Overrides Function VerifyInner() As Boolean

        Dim wtp = WorkDocument.GetParagraph(TargetText, False, True, True)
        If wtp Is Nothing Then
            Return False
        End If

        Dim atp = AnswerDocument.GetParagraph(TargetText, False, True, True)

        ' Descendants collects every RunProperties element under the paragraph in document order,
        ' which gives the pairing order used below.
        Dim wrp = wtp.Descendants(Of RunProperties)
        Dim arp = atp.Descendants(Of RunProperties)

        ' A split or merged run on either side changes the count and fails here before any
        ' property is compared.
        If wrp.Count <> arp.Count Then
            Return False
        End If

        ' Properties not listed in this loop, such as italic or font name, are not compared.
        For i As Integer = 0 To arp.Count - 1
            If IsSameVal_OpenXmlLeafElement(Of Bold)(
                    wrp(i).GetFirstChild(Of Bold),
                    arp(i).GetFirstChild(Of Bold)) = False Then
                Return False
            End If
            If IsSameVal_OpenXmlLeafElement(Of BoldComplexScript)(
                    wrp(i).GetFirstChild(Of BoldComplexScript),
                    arp(i).GetFirstChild(Of BoldComplexScript)) = False Then
                Return False
            End If

            If IsSameVal_OpenXmlLeafElement(Of Caps)(
                    wrp(i).GetFirstChild(Of Caps),
                    arp(i).GetFirstChild(Of Caps)) = False Then
                Return False
            End If
            If IsSameVal_OpenXmlLeafElement(Of SmallCaps)(
                    wrp(i).GetFirstChild(Of SmallCaps),
                    arp(i).GetFirstChild(Of SmallCaps)) = False Then
                Return False
            End If

            If IsSameVal_OpenXmlLeafElement(Of FontSize)(
                    wrp(i).GetFirstChild(Of FontSize),
                    arp(i).GetFirstChild(Of FontSize)) = False Then
                Return False
            End If
            If IsSameVal_OpenXmlLeafElement(Of Color)(
                    wrp(i).GetFirstChild(Of Color),
                    arp(i).GetFirstChild(Of Color)) = False Then
                Return False
            End If

            If IsSameVal_OpenXmlLeafElement(Of Underline)(
                    wrp(i).GetFirstChild(Of Underline),
                    arp(i).GetFirstChild(Of Underline)) = False Then
                Return False
            End If
        Next

        Return True

    End Function

End Class
