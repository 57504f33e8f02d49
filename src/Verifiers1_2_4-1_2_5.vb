' Two verifiers each override VerifyInner and return True only when all their checks pass,
' returning False at the first failure. Verifier1_2_4 compares the working document's default run
' properties with the answer document's and rejects italic defaults. It then opens the Normal.dotm
' package that SettingsWorkerBase reports and rejects it if its font table names "ＭＳ ゴシック". Last,
' it requires that no run in the target paragraph sets its own font size. Verifier1_2_5 reads two
' Word settings through WordRegistry and requires fixed values.
Imports System.IO
Imports System.Security.Cryptography
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Microsoft.Win32
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 初期設定（２）
''' テーマのカスタマイズ
''' </summary>
Public Class Verifier1_2_4
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetText As String = "～フィルム一眼レフとデジタル一眼レフの違いについてまとめてみました～"

    ''' <summary>
    ''' 次の設定がされていることを判定します。
    ''' ・既定の本文のフォント、文字色、フォントサイズが回答用ファイルと一致する。
    ''' ・既定の本文が斜体でない。
    ''' ・Normal.dotm のフォントに「ＭＳ ゴシック」が含まれない。
    ''' ・対象段落の文字にフォントサイズが直接設定されていない。
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' Only this level is tested for Nothing; a missing run-properties default fails the check
        ' before any property is read.
        Dim WorkRunPropertiesDefault = Me.WorkDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles.DocDefaults.RunPropertiesDefault
        If WorkRunPropertiesDefault Is Nothing Then
            Return False
        End If
        Dim WorkDocumentRunPropertiesBaseStyle = WorkRunPropertiesDefault.RunPropertiesBaseStyle
        ' The East Asian font must exist in the working document; the answer side is passed to the
        ' comparison without its own check.
        If WorkDocumentRunPropertiesBaseStyle.RunFonts.EastAsia Is Nothing Then
            Return False
        End If

        Dim AnswerRunPropertiesBaseStyle = Me.AnswerDocument.Document.MainDocumentPart.StyleDefinitionsPart.Styles.DocDefaults.RunPropertiesDefault.RunPropertiesBaseStyle
        ' IsSameVal_OpenXmlSimpleType compares the two simple-type values; every call in this
        ' method passes Nothing as the third argument.
        If Not Me.IsSameVal_OpenXmlSimpleType(WorkDocumentRunPropertiesBaseStyle.RunFonts.EastAsia, AnswerRunPropertiesBaseStyle.RunFonts.EastAsia, Nothing) Then
            Return False
        End If

        ' Color is compared by theme color, theme tint and explicit value in turn, so all three
        ' must agree.
        If Not Me.IsSameVal_OpenXmlSimpleType(WorkDocumentRunPropertiesBaseStyle.Color.ThemeColor, AnswerRunPropertiesBaseStyle.Color.ThemeColor, Nothing) Then
            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(WorkDocumentRunPropertiesBaseStyle.Color.ThemeTint, AnswerRunPropertiesBaseStyle.Color.ThemeTint, Nothing) Then
            Return False
        End If
        If Not Me.IsSameVal_OpenXmlSimpleType(WorkDocumentRunPropertiesBaseStyle.Color.Val, AnswerRunPropertiesBaseStyle.Color.Val, Nothing) Then
            Return False
        End If

        If Not Me.IsSameVal_OpenXmlSimpleType(WorkDocumentRunPropertiesBaseStyle.FontSize.Val, AnswerRunPropertiesBaseStyle.FontSize.Val, Nothing) Then
            Return False
        End If

        ' Any italic element fails, whatever its value, since only its presence is tested.
        If WorkDocumentRunPropertiesBaseStyle.Italic IsNot Nothing Then
            Return False
        End If

        ' A missing Normal.dotm fails before any attempt to open it.
        If (Not SettingsWorkerBase.GetNormalDotmInfo.Exists) Then
            Return False
        End If

        ' The template is opened read-only, and Using closes it on every path, including the early
        ' returns inside the loop.
        Using d As DocumentFormat.OpenXml.Packaging.WordprocessingDocument = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(SettingsWorkerBase.GetNormalDotmInfo.FullName, False)
            If d Is Nothing Then
                Return False
            End If
            If d.MainDocumentPart Is Nothing Then
                Return False
            End If

            Dim fonts = d.MainDocumentPart.FontTablePart.Fonts
            ' Equals is an exact ordinal match, so a font name differing only in character width
            ' or spacing does not count.
            For Each font As Font In fonts
                If font.Name.Value.Equals("ＭＳ ゴシック") Then
                    Return False
                End If
            Next
        End Using

        Dim targetParagraph As Paragraph = Me.WorkDocument.GetParagraph(TargetText, False, False, True)
        Dim runs As IEnumerable(Of Run) = targetParagraph.Descendants(Of Run)
        If runs Is Nothing Then
            Return False
        End If
        ' Only a FontSize set directly on a run fails; a size that comes from styles is not
        ' inspected.
        For Each run As Run In runs
            If run.RunProperties IsNot Nothing Then
                If run.RunProperties.FontSize IsNot Nothing Then
                    Return False
                End If
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Builds the Document Themes folder path under the user's roaming application-data directory
    ''' without checking that it exists.
    ''' </summary>
    Friend Shared Function GetRoamingDocumentThemesPath() As DirectoryInfo
        Dim AppData As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(AppData.FullName, "Microsoft\Templates\Document Themes"))
    End Function

End Class

Public Class Verifier1_2_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 次のオプション設定がされていること。
    '''   ・７分間隔で自動保存
    '''   ・変更履歴を保持したままファイルを閉じる
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        ' The autosave interval must be exactly 7 minutes.
        Dim AutosaveInterval = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo()
        If AutosaveInterval.Value <> 7 Then
            Return False
        End If
        ' The keep-unsaved-changes setting must read exactly 1.
        Dim KeepUnsavedChanges = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo()
        If KeepUnsavedChanges.Value <> 1 Then
            Return False
        End If
        Return True
    End Function

End Class
