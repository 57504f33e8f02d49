' Passes only when a template named FileName exists in the roaming quick-styles folder from
' SettingsWorkerBase; the file's contents are not inspected.
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_5_3
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const FileName As String = "株主総会.dotx"

    Protected Overrides Function VerifyInner() As Boolean
        '文書をテンプレートファイルで保存する
        Dim quickStylesPath As DirectoryInfo = SettingsWorkerBase.GetRoamingQuickStylesPath()
        Dim templateFile As New FileInfo(Path.Combine(quickStylesPath.FullName, FileName))
        Return templateFile.Exists
    End Function

End Class
