' Passes only when the VBAWarnings value read through WordRegistry equals 4, without reading
' either document.
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier2_3_5
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim workRegValue = WordRegistry(Of Int32).VBAWarnings.GetRegistoryInfo()

        If workRegValue.Value <> 4 Then
            Return False
        End If

        Return True
    End Function

End Class
