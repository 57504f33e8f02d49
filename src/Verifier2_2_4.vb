' Passes only when the work document's settings contain no AutoHyphenation element; the element's
' presence, whatever its value, fails the check, and the answer document is not read.
Imports DocumentFormat.OpenXml
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier2_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        Dim mainDocumentPart = WorkDocument.Document.MainDocumentPart
        Dim sp = mainDocumentPart.DocumentSettingsPart
        Dim ss = sp.Settings


        Dim Autohyphenation = ss.Elements(Of AutoHyphenation)().FirstOrDefault
        If Autohyphenation IsNot Nothing Then
            Return False
        End If

        Return True

    End Function

End Class
