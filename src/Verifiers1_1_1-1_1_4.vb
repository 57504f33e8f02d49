' Checks the examinee's Word document, WorkDocument, for the results of four tasks. Each
' VerifyInner returns False at its first failed check and True only when every check passes.
' Verifier1_1_1 reads the combo box list of the first block content control, and Verifier1_1_2
' reads line numbering from the body's section properties. Verifier1_1_3 finds the drawing named
' by DrawingName and checks the text of the paragraph that follows it. Verifier1_1_4 finds a
' drawing by its DocProperties name and compares its title and description with the same drawing
' in AnswerDocument; Verifier1_1_3 and Verifier1_1_4 each carry their own copy of
' GetDrawingByName.
Imports System
Imports System.Linq
Imports System.Linq.Expressions

Imports Zalrovan.Mos.Mos2016.Core

Imports DocumentFormat.OpenXml

Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' 「委員会通信」を選択するリストボックスが追加されていることを検証する
''' </summary>
Public Class Verifier1_1_1
    Inherits AbstractWordprocessingDocumentVerifier

    Protected Overrides Function VerifyInner() As Boolean
        'リストボックス
        Dim listboxcontent = WorkDocument.Body.Elements(Of W.SdtBlock).FirstOrDefault
        ' Only the first SdtBlock directly under the body is read. The null-conditional chain
        ' turns a missing block, property set or combo box into Nothing, and so into False.
        Dim sdtPr = listboxcontent?.SdtProperties
        Dim comboBox = sdtPr?.Elements(Of W.SdtContentComboBox).FirstOrDefault
        ' Count counts the combo box's child elements, so exactly three items are required, for
        ' example a prompt plus 会員各位 and 委員会通信.
        If (comboBox Is Nothing OrElse comboBox.Count <> 3) Then
            Return False
        Else
            'comboboxのリストアイテムが汎用３つのものになっているか
            Dim index As Integer = 0
            For Each listItem As W.ListItem In comboBox
                Select Case index
                    ' When the first item has display text, nothing about it is checked.
                    Case 0
                        ' The first item is the placeholder. With no display text, its value
                        ' must be the prompt.
                        If (listItem.DisplayText Is Nothing) Then
                            If (listItem.Value <> "アイテムを選択してください。") Then
                                Return False
                            End If
                        End If
                    ' Items two and three need their display text and value both equal to the same
                    ' exact string.
                    Case 1
                        If (listItem.DisplayText <> "会員各位") Then
                            Return False
                        End If
                        If (listItem.Value <> "会員各位") Then
                            Return False
                        End If
                    Case 2
                        If (listItem.DisplayText <> "委員会通信") Then
                            Return False
                        End If
                        If (listItem.Value <> "委員会通信") Then
                            Return False
                        End If
                End Select
                index += 1
            Next
        End If

        Return True
    End Function
End Class

''' <summary>
''' すべてのセクションの上部にすべての行を表示する行番号を追加する
''' </summary>
Public Class Verifier1_1_2
    Inherits AbstractWordprocessingDocumentVerifier
    Protected Overrides Function VerifyInner() As Boolean

        ' Only the SectionProperties that is a direct child of the body is read; in
        ' WordprocessingML it holds the settings of the last section.
        Dim sectionProps = WorkDocument.Body.Elements(Of W.SectionProperties).FirstOrDefault
        Dim linenumbers = sectionProps.Elements(Of W.LineNumberType).FirstOrDefault
        If (linenumbers Is Nothing) Then
            Return False
        ElseIf (linenumbers.Restart Is Nothing) Then
            Return False
        ElseIf (linenumbers.CountBy.Value <> 1 _
            Or linenumbers.Restart.Value <> W.LineNumberRestartValues.Continuous) Then
            ' This fails when count-by is not 1 or restart is not continuous.
            Return False
        Else
            Return True
        End If
    End Function

End Class

