' Passes only when the VBAWarnings value read through WordRegistry is exactly 2; any other value
' fails.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 問題3.4.6の検証
''' </summary>
''' <remarks></remarks>
Public Class Verifier3_4_6
    Inherits AbstractWordprocessingDocumentVerifier
    ''' <summary>
    ''' 検証の実施
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function VerifyInner() As Boolean
        Dim info As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()

        If Not info.Value = 2 Then Return False

        Return True
    End Function
End Class
