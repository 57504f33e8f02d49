' Inspects the first AlternateContent in the work document body. It passes only if the second
' content control there is aliased SubTitleText and holds a RunPropertiesChange, a direct run
' whose first Text equals TargetText also holds one, and the settings have no TrackRevisions
' element. Each check returns False at the first failure, and the answer document is not used.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier2_3_1
    Inherits AbstractWordprocessingDocumentVerifier
    Const TargetText As String = "～フィルム一眼レフとデジタル一眼レフの違いについてまとめてみた～"
    Const SubTitleText As String = "サブタイトル"
    Protected Overrides Function VerifyInner() As Boolean

        Dim iAlternateContent = Me.WorkDocument.Body.Descendants(Of AlternateContent).FirstOrDefault

        If iAlternateContent Is Nothing Then
            Return False
        End If


        Dim SdtPropertiesList = iAlternateContent.Descendants(Of SdtProperties)

        ' Index 1 takes the second SdtProperties under the AlternateContent; only its first alias
        ' is compared.
        Dim iSdtAliases = SdtPropertiesList(1).Descendants(Of SdtAlias)

        If iSdtAliases.FirstOrDefault.Val.Value.Equals(SubTitleText) = False Then
            Return False
        End If


        Dim iRunPropertiesChange = SdtPropertiesList(1).Descendants(Of RunPropertiesChange).FirstOrDefault

        If iRunPropertiesChange Is Nothing Then
            Return False
        End If


        Dim iParagraph = iAlternateContent.Descendants(Of Paragraph).Where(Function(p) p.InnerText.Contains(TargetText)).FirstOrDefault

        If iParagraph Is Nothing Then
            Return False
        End If

        ' Only direct child runs are searched, and a run matches only when its first Text equals
        ' the whole target, so target text split across several runs is not found.
        Dim iRun = iParagraph.Elements(Of Run).Where(Function(r) If(r.Elements(Of Text).FirstOrDefault IsNot Nothing, TargetText.Equals(r.Elements(Of Text).FirstOrDefault.Text), False)).FirstOrDefault

        If iRun Is Nothing Then
            Return False
        End If

        Dim iRunPropertiesChangeRun = iRun.Descendants(Of RunPropertiesChange).FirstOrDefault

        If iRunPropertiesChangeRun Is Nothing Then
            Return False
        End If

        Dim settings = Me.WorkDocument.Document.MainDocumentPart.DocumentSettingsPart.Settings

        If settings Is Nothing Then
            Return False
        End If

        ' A TrackRevisions element in settings, whatever its value, fails the check.
        Dim TrackRevisions = settings.Elements(Of TrackRevisions).FirstOrDefault
        If TrackRevisions IsNot Nothing Then
            Return False
        End If


        Return True

    End Function

End Class
