' Checks the Normal style definition and how paragraphs are styled, in three stages that stop at
' the first failure. The Normal style must exist in the work document and match the answer in
' IsSameStyle. Each paragraph in TargetTexts must have paragraph properties but no explicit
' paragraph style id. Each paragraph in CheckPointTexts must have a paragraph style id that
' IsSameVal_OpenXmlLeafElement finds equal to the answer's.
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier1_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const TargetStyle = "Normal"
    ''' <summary>
    ''' These texts are looked up with different GetParagraph flags from CheckPointTexts, and each
    ''' must be found in the work document.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As List(Of String) = New List(Of String) From {"踏み切りは前向きか、後ろ向きか",
                                                                                                        "エッジで踏み切るか、トウで突いて飛ぶか",
                                                                                                        "左右どちらの足か、またエッジを使って踏み切るか",
                                                                                                        "回転数が多い",
                                                                                                        "難しいとされているジャンプ"}
    Private Shared ReadOnly CheckPointTexts As List(Of String) = New List(Of String) From {"フィギュアスケートの世界",
                                                                                                            "ジャンプの種類",
                                                                                                            "前向きに飛ぶジャンプ：アクセル",
                                                                                                            "エッジジャンプ：サルコウとループ"}
    Public Sub New()

    End Sub
    Protected Overrides Function VerifyInner() As Boolean

        'スタイル【Normal】の適用を確認
        Dim workStyle = WorkDocument.GetStyle(TargetStyle)
        ' Nothing means the work document has no Normal style at all.
        If workStyle Is Nothing Then
            Return False
        End If

        'スタイル【Normal】の定義を確認
        Dim answerStyle = AnswerDocument.GetStyle(TargetStyle)
        If Not IsSameStyle(workStyle, answerStyle) Then
            Return False
        End If

        '指定した段落に 見出し1の適用を確認しない
        For Each targetText In TargetTexts

            Dim wPg = WorkDocument.GetParagraph(targetText, True, False, True)
            If wPg Is Nothing Then
                Return False
            End If

            ' A paragraph with no pPr fails even though it would also have no style id, so
            ' properties must be present and lack only pStyle.
            Dim wPgPr = wPg.ParagraphProperties
            If wPgPr Is Nothing Then
                Return False
            End If

            Dim wpStyleId = wPgPr.ParagraphStyleId
            If wpStyleId IsNot Nothing Then
                Return False
            End If
        Next


        '指定した段落にスタイル【Normal】の適用をスタイルを問わず適用していることを確認。
        For Each targetText In CheckPointTexts

            ' 段落取得
            Dim wPg = WorkDocument.GetParagraph(targetText, False, False, True)
            If wPg Is Nothing Then
                Return False
            End If
            ' The answer paragraph and its properties are read without null checks, so the answer
            ' document must contain every checkpoint text with a pPr.
            Dim aPg = AnswerDocument.GetParagraph(targetText, False, False, True)

            ' 段落スタイルID取得処理
            Dim wPgPr = wPg.ParagraphProperties
            If wPgPr Is Nothing Then
                Return False
            End If
            Dim aPgPr = aPg.ParagraphProperties

            ' 同一性判定
            If Not IsSameVal_OpenXmlLeafElement(wPgPr.ParagraphStyleId, aPgPr.ParagraphStyleId) Then
                Return False
            End If
        Next


        Return True
    End Function

    ''' <summary>
    ''' スタイル【Normal】定義の同一性をチェックする
    ''' </summary>
    ''' <param name="workStyle">ワーク文書のスタイル</param>
    ''' <param name="answerStyle">解答文書のスタイル</param>
    ''' <returns>True:定義が一致  False：必須スタイル定義なし or Normalスタイルの段落書式が解答と異なる</returns>
    ''' <remarks>
    ''' 「斜体」：オン
    ''' 「フォントの色」：テーマの色「オレンジ、アクセント2、白+基本色60％」
    ''' </remarks>
    Private Function IsSameStyle(workStyle As Style, answerStyle As Style) As Boolean

        ' 書式設定されたスタイル名[Normal]が一致すること
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) Then
            ' The style names are compared first, so a mismatch fails before any formatting is
            ' read.
            Return False
        End If

        ' スタイルの【書式】一覧下で文字書式が設定されていない場合も考慮
        If (workStyle.StyleRunProperties Is Nothing) Xor (answerStyle.StyleRunProperties Is Nothing) Then
            ' Xor is True when exactly one style lacks rPr, which fails.
            Return False
        End If
        ' After the Xor check, a missing rPr in the answer means the work style lacks it too, so
        ' both have no run formatting and they count as matching.
        If (answerStyle.StyleRunProperties Is Nothing) AndAlso (answerStyle.StyleRunProperties Is Nothing) Then
            Return True
        End If

        ' <w:i />
        If (workStyle.StyleRunProperties.Italic Is Nothing) Xor (answerStyle.StyleRunProperties.Italic Is Nothing) Then
            ' Only the presence of w:i is compared, not its value, so an element with val="0"
            ' still counts as present.
            Return False
        End If

        ' <w:iCs />
        If (workStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Xor (answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing) Then
            Return False
        End If

        ' <w:color />
        If (workStyle.StyleRunProperties.Color Is Nothing) Xor (answerStyle.StyleRunProperties.Color Is Nothing) Then
            Return False
        End If
        ' When both styles lack a color the result is False, so a color element is required on
        ' both sides.
        If (workStyle.StyleRunProperties.Color Is Nothing) AndAlso (answerStyle.StyleRunProperties.Color Is Nothing) Then
            Return False
        End If
        ' Val, ThemeColor and ThemeTint must all match. For example, the same theme color with a
        ' different tint fails at the third comparison.
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.Color.Val, answerStyle.StyleRunProperties.Color.Val, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.Color.ThemeColor, answerStyle.StyleRunProperties.Color.ThemeColor, Nothing) Then
            Return False
        End If
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleRunProperties.Color.ThemeTint, answerStyle.StyleRunProperties.Color.ThemeTint, Nothing) Then
            Return False
        End If

        Return True

    End Function

End Class
