' Checks the work document's Strong style: it must exist, carry no paragraph properties, and have
' run properties whose XML text equals the answer style's exactly.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier3_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "Strong"

    Protected Overrides Function VerifyInner() As Boolean

        Dim WorkStyle As Style
        WorkStyle = WorkDocument.GetStyleByName(TargetStyleName)
        If WorkStyle Is Nothing Then
            Return False
        End If

        Dim AnswerStyle As Style
        AnswerStyle = AnswerDocument.GetStyleByName(TargetStyleName)

        ' Any paragraph properties element fails, even an empty one, because only its presence is
        ' tested.
        Dim target = WorkStyle.StyleParagraphProperties
        If target IsNot Nothing Then
            Return False
        End If

        ' スタイルのフォント設定が行われていること
        If WorkStyle.StyleRunProperties.OuterXml.Equals(AnswerStyle.StyleRunProperties.OuterXml) = False Then
            Return False
        End If

        Return True

    End Function

End Class
