' Checks that a building block with a given name exists in the user's roaming Building Blocks
' template and is filed in the DocumentPart gallery, which is Quick Parts. The file is located
' through GetBuildingBlocksInfo. It is then opened read-only, and the glossary document is
' searched for the named part. From there the search climbs to the part's properties to read its
' gallery.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_3
   Inherits AbstractWordprocessingDocumentVerifier

   ' 比較ファイルの名称
   Private Const BuildingBlocksFileName As String = "Building Blocks.dotx"

   ' 比較文字列
   Private Const QuickPartsName As String = "さくら背面"

   Protected Overrides Function VerifyInner() As Boolean

      ' ビルディングブロックファイルが存在するか。
      Dim BBInfo As FileInfo = GetBuildingBlocksInfo()
      ' A missing template file fails before any attempt to open a package.
      If BBInfo.Exists = False Then
         Return False
      End If

      ' ビルディングブロックの Gallery が Quick Parts になっているか。
      'BuildingBlocks
      Using BBDocument As WordprocessingDocument = WordprocessingDocument.Open(BBInfo.FullName, False)
         If BBDocument Is Nothing Then
            Return False
         End If
         If BBDocument.MainDocumentPart Is Nothing Then
            Return False
         End If
         If BBDocument.MainDocumentPart.GlossaryDocumentPart Is Nothing Then
            Return False
         End If

         If BBDocument.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
            Return False
         End If
         ' Building blocks live in the glossary document part, not in the main document body.
         Dim DocPartNameElements As IEnumerable(Of DocPartName) = _
            BBDocument.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName)()
         ' Entries whose Val is absent are skipped before the string comparison. If several
         ' entries share the name, only the first is used.
         Dim WorkDocPartName As DocPartName = _
            DocPartNameElements.Where(Function(n) (n.Val IsNot Nothing) AndAlso n.Val.Value = QuickPartsName). _
            FirstOrDefault()

         If WorkDocPartName Is Nothing Then
            Return False
         End If

         ' Ancestors climbs from the name element to its enclosing properties element, where the
         ' category and gallery are stored.
         Dim WorkDocProp As DocPartProperties = WorkDocPartName.Ancestors(Of DocPartProperties)().FirstOrDefault()

         If WorkDocProp Is Nothing Then
            Return False
         End If
         ' The category and gallery elements are read without null checks, so the matched part
         ' must carry both.
         If WorkDocProp.Category.Gallery.Val.Value.Equals(DocPartGalleryValues.DocumentPart) = False Then
            Return False

         End If

      End Using

      Return True


   End Function

   ''' <summary>
   ''' Friend Shared so that other code in the assembly can locate the same template file without an
   ''' instance.
   ''' </summary>
   Friend Shared Function GetBuildingBlocksInfo() As FileInfo
      Return New FileInfo(Path.Combine(SettingsWorkerBase.GetRoamingBuildingBlocksPath("16").FullName, Verifier5_5_3.BuildingBlocksFileName))
   End Function
End Class
