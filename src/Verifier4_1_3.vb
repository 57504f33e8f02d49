' Passes a work document only when nothing in its settings or styles restricts editing: no
' document protection, no auto-format override, no theme or style-set lock, and no latent style
' exception carrying a Locked attribute. Each check returns False at the first restriction it
' finds.
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier4_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 文書の変更が禁止されていないこと
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        'Word の [校閲] タブで、[変更履歴の記録] ボタンや、[編集の制限] などが有効化されていないこと
        Dim protection As DocumentProtection = Me.WorkDocument.Settings.DocumentProtection
        If protection IsNot Nothing Then
            Return False
        End If
        Dim answerProtection As DocumentProtection = Me.AnswerDocument.Settings.DocumentProtection

        Dim workStyles As Styles = Me.WorkDocument.StyleDefinitionsPart.Styles
        Dim answerStyles As Styles = Me.AnswerDocument.StyleDefinitionsPart.Styles

        'Word で [ホーム] タブの [スタイル] ボタンを右クリックし、[スタイル ウィンドウ オプション] ダイアログで、[おすすめの表示] オプションが無効の場合
        For Each latentStyleInfo As LatentStyleExceptionInfo In workStyles.LatentStyles
            ' The Locked attribute's presence alone fails, whatever its value.
            If latentStyleInfo.Locked IsNot Nothing Then
                Return False
            End If
        Next

        'Wordで[開発者]タブの[ドキュメントテンプレート]ボタンを選択し、テンプレートとアドインダイアログで[文書の最新表示]が無効になっていた場合
        If protection IsNot Nothing Then Return False

        ' Like the two lock settings below, this setting fails by being present at all, not by its
        ' value.
        If (WorkDocument.Settings.AutoFormatOverride IsNot Nothing) Then Return False

        ' Neither the theme nor the style set may be locked.
        If WorkDocument.Settings.StyleLockThemesPart IsNot Nothing Then Return False
        If WorkDocument.Settings.StyleLockStylesPart IsNot Nothing Then Return False
        If WorkDocument.Settings.DocumentProtection IsNot Nothing Then Return False
        Return True
    End Function

End Class
