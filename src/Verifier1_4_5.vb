Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
''' <summary>
''' Verifies a Word setting by reading the DeveloperTools registry value through WordRegistry rather
''' than inspecting the document.
''' </summary>
Public Class Verifier1_4_5
    Inherits AbstractWordprocessingDocumentVerifier

    Public Sub New()

    End Sub
    ''' <summary>
    ''' The result ignores the document's content entirely.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' Only a registry value of exactly 1 passes.
        Dim oTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()
        If oTools.Value <> 1 Then
            Return False
        End If

        Return True
    End Function

End Class
