' Requires the style applied to each listed step text to match between the work and answer
' documents. VerifyInner looks up each text's style with GetStyleByText and passes the pair to
' IsSameStyle. IsSameStyle compares style names, then checks only whether italic, complex-script
' italic and color are present in the run properties, not their values.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing
Public Class Verifier1_5_3
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' Thirteen step texts; each must resolve to a style in the work document, and the first
    ''' mismatch ends the check.
    ''' </summary>
    Private Shared ReadOnly TargetTexts As New List(Of String) From {
        "ボールに強力粉、砂糖、塩をふるい入れ、さらにドライイーストを入れて軽くまぜる。",
"次に牛乳、溶き卵を入れて混ぜこむ。",
"生地がまとまってきたら、柔らかくしたバターを入れてさらに混ぜる。",
"生地をひとまとめにして、打ち粉をふった台の上でこねる。",
"生地を丸めてバターを塗ったボールに入れ、ラップをかける。※1次発酵",
"室温25度で50分、レンジを使う場合は40分ほどおく。",
"生地を9等分して、小さく丸める。",
"ラップをかけて20分ほどおく。",
"生地を細めの涙形にめん棒でのばし、太い方から転がすように巻いていく。",
"天板に並べ、濡れ布巾をかける。※2次発酵",
"室温25度で30分、レンジを使う場合は40分ほどおく。",
"オーブンを180℃に予熱する間に、パンの表面にドリュールをはけで塗る。",
"予熱が完了したら、22~24分ほど焼く。"}


    Protected Overrides Function VerifyInner() As Boolean


        For Each t In TargetTexts
            Dim workStyle = WorkDocument.GetStyleByText(t, False)
            If workStyle Is Nothing Then
                Return False
            End If
            Dim answerStyle = AnswerDocument.GetStyleByText(t, False)
            If Not IsSameStyle(workStyle, answerStyle) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Function IsSameStyle(ByVal workStyle As Style, ByVal answerStyle As Style) As Boolean
        If Not IsSameVal_OpenXmlSimpleType(workStyle.StyleName.Val, answerStyle.StyleName.Val, Nothing) Then
            Return False
        End If

        ' Xor fails when exactly one style has run properties; when neither has any, the names
        ' alone decide.
        If workStyle.StyleRunProperties Is Nothing Xor answerStyle.StyleRunProperties Is Nothing Then
            Return False
        ElseIf answerStyle.StyleRunProperties Is Nothing AndAlso answerStyle.StyleRunProperties Is Nothing Then
            Return True
        End If
        ' Presence only: both styles having an italic element passes even if its values differ.
        If workStyle.StyleRunProperties.Italic Is Nothing Xor answerStyle.StyleRunProperties.Italic Is Nothing Then
            Return False
        End If
        If workStyle.StyleRunProperties.ItalicComplexScript Is Nothing Xor answerStyle.StyleRunProperties.ItalicComplexScript Is Nothing Then
            Return False
        End If
        If workStyle.StyleRunProperties.Color Is Nothing Xor answerStyle.StyleRunProperties.Color Is Nothing Then
            Return False
        End If

        Return True
    End Function
End Class
