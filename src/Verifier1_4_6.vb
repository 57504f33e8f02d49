' Passes only when the VBAWarnings registry value read through WordRegistry equals 3; any other
' value fails.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier1_4_6
    Inherits AbstractWordprocessingDocumentVerifier

    Public Sub New()

    End Sub
    Protected Overrides Function VerifyInner() As Boolean

        Dim ovbawarnings = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()
        If ovbawarnings.Value <> 3 Then
            Return False
        End If

        Return True
    End Function

End Class
