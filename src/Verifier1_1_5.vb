' Checks that the work document's "Title" and "Subtitle" styles match the answer document's.
' VerifyInner runs both check functions on each style, in order, and stops at the first failure.
' Each check looks the style up by name in WorkDocument and AnswerDocument. IsValidStyle1 requires
' a primary-style marker and matching paragraph and run properties. IsValidStyle2 compares
' BasedOn, NextParagraphStyle and UIPriority, requires UnhideWhenUsed to be absent, and repeats
' the property comparisons.
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier1_1_5
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Title goes through both checks before Subtitle, and any False returns at once, so later
    ''' checks never run after a failure.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean

        ' 不要スタイルの削除確認
        If Not IsValidStyle1("Title") Then
            Return False
        End If
        If Not IsValidStyle2("Title") Then
            Return False
        End If
        If Not IsValidStyle1("Subtitle") Then
            Return False
        End If
        If Not IsValidStyle2("Subtitle") Then
            Return False
        End If
        Return True

    End Function

    Private Function IsValidStyle1(StyleName As String) As Boolean

        Dim workStyle = WorkDocument.GetStyleByName(StyleName)

        'スタイルチェック
        If (workStyle Is Nothing) Then
            Return False
        End If

        ' The answer style and both of its property blocks are read below without null checks, so
        ' the answer document must define this style with paragraph and run properties.
        Dim answerStyle = AnswerDocument.GetStyleByName(StyleName)

        'プライマリスタイルチェック
        If (workStyle.PrimaryStyle Is Nothing) Then
            Return False
        End If

        '段落書式チェック
        If workStyle.StyleParagraphProperties Is Nothing OrElse Not workStyle.StyleParagraphProperties.OuterXml.Equals(answerStyle.StyleParagraphProperties.OuterXml) Then
            Return False
        End If

        ''Runスタイルチェック
        If workStyle.StyleRunProperties Is Nothing OrElse Not workStyle.StyleRunProperties.OuterXml.Equals(answerStyle.StyleRunProperties.OuterXml) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' This check is stricter than IsValidStyle1: it also matches the style's relationships and UI
    ''' priority.
    ''' </summary>
    Private Function IsValidStyle2(StyleName As String) As Boolean

        Dim workStyle = WorkDocument.GetStyleByName(StyleName)

        'スタイルチェック
        If (workStyle Is Nothing) Then
            Return False
        End If

        Dim answerStyle = AnswerDocument.GetStyleByName(StyleName)

        'BasedOnチェック
        If Not IsSameVal_OpenXmlLeafElement(workStyle.BasedOn, answerStyle.BasedOn) Then
            Return False
        End If

        'NextParagraphStyleチェック
        If Not IsSameVal_OpenXmlLeafElement(workStyle.NextParagraphStyle, answerStyle.NextParagraphStyle) Then
            Return False
        End If

        'UIPriorityチェック
        If Not IsSameVal_OpenXmlLeafElement(workStyle.UIPriority, answerStyle.UIPriority) Then
            Return False
        End If

        'UnhideWhenUsedチェック
        If Not workStyle.UnhideWhenUsed Is Nothing Then
            Return False
        End If

        '段落書式チェック
        If workStyle.StyleParagraphProperties Is Nothing OrElse Not workStyle.StyleParagraphProperties.OuterXml.Equals(answerStyle.StyleParagraphProperties.OuterXml) Then
            Return False
        End If

        ''Runスタイルチェック
        If workStyle.StyleRunProperties Is Nothing OrElse Not workStyle.StyleRunProperties.OuterXml.Equals(answerStyle.StyleRunProperties.OuterXml) Then
            Return False
        End If

        Return True

    End Function

End Class