''' <summary>
''' イラストのスタイルと変換後の文字列が変更されていることを検証する
''' </summary>
Public Class Verifier1_1_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Name passed to WorkDocument.GetDrawing to find the picture.
    ''' </summary>
    Private Const DrawingName As String = "学校.jpg"
    ''' <summary>
    ''' The paragraph after the image's paragraph passes when its inner text contains this
    ''' string, the field code text and the shown number included.
    ''' </summary>
    Private Const TargetText As String =
        "イメージ  SEQ イメージ \* ARABIC 1：使用可能なイラスト"

    Protected Overrides Function VerifyInner() As Boolean
        'イラストが挿入されていることを調べる
        Dim workDrawing = WorkDocument.GetDrawing(DrawingName)
        Dim answerDrawing = AnswerDocument.GetDrawing(DrawingName)
        If (workDrawing Is Nothing) Then
            Return False
        End If

        '文字列を参照するフィールドが挿入されて位置にイラストがコピーされていることを調べる
        Dim workTarget =
            workDrawing.Ancestors(Of W.Paragraph).FirstOrDefault.NextSibling(Of W.Paragraph)
        Dim answerTarget =
            answerDrawing.Ancestors(Of W.Paragraph).FirstOrDefault.NextSibling(Of W.Paragraph)

        ' NextSibling(Of W.Paragraph) gives the next paragraph after the one holding the drawing,
        ' or Nothing when none follows, which fails the check.
        If (workTarget Is Nothing) Then
            Return False
        ElseIf (Not workTarget.InnerText.Contains(TargetText)) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Walks every drawing in the body in document order and returns the first whose DocProperties
    ''' name equals name. Drawings without DocProperties are skipped, and Nothing is returned when
    ''' none matches.
    ''' </summary>
    Public Function GetDrawingByName _
        (ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument _
        , ByVal name As String) As W.Drawing
        Dim targets = document.Body.Descendants(Of W.Drawing)
        Dim targetDrawing As W.Drawing = Nothing
        For Each target As W.Drawing In targets
            Dim docPr = target.Descendants(Of Drawing.Wordprocessing.DocProperties).FirstOrDefault
            If (docPr Is Nothing) Then
                Continue For
            ElseIf (name.Equals(docPr.Name)) Then
                targetDrawing = target
                Exit For
            End If
        Next
        Return targetDrawing
    End Function
End Class

''' <summary>
''' イラストのタイトルおよび代替テキストが追加され指定した文字列が正しく入力されていることを検証する
''' </summary>
Public Class Verifier1_1_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Drawing name looked up in both documents, matched including the space after the colon.
    ''' </summary>
    Private Const TargetDrawingText As String = "スクロール: 横 3"

    Protected Overrides Function VerifyInner() As Boolean

        '名前がスクロール：横3の図を調べる
        Dim workDrawing = GetDrawingByName(WorkDocument, TargetDrawingText)
        ' The answer document's drawing supplies the expected title and description.
        Dim answerDrawing = GetDrawingByName(AnswerDocument, TargetDrawingText)

        If (workDrawing Is Nothing) Then
            Return False
        Else
            Dim workDocProps = workDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).FirstOrDefault
            Dim answerDocProps = answerDrawing.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties).FirstOrDefault
            ' A missing Title or Description fails. When present, each must equal the answer
            ' drawing's value, and Title is checked before Description.
            If (workDocProps.Title Is Nothing OrElse Not workDocProps.Title.Value.Equals(answerDocProps.Title)) Then
                Return False
            ElseIf (workDocProps.Description Is Nothing OrElse Not workDocProps.Description.Value.Equals(answerDocProps.Description)) Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Same search as Verifier1_1_3.GetDrawingByName.
    ''' </summary>
    Public Function GetDrawingByName _
        (ByVal document As Zalrovan.Mos.Mos2016.Core.WordprocessingDocument _
        , ByVal name As String) As W.Drawing
        Dim targets = document.Body.Descendants(Of W.Drawing)
        Dim targetDrawing As W.Drawing = Nothing
        For Each target As W.Drawing In targets
            Dim docPr = target.Descendants(Of Drawing.Wordprocessing.DocProperties).FirstOrDefault
            If (docPr Is Nothing) Then
                Continue For
            ElseIf (name.Equals(docPr.Name)) Then
                targetDrawing = target
                Exit For
            End If
        Next
        Return targetDrawing
    End Function
End Class
