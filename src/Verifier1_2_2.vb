' Opens the roaming Building Blocks.dotx read-only and checks the glossary entry named "カメラのイラスト".
' The entry must be in category "全般" with the DocumentPart gallery. Its first Behavior must be
' Content. Its body must hold one paragraph, or two with an empty second. It must contain exactly
' one drawing, and its field codes must match the first answer paragraph's. GetBuildingBlocksInfo
' builds the file path and is shared so other code can locate the same file.
Imports System.IO
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_2_2
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' ビルトインの構成要素の dotxファイル名
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Building Blocks.dotx"

    Protected Overrides Function VerifyInner() As Boolean

        ' A missing file fails immediately. The FileInfo is built again for the open call.
        If GetBuildingBlocksInfo().Exists Then

            ' The package is opened read-only, and Using disposes it on every Return inside the
            ' block.
            Using buildingBlocksDoc = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(GetBuildingBlocksInfo().FullName, False)

                '構成要素の確認
                If buildingBlocksDoc Is Nothing OrElse buildingBlocksDoc.MainDocumentPart Is Nothing OrElse buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart Is Nothing OrElse buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart.RootElement Is Nothing Then
                    Return False
                End If

                'ドキュメント部品の確認
                Dim name = (From n In buildingBlocksDoc.MainDocumentPart.GlossaryDocumentPart.RootElement.Descendants(Of DocPartName)
                            Where n.Val IsNot Nothing AndAlso n.Val.Value = "カメラのイラスト").FirstOrDefault()
                If name Is Nothing Then
                    Return False
                End If

                'ギャラリーの確認
                Dim partProperties = name.Ancestors(Of DocPartProperties).FirstOrDefault()

                If partProperties Is Nothing Then
                    Return False
                End If

                Dim category = partProperties.Category


                If category Is Nothing Then
                    Return False
                End If

                ' The category name must be exactly "全般", compared with ordinal string equality.
                If Not "全般".Equals(category.Name.Val.Value) Then
                    Return False
                End If

                If Not category.Gallery.Val.Value = DocPartGalleryValues.DocumentPart Then
                    Return False
                End If

                'オートテキストの確認
                Dim part = name.Ancestors(Of DocPart).FirstOrDefault()
                If part Is Nothing Then
                    Return False
                End If

                Dim partBehavior = part.Descendants(Of Behavior)().FirstOrDefault()
                If partBehavior Is Nothing Then
                    Return False
                End If

                ' Only the first Behavior in the part is read, and it must be Content.
                If partBehavior.Val.Value <> DocPartBehaviorValues.Content Then
                    Return False
                End If

                ' 書式: 「段落」
                If part.DocPartBody.Elements(Of Wordprocessing.Paragraph).Count <> 1 Then
                    If part.DocPartBody.Elements(Of Wordprocessing.Paragraph).Count <> 2 Then
                        Return False
                    Else
                        ' 書式: 「改行 + 段落」であれば、第2段落が空かチェックする。
                        If part.DocPartBody.Elements(Of Wordprocessing.Paragraph).LastOrDefault().ChildElements.Count <> 0 Then
                            Return False
                        End If
                    End If
                End If

                ' Drawings are counted at any depth in the body, so nesting does not hide an extra
                ' drawing.
                If part.DocPartBody.Descendants(Of Wordprocessing.Drawing).Count <> 1 Then
                    Return False
                End If

                ' The entry body's field codes are compared with those of the first answer
                ' paragraph's Source element.
                Dim targetInstrText = GetCombinedInstrText(part.DocPartBody)
                Dim answerInstrText = GetCombinedInstrText(AnswerDocument.Paragraphs.FirstOrDefault().Source)

                If Not targetInstrText.Equals(answerInstrText) Then
                    Return False
                End If

            End Using

        Else
            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Appends the InnerText of every FieldCode descendant in document order, with no separator.
    ''' With no field codes the result is an empty string, so two field-free trees compare equal.
    ''' </summary>
    Private Function GetCombinedInstrText(rootNode As OpenXmlElement) As String

        Dim fields = rootNode.Descendants(Of FieldCode)()
        Dim resultText As New StringBuilder()

        For Each field In fields
            resultText.Append(field.InnerText)
        Next

        Return resultText.ToString()

    End Function

    ''' <summary>
    ''' Returns the first Drawing that contains any PresetGeometry with the Rectangle preset, or
    ''' Nothing if there is none.
    ''' </summary>
    Private Function GetRectangleDrawing(root As OpenXmlElement) As Wordprocessing.Drawing

        ' Presetジオメトリが四角形 (rect) な Drawing要素を探す

        For Each hitDrawing In root.Descendants(Of Wordprocessing.Drawing)

            Dim rectGeometry = (From p In hitDrawing.Descendants(Of PresetGeometry)() Where p.Preset.Value = ShapeTypeValues.Rectangle).FirstOrDefault()

            If rectGeometry Is Nothing Then
                ' 次の Drawing 要素を探しに行く
            Else
                Return hitDrawing
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' ビルトインの構成要素の dotxファイルの FileInfoを取得する
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Function GetBuildingBlocksInfo() As FileInfo
        ' Combines the roaming building-blocks folder that SettingsWorker1_2_2 returns for "16"
        ' with the file name. FileInfo does not require the file to exist, so callers test Exists.
        Return New FileInfo(IO.Path.Combine(SettingsWorker1_2_2.GetRoamingBuildingBlocksPath("16").FullName, BuildingBlocksFileName))
    End Function

End Class
