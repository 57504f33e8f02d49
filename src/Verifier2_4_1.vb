' Checks the worked document's mail merge settings. The merge must be a form letter. Its connect
' string must name an existing data source file whose full path equals that of FileName resolved
' by FileUtility, and a data source object must be present. Finally, GetRuns finds the field
' instruction runs that come before the run whose text is exactly TargetText. GetRunsText joins
' them, and the result must equal AnswerText.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Text.RegularExpressions

Public Class Verifier2_4_1
    Inherits AbstractWordprocessingDocumentVerifier

    Private Const FileName As String = "得意先リスト_bp.xlsx"
    Private Const TargetText As String = "　御中"
    Private Const AnswerText As String = " MERGEFIELD 会社名 "

    Protected Overrides Function VerifyInner() As Boolean

        Dim workMailMerge = Me.WorkDocument.Settings.Base.Elements(Of MailMerge)().FirstOrDefault()
        If workMailMerge Is Nothing Then
            Return False
        End If

        If workMailMerge.MainDocumentType.Val.Value <> MailMergeDocumentValues.FormLetter Then
            Return False
        End If

        If workMailMerge.ConnectString Is Nothing Then
            Return False
        End If

        '接続文字列を解析する
        Dim connectionString = workMailMerge.ConnectString.Val.Value
        ' The capture runs from "Data Source=" to the next semicolon. For "Provider=X;Data
        ' Source=D:\data\list.xlsx;Mode=Read" it yields "D:\data\list.xlsx". If Data Source is the
        ' last entry and has no trailing semicolon, there is no match, the group value is empty,
        ' and the check below fails.
        Dim dataSourceMatch = Regex.Match(connectionString, "Data Source=(?<DataSource>[^;]*);")

        Dim workDataSourceValue = dataSourceMatch.Groups("DataSource").Value

        If String.IsNullOrEmpty(workDataSourceValue) Then
            Return False
        End If

        'データソースの検証
        Dim workDataSource As New System.IO.FileInfo(workDataSourceValue)

        If workDataSource.Exists = False Then
            Return False
        End If

        Dim answerDataSource = FileUtility.ResourceFileInDocument(New System.IO.FileInfo(FileName))

        ' String.Equals is ordinal, so the same path written with different letter case fails.
        If String.Equals(workDataSource.FullName, answerDataSource.FullName) = False Then

            Return False
        End If

        If workMailMerge.DataSourceObject Is Nothing Then
            Return False
        End If

        Dim workTargetParagraph = WorkDocument.GetParagraph(TargetText, True, False, True)

        Dim workTargetRuns = GetRuns(workTargetParagraph, TargetText)

        ' GetRuns returns Nothing only when the paragraph has no begin or no separate field
        ' character. A wrong order gives an empty sequence instead, which fails at the text
        ' comparison.
        If workTargetRuns Is Nothing Then
            Return False
        End If

        Dim workTextString = GetRunsText(workTargetRuns)

        If workTextString.Equals(AnswerText) = False Then
            Return False
        End If


        Return True
    End Function

    ''' <summary>
    ''' The begin and separate runs are searched among all descendant runs, but the text run only
    ''' among direct child runs, by exact match of its first Text. The result holds the runs
    ''' strictly between the first begin and first separate. They are kept only if the separate run
    ''' comes before the text run.
    ''' </summary>
    Private Function GetRuns(targetParagraph As Paragraph, TargetRunText As String) As IEnumerable(Of Run)


        Dim targetRuns = targetParagraph.Descendants(Of Run)()

        '境界となるRunを取得
        Dim beginRun = targetRuns.FirstOrDefault(Function(r)
                                                     Return r.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Begin
                                                 End Function)

        If beginRun Is Nothing Then
            Return Nothing
        End If
        Dim beginRunIndex = targetRuns.IndexOf(beginRun)

        Dim separateRun = targetRuns.FirstOrDefault(Function(r)
                                                        Return r.Descendants(Of FieldChar)().FirstOrDefault() IsNot Nothing AndAlso r.Descendants(Of FieldChar)().FirstOrDefault().FieldCharType.Value = FieldCharValues.Separate
                                                    End Function)
        If separateRun Is Nothing Then
            Return Nothing
        End If
        Dim separateRunIndex = targetRuns.IndexOf(separateRun)

        Dim targetTextRun = targetParagraph.Elements(Of Run)().Where(Function(r)
                                                                         Return r.Elements(Of Text)().FirstOrDefault() IsNot Nothing AndAlso TargetRunText.Equals(r.Elements(Of Text).FirstOrDefault().Text)
                                                                     End Function).FirstOrDefault()

        Dim targetTextRunIndex = targetRuns.IndexOf(targetTextRun)

        ' Where is deferred, so the index lookups run when GetRunsText enumerates the result. For
        ' runs [begin, " MERGEFIELD ", "会社名 ", separate, result, end, TargetText] at indexes 0–6,
        ' runs 1 and 2 are kept, giving AnswerText.
        Dim targetSearchRuns = targetRuns.Where(Function(r)
                                                    Dim innerIndex = targetRuns.IndexOf(r)
                                                    Return beginRunIndex < innerIndex AndAlso innerIndex < separateRunIndex AndAlso separateRunIndex < targetTextRunIndex
                                                End Function)
        Return targetSearchRuns

    End Function

    ''' <summary>
    ''' Joins each run's InnerText in order. An empty sequence gives an empty string.
    ''' </summary>
    Private Function GetRunsText(Runs As IEnumerable(Of Run)) As String

        Dim textBuilder As New System.Text.StringBuilder()

        For Each targetRun In Runs
            Dim runText = targetRun.InnerText
            If runText IsNot Nothing Then
                textBuilder.Append(runText)
            End If
        Next

        Return textBuilder.ToString()

    End Function

End Class
