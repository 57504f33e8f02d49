' Checks a building block saved in the user's Building Blocks.dotx rather than in the work
' document. The template is opened read-only and the first entry named 囲み枠 is found in its
' glossary part. Its category, gallery, insert behavior and body text are compared with fixed
' values, returning False at the first mismatch or missing element. GetBuildingBlocksInfo supplies
' the template path.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports System.IO

Public Class Verifier3_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const BuildingBlocksFileName As String = "Building Blocks.dotx"
    Private Const InnerText As String = _
        "🌸中央公園桜まつり4/1～4/2　" & _
        "10時～22時" & _
        "桜まつりのメインとなる会場は、中央公園エリアです。" & _
        "4/1は小中学校吹奏楽部のパレード、4/2はチャリティライブなどのパフォーマンスショーを開催します。" & _
        "周辺に露店が多数出店し、毎年大変な賑わいです。" & _
        "日没後は公園内の桜を照らすライトアップを楽しめます。"

    Protected Overrides Function VerifyInner() As Boolean

        ' FileInfo does not require the file to exist, so Exists is tested before opening; a
        ' missing template fails without an exception.
        Dim info As FileInfo = GetBuildingBlocksInfo()
        If info.Exists = False Then
            Return False
        End If

        ' The Using block disposes the package on every early Return inside it.
        Using buildingBlocksDoc As WordprocessingDocument = WordprocessingDocument.Open(info.FullName, False)
            If buildingBlocksDoc Is Nothing Then
                Return False
            End If
            If buildingBlocksDoc.MainDocumentPart Is Nothing Then
                Return False
            End If
            If buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If
            If buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If

            If buildingBlocksDoc Is Nothing Then
                Return False
            End If
            If buildingBlocksDoc.MainDocumentPart Is Nothing Then
                Return False
            End If
            If buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
                Return False
            End If
            If buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                Return False
            End If

            ' Only the first entry with this name is examined; another entry of the same name
            ' elsewhere in the glossary is ignored.
            Dim foundPartName = buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName).
                Where(Function(n) n.Val IsNot Nothing AndAlso n.Val.Value = "囲み枠").FirstOrDefault
            If foundPartName Is Nothing Then
                Return False
            End If

            Dim docPartProperty = foundPartName.Ancestors(Of DocPartProperties).FirstOrDefault
            If docPartProperty Is Nothing Then
                Return False
            End If

            Dim partCategory = docPartProperty.Category
            If partCategory Is Nothing Then
                Return False
            End If

            ' Category name and gallery must both match: the entry must sit in category 全般 of the
            ' document parts gallery.
            If "全般".Equals(partCategory.Name.Val.Value) = False Then
                Return False
            End If

            If partCategory.Gallery.Val.Value <> DocPartGalleryValues.DocumentPart Then
                Return False
            End If

            Dim foundPart = foundPartName.Ancestors(Of DocPart).FirstOrDefault
            If foundPart Is Nothing Then
                Return False
            End If

            ' The behavior is the first Behavior element anywhere under the entry, and its value
            ' must be Content.
            Dim partBehavior = foundPart.Descendants(Of Behavior).FirstOrDefault
            If partBehavior Is Nothing Then
                Return False
            End If

            If partBehavior.Val.Value <> DocPartBehaviorValues.Content Then
                Return False
            End If

            ' InnerText joins the text of every descendant with no separators between paragraphs,
            ' which is why the expected constant concatenates its lines directly.
            Dim docPartBodyText = foundPart.DocPartBody.InnerText
            If docPartBodyText.Equals(InnerText) = False Then
                Return False
            End If
        End Using

        Return True

    End Function

    Friend Shared Function GetBuildingBlocksInfo() As FileInfo
        Dim filePath = Path.Combine(SettingsWorkerBase.GetRoamingBuildingBlocksPath("16").FullName, BuildingBlocksFileName)
        Return New FileInfo(filePath)
    End Function

End Class
