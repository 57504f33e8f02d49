' Checks the object placed in the paragraph right after the one holding AfterParagraphText. The
' paragraph after the anchor must be non-empty, and the one after that must read AfterTableText.
' The main part's first external relationship must name SubDocFileName. The last embedded object
' in the paragraph after the anchor must equal the answer document's in link type, locked field,
' field codes and formula list. The first failed check returns False.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Vml.Office
Imports System.Windows.Forms
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Vml
Imports DocumentFormat.OpenXml
Imports System.IO

Public Class Verifier1_5_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Anchor text located by GetParagraph in both documents; the checked object is expected in the
    ''' paragraph directly after it.
    ''' </summary>
    Private Const AfterParagraphText As String = "材料9個分　1個143kcal、塩分0.4g"
    ''' <summary>
    ''' With the anchor at N and this text at N+2, exactly one paragraph, the one holding the
    ''' object, lies between them.
    ''' </summary>
    Private Const AfterTableText As String = "作り方"
    Private Const SubDocFileName As String = "材料（9個分）_bp.docx"


    Protected Overrides Function VerifyInner() As Boolean
        Dim workParagraph As Paragraph = WorkDocument.GetParagraph(AfterParagraphText, False, True, True)
'ワークDOCの「材料9個分　1個143kcal、塩分0.4g」段落N+1番目のテキストが空白でないこと
        Dim workT As Paragraph = WorkDocument.GetParagraphs()(WorkDocument.GetParagraphs().IndexOf(workParagraph) + 1)
        If workT.InnerText.Equals("") Then
            Return False
        End If
'ワークDOCの「材料9個分　1個143kcal、塩分0.4g」段落N+2番目が「作り方」であること
        Dim w2T As Paragraph = WorkDocument.GetParagraphs()(WorkDocument.GetParagraphs().IndexOf(workT) + 1)
        ' String.Equals is ordinal and case-sensitive, so any extra character in this paragraph
        ' fails the check.
        If Not w2T.InnerText.Equals(AfterTableText) Then
            Return False
        End If
'￼・外部サブDOC
'ワークDOCの外部サブDOCのファイル名はSubDocFileName

        Dim workSubDoc As ExternalRelationship = WorkDocument.Document.MainDocumentPart.ExternalRelationships.FirstOrDefault
        ' Only the first external relationship is checked; with none, FirstOrDefault gives Nothing
        ' and the check fails.
        If workSubDoc Is Nothing Then
            Return False
        End If
        ' Only the file name is compared, so a link to SubDocFileName in any folder reduces to
        ' SubDocFileName and passes.
        Dim workSubDocName As String = System.IO.Path.GetFileName(workSubDoc.Uri.LocalPath)
        If Not SubDocFileName.Equals(workSubDocName) Then
            Return False
        End If
        Dim answerParagraph As Paragraph = AnswerDocument.GetParagraph(AfterParagraphText, False, True, True)

        Dim answerT As Paragraph = AnswerDocument.GetParagraphs()(AnswerDocument.GetParagraphs().IndexOf(answerParagraph) + 1)
        'ワークDOCとアドバイスDOCの該当段落の最後の埋め込みオブジェクトを比較する
        Dim workA As EmbeddedObject = workT.Descendants(Of EmbeddedObject).LastOrDefault
        If workA Is Nothing Then
            Return False
        End If
        Dim answerA As EmbeddedObject = answerT.Descendants(Of EmbeddedObject).LastOrDefault
        ' Descendants runs in document order, so LastOrDefault picks the last LinkType inside the
        ' object.
        Dim workLinkType = workA.Descendants(Of LinkType).LastOrDefault()
        If workLinkType Is Nothing Then
            Return False
        End If
        Dim answerLinkType = answerA.Descendants(Of LinkType).LastOrDefault()
        If Not workLinkType.Text.Equals(answerLinkType.Text) Then
            Return False
        End If
        'ロックされている場合は、リンクパスも合致する必要がある
        Dim workLockedField = workA.Descendants(Of LockedField).LastOrDefault()
        If workLockedField Is Nothing Then
            Return False
        End If
        Dim answerLockedField = answerA.Descendants(Of LockedField).LastOrDefault()
        If Not workLockedField.Text.Equals(answerLockedField.Text) Then
            Return False
        End If
        Dim workFieldCodes = workA.Descendants(Of FieldCodes).LastOrDefault()
        If workFieldCodes Is Nothing Then
            Return False
        End If
        Dim answerFieldCodes = answerA.Descendants(Of FieldCodes).LastOrDefault()
        If Not workFieldCodes.Text.Equals(answerFieldCodes.Text) Then
            Return False
        End If
        'ユーザーがOLE オブジェクトをアクティブ化する際に実行する、.ole パスなどの計算式項目を含んだ内容
        '計算式の数が合致すること
        Dim workFormulas = workA.Descendants(Of Formula)()
        If workFormulas Is Nothing Then
            Return False
        End If
        Dim answerFormulas = answerA.Descendants(Of Formula)()
        ' Equal counts keep ElementAtOrDefault inside both sequences in the loop below.
        If workFormulas.Count() <> answerFormulas.Count Then
            Return False
        End If
        ' Formulas are paired by position, so the same formulas in another order fail.
        For i As Integer = 0 To answerFormulas.Count - 1
            If Not IsSameVal_OpenXmlLeafElement(workFormulas.ElementAtOrDefault(i), answerFormulas.ElementAtOrDefault(i)) Then
                Return False
            End If
        Next
        Return True
    End Function
End Class
