' Verifies mail-merge fields and content controls. In Verifier1_3_1 and Verifier1_3_2, GetRuns
' picks out the runs that lie between a field's Begin marker and a later marker. For Verifier1_3_1
' the later marker is Separate; for Verifier1_3_2 it is End. GetRunsText joins the texts of those
' runs, and the result is compared exactly with expected strings. Verifier1_3_2 first queries an
' Access database for a payment value, then matches each MERGEFIELD paragraph, in document order,
' against AnswerTexts by position. Verifier1_3_3 compares content-control counts between the work
' and answer documents, then checks the text of the first two controls and the date format of the
' second.
Imports System.IO
Imports System.Text
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office2013.Word
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_3_1
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 判定対象となる段落のテキストの前方一致文字列
    ''' </summary>
    Private Const TargetText As String = "〒 MERGEFIELD 郵便番号"

    ''' <summary>
    ''' 文字列の完全一致を判定するために使用する回答用の文字列
    ''' </summary>
    Private Const AnswerText As String = " MERGEFIELD 郵便番号 "

    ''' <summary>
    ''' 指定した段落の内容が回答用テキストと完全一致しているることを判定します
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '「〒」で始まる段落を検索する
        Dim TargetParagraph = Me.WorkDocument.GetParagraph(TargetText, True, False, True)
        ' Without the paragraph that starts with the postal mark, there is nothing to compare.
        If TargetParagraph Is Nothing Then
            Return False
        End If

        '同じ文字列を持つ段落を回答用ファイルからも検索する
        Dim AnswerParagraph = Me.AnswerDocument.GetParagraph(TargetText, True, False, True)

        ' Runs between Begin and Separate hold only the field instruction, so the merged value
        ' shown after Separate is left out.
        Dim Runs = GetRuns(TargetParagraph)
        If Runs Is Nothing Then
            Return False
        End If
        Dim RunsText = GetRunsText(Runs)
        ' The match is exact, so the leading and trailing spaces in AnswerText must be present.
        If Not RunsText.Equals(AnswerText) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' 指定した段落の直下のフィールドコードに該当する Run オブジェクトの一覧を取得します
    ''' </summary>
    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)
        Dim AllRuns = paragraph.Descendants(Of Run)
        ' Only the first FieldChar in each run is examined, and the first qualifying run in the
        ' paragraph wins, so with several fields only the first is used.
        Dim FieldCharBeginRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)
        If FieldCharBeginRun Is Nothing Then
            Return Nothing
        End If
        Dim IndexOfBegin = AllRuns.IndexOf(FieldCharBeginRun)

        Dim FieldCharSeparateRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Separate)
        If FieldCharSeparateRun Is Nothing Then
            Return Nothing
        End If
        Dim IndexOfSeparate = AllRuns.IndexOf(FieldCharSeparateRun)

        ' The strict comparisons exclude both marker runs. For runs [begin, instruction, separate,
        ' result, end] at positions 0 to 4, only position 1 is returned.
        Return AllRuns.Where(Function(r) IndexOfBegin < AllRuns.IndexOf(r) AndAlso AllRuns.IndexOf(r) < IndexOfSeparate)
    End Function

    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String
        Dim Sb As New StringBuilder
        For Each TargetRun As Run In Runs
            Dim InnerText = TargetRun.InnerText
            ' Runs without text are skipped, and an empty sequence yields an empty string.
            If InnerText Is Nothing Then
                Continue For
            End If
            Sb.Append(InnerText)

        Next

        Return Sb.ToString()

    End Function

End Class

Public Class Verifier1_3_2
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const ListFileName As String = "発送先リスト_bp.mdb"

    ''' <summary>
    ''' データベース内条件検索用SQL
    ''' </summary>
    Private Const TargetSQL As String = "SELECT 支払い FROM リスト WHERE お客様ID = 201302 AND 姓 = '山田' AND 名 = '花子' "

    ''' <summary>
    ''' データベース内から抽出した支払状態のデータ
    ''' </summary>
    Private Const TargetDataText As String = "済"

    Private Const TargetText As String = "〒"

    ''' <summary>
    ''' 文字列の完全一致を判定するために使用する回答用の文字列
    ''' </summary>
    Private Const AnswerText As String = " MERGEFIELD 郵便番号 «郵便番号»"

    ''' <summary>
    ''' 文書内のフィールドの順番に対応した回答用の文字列
    ''' </summary>
    Private Shared ReadOnly AnswerTexts As New List(Of String)(New String() {" MERGEFIELD 郵便番号 244-0801", " MERGEFIELD お届け先 神奈川県横浜市戸塚区品濃町 x-xx-123", " MERGEFIELD 姓 山田", " MERGEFIELD 商品1 モカシン", " MERGEFIELD 金額1 9560", " MERGEFIELD 商品2 ", " MERGEFIELD 金額2 "})

    ''' <summary>
    ''' The database check runs first, so a wrong payment value fails before any field is read.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        '「発送先リスト_bp.mdb」に対して条件検索をかけた際に
        '抽出結果の支払い状態が回答用テキストと完全一致していることを判定する
        If (Not Me.VerifyMdbData(TargetSQL, TargetDataText)) Then
            Return False
        End If
        '文書内のフィールドを検索する
        '文書内における項目の順番ではなく、フィールドの順番で検索する。
        Dim Paragraphs As IEnumerable(Of Paragraph) = WorkDocument.GetParagraphs("MERGEFIELD", True, False, True)
        ' FieldIndex counts matched paragraphs; the paragraph at position k must produce
        ' AnswerTexts(k).
        Dim FieldIndex As Integer = 0
        For Each p As Paragraph In Paragraphs
            Dim FieldRuns As IEnumerable(Of Run) = Me.GetRuns(p)
            If FieldRuns Is Nothing Then
                ' A MERGEFIELD paragraph that lacks a Begin or End marker fails the whole check.
                Return False
            End If
            Dim FieldRunsText As String = Me.GetRunsText(FieldRuns)

            ' Checking the bound before indexing makes surplus paragraphs fail instead of
            ' throwing.
            If FieldIndex >= AnswerTexts.Count OrElse Not FieldRunsText.Equals(AnswerTexts(FieldIndex)) Then
                Return False
            End If
            FieldIndex += 1
        Next
        ' Too few paragraphs also fail, so exactly seven matching fields are required.
        Return FieldIndex = AnswerTexts.Count

    End Function


    ''' <summary>
    ''' 発送先リストデータベースから取得した値を判定します
    ''' </summary>
    ''' <param name="SQL">データベース内条件検索用SQL</param>
    ''' <param name="TargetDataText">データベース内から抽出した支払い状態のデータ</param>
    Protected Function VerifyMdbData(Sql As String, TargetDataText As String) As Boolean

        Dim cn As New System.Data.OleDb.OleDbConnection '新しいインスタンスを生成
        Dim cm As System.Data.OleDb.OleDbCommand
        Dim dr As System.Data.OleDb.OleDbDataReader
        Dim PaymentStatus As String = String.Empty

        ' FileUtility.ResourceFileInDocument resolves where the database file lives.
        Dim ListFile = FileUtility.ResourceFileInDocument(New FileInfo(ListFileName)) '発送先リスト（'accessファイル）

        Try
            '接続文字列
            'Access2003以前用、OLE DB 4.0を使用
            cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" &
                "Data Source=" & ListFile.FullName & ";"

            'コマンドを作成する
            cm = cn.CreateCommand

            'SQL文の設定
            cm.CommandText = TargetSQL

            'DB接続
            cn.Open()

            'SQL実行＆結果の取得
            dr = cm.ExecuteReader

            'フィールドのテキストを取得する
            While dr.Read()
                ' Only the first column is read; with several rows the last value wins, and with
                ' no rows PaymentStatus stays empty, so the comparison below fails.
                PaymentStatus = dr(0).ToString
            End While

            '接続を閉じる
            cn.Close()
            ' The command and connection are disposed only on the success path, before the value
            ' is compared.
            cm.Dispose()
            cn.Dispose()

        Catch ex As Exception
            ' Any exception from connecting or querying shows its message in a dialog and fails
            ' the check.
            MessageBox.Show(ex.Message, "エラー")
            Return False
        End Try

        If Not PaymentStatus.Equals(TargetDataText) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Ending at the End marker keeps the instruction, the Separate run and the result runs. For
    ''' [begin, instruction, separate, result, end], positions 1 to 3 are joined, giving text such
    ''' as " MERGEFIELD 郵便番号 244-0801".
    ''' </summary>
    Private Function GetRuns(paragraph As Paragraph) As IEnumerable(Of Run)
        Dim AllRuns = paragraph.Descendants(Of Run)
        Dim FieldCharBeginRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.Begin)
        If FieldCharBeginRun Is Nothing Then
            Return Nothing
        End If
        Dim IndexOfBegin = AllRuns.IndexOf(FieldCharBeginRun)

        Dim FieldCharEndRun = paragraph.Descendants(Of Run).FirstOrDefault(Function(r) r.Descendants(Of FieldChar).FirstOrDefault IsNot Nothing AndAlso r.Descendants(Of FieldChar).FirstOrDefault.FieldCharType.Value = FieldCharValues.End)
        If FieldCharEndRun Is Nothing Then
            Return Nothing
        End If
        Dim IndexOfEnd = AllRuns.IndexOf(FieldCharEndRun)

        Return AllRuns.Where(Function(r) IndexOfBegin < AllRuns.IndexOf(r) AndAlso AllRuns.IndexOf(r) < IndexOfEnd)
    End Function

    ''' <summary>
    ''' Joins run texts exactly as in Verifier1_3_1, so the field instruction and the shown value
    ''' sit next to each other with no added separator.
    ''' </summary>
    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String
        Dim Sb As New StringBuilder
        For Each TargetRun As Run In Runs
            Dim InnerText = TargetRun.InnerText
            If InnerText Is Nothing Then
                Continue For
            End If
            Sb.Append(InnerText)

        Next

        Return Sb.ToString()

    End Function

End Class

Public Class Verifier1_3_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' 判定対象となるコントロール1
    ''' </summary>
    Friend Const Control1InnerText As String = "終了日"

    ''' <summary>
    ''' 判定対象となるコントロール2の型
    ''' </summary>
    Private Const Control2DateFormat As String = "yyyy'年'M'月'd'日'"

    Protected Overrides Function VerifyInner() As Boolean

        '最も最終の段落を検索する
        Dim TargetParagraph = Me.WorkDocument.Paragraphs.LastOrDefault.Source
        ' The working document's last paragraph must have a source element.
        If TargetParagraph Is Nothing Then Return False
        Dim AnswerParagraph = Me.AnswerDocument.Paragraphs.LastOrDefault.Source

        ' SdtRun elements are inline content controls, collected from the whole body in document
        ' order, so index 0 and 1 are the first two.
        Dim WorkSdtRuns = WorkDocument.Document.MainDocumentPart.Document.Descendants(Of SdtRun)
        Dim AnswerSdtRuns = AnswerDocument.Document.MainDocumentPart.Document.Descendants(Of SdtRun)

        '答案配布用と回答用wordの両方のコントロール要素数が同じであることを確認する
        If WorkSdtRuns.Count <> AnswerSdtRuns.Count Then
            Return False
        End If

        'コンテンツコントロールの名前が同じであることを判定する
        Dim Control1 = WorkSdtRuns(0)
        ' The whole inner text of the first control must equal Control1InnerText exactly.
        If Not Control1InnerText.Equals(Control1.InnerText) Then
            Return False
        End If

        ' The second control is compared with the same constant text.
        Dim Control2 = WorkSdtRuns(1)
        If Not Control1InnerText.Equals(Control2.InnerText) Then
            Return False
        End If


        'コンテンツコントロールの日付の書式を判定する。
        Dim control2Date = Control2.Descendants(Of SdtContentDate).FirstOrDefault
        ' Without SdtContentDate the control is not a date control, so the check fails.
        If control2Date Is Nothing Then
            Return False
        End If

        ' Quoted text in the pattern is literal, and M and d are not zero-padded, so a one-digit
        ' month or day shows as a single digit.
        If Not Control2DateFormat.Equals(control2Date.DateFormat.Val.Value) Then
            Return False
        End If

        Return True
    End Function

End Class
