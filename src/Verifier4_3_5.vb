' Checks the work document's protection settings. Protection must be present and limited to
' editing forms. Enforcement must equal the answer's and also be off. There must be no formatting
' restriction, no autoformat override and no style lock parts for themes or styles. No latent
' style exception may carry a Locked attribute. The checks stop at the first failure.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_3_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        '保護された文書
        Dim workDocumentProtection As DocumentProtection = Me.WorkDocument.Settings.DocumentProtection

        If workDocumentProtection Is Nothing Then Return False
        Dim answerDocumentProtection As DocumentProtection = Me.AnswerDocument.Settings.DocumentProtection
        Dim workStyles = Me.WorkDocument.StyleDefinitionsPart.Styles
        Dim answerStyles = Me.AnswerDocument.StyleDefinitionsPart.Styles

        'ロックされたスタイルが残されていない
        For Each latentStyle As OpenXmlElement In workStyles.LatentStyles
            ' Every child of LatentStyles is cast to LatentStyleExceptionInfo, so this element is
            ' expected to hold only exception entries.
            If (CType(latentStyle, LatentStyleExceptionInfo)).Locked IsNot Nothing Then
                Return False
            End If
        Next latentStyle

        If workDocumentProtection.Enforcement.Value.Equals(answerDocumentProtection.Enforcement.Value) <> True Then Return False
        If workDocumentProtection.Formatting IsNot Nothing Then Return False
        If Me.WorkDocument.Settings.AutoFormatOverride IsNot Nothing Then Return False
        If Me.WorkDocument.Settings.StyleLockThemesPart IsNot Nothing Then Return False
        If Me.WorkDocument.Settings.StyleLockStylesPart IsNot Nothing Then Return False
        If Me.WorkDocument.Settings.DocumentProtection.Edit.Value <> DocumentProtectionValues.Forms Then Return False
        ' Together with the comparison above, this passes only when both documents have
        ' enforcement switched off.
        If Me.WorkDocument.Settings.DocumentProtection.Enforcement.Value.Equals(False) <> True Then Return False
        Return True

    End Function
End Class
