' Passes only when the work document's main part has no comments part, so any comments part left
' in the file fails.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging

Public Class Verifier3_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim wcp As WordprocessingCommentsPart
        wcp = WorkDocument.Document.MainDocumentPart.WordprocessingCommentsPart

        If wcp IsNot Nothing Then
            Return False
        End If

        Return True

    End Function

End Class
