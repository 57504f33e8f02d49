' Passes only when the value returned by the DeveloperTools lookup on WordRegistry equals 1;
' neither document is read.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean

        Dim developerToolsInfo = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()

        If developerToolsInfo.Value <> 1 Then Return False

        Return True

    End Function

End Class
