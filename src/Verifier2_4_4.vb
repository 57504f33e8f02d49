' Compares the worked document's style named TargetStyleName with the answer's. Its base style,
' linked style and UI priority must match. It must carry neither UnhideWhenUsed nor PrimaryStyle.
' Its run properties must be identical as serialized XML.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_4_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyleName As String = "ツアー名"

    Protected Overrides Function VerifyInner() As Boolean

        ' The style is looked up by its name, not its style ID.
        Dim workStyle = WorkDocument.GetStyleByName(TargetStyleName)

        If workStyle Is Nothing Then
            Return False
        End If

        Dim answerStyle = AnswerDocument.GetStyleByName(TargetStyleName)

        ' baseを検証
        If Me.IsSameVal_OpenXmlLeafElement(Of BasedOn)(workStyle.BasedOn, answerStyle.BasedOn) = False Then
            Return False
        End If

        ' lisnkedを検証
        If Me.IsSameVal_OpenXmlLeafElement(Of LinkedStyle)(workStyle.LinkedStyle, answerStyle.LinkedStyle) = False Then
            Return False
        End If

        ' priorityを検証
        If Me.IsSameVal_OpenXmlLeafElement(Of UIPriority)(workStyle.UIPriority, answerStyle.UIPriority) = False Then
            Return False
        End If


        '履歴から隠す解除状態を検証
        If workStyle.UnhideWhenUsed IsNot Nothing Then
            Return False
        End If

        ' クイックスタイルを検証
        If workStyle.PrimaryStyle IsNot Nothing Then
            Return False
        End If

        ' 文字書式を検証
        If workStyle.StyleRunProperties.OuterXml.Equals(answerStyle.StyleRunProperties.OuterXml) = False Then
            ' The comparison is exact XML text, so the same settings written with another child
            ' order or extra attributes also end up here.
            Return False
        End If

        Return True
    End Function
End Class
