' Checks the last block-level content control of the work document. It must have text properties
' with MultiLine set to true. The first run style inside its content must match the first run
' style inside the answer document's last block content control. Only the last SdtBlock of each
' body is examined, and each missing piece along the way returns False.
Imports System.Linq
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_3_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim workContentControl As SdtBlock = Me.WorkDocument.Body.Descendants(Of SdtBlock).LastOrDefault()
        If workContentControl Is Nothing Then Return False
        Dim workControlProperties = workContentControl.SdtProperties
        If workControlProperties Is Nothing Then Return False
        Dim workContentText As SdtContentText = workControlProperties.Elements(Of SdtContentText)().FirstOrDefault()
        If workContentText Is Nothing Then Return False
        If workContentText.MultiLine.Value = False Then Return False
        Dim answerContentControl As SdtBlock = Me.AnswerDocument.Body.Descendants(Of SdtBlock).LastOrDefault()
        Dim workContentBlock As SdtContentBlock = workContentControl.Elements(Of SdtContentBlock)().FirstOrDefault()
        If workContentBlock Is Nothing Then Return False
        ' The style compared is the first RunStyle anywhere in the control's content in document
        ' order, so styles on later runs are not checked.
        Dim workRunStyle As RunStyle = workContentBlock.Descendants(Of RunStyle)().FirstOrDefault()

        '解説書
        Dim answerContentBlock As SdtContentBlock = answerContentControl.Elements(Of SdtContentBlock)().FirstOrDefault()
        If workContentBlock Is Nothing Then Return False
        Dim answerRunStyle As RunStyle = answerContentBlock.Descendants(Of RunStyle)().FirstOrDefault()
        ' Only the style identifier held in Val is compared.
        If Not Me.IsSameVal_OpenXmlSimpleType(workRunStyle.Val, answerRunStyle.Val, Nothing) Then Return False

        Return True
    End Function

End Class
