' Checks a protected work document against the answer. DocumentProtection must exist with the same
' enforcement and formatting values, and no latent style entry may carry a Locked attribute. The
' settings must have no AutoFormatOverride, StyleLockThemesPart, StyleLockStylesPart or edit
' attribute. Then, for each listed text, the runs of the matching paragraph must agree with the
' answer's run by run in font size and complex-script font size. The first failed check returns
' False.
Imports Zalrovan.Mos.Mos2016.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Public Class Verifier1_5_5
    Inherits AbstractWordprocessingDocumentVerifier

    Private Shared ReadOnly TargetTexts As New List(Of String) From {"簡単に作れる！ロールパンのレシピ",
"作り方",
"※1次発酵",
"※2次発酵"}


    Protected Overrides Function VerifyInner() As Boolean
        Dim workDP As DocumentProtection = WorkDocument.Settings.DocumentProtection
        If workDP Is Nothing Then
            Return False
        End If
        Dim answerDP As DocumentProtection = AnswerDocument.Settings.DocumentProtection
        '※5　startEnforcement 属性の値が同じである
        '※6　formatting 属性の値が同じである

        Dim workSD = WorkDocument.StyleDefinitionsPart.Styles
        Dim answerSD = AnswerDocument.StyleDefinitionsPart.Styles
        ' Any Locked attribute on a latent style entry fails, whatever its value.
        For Each ls As LatentStyleExceptionInfo In workSD.LatentStyles
            If Not ls.Locked Is Nothing Then
                Return False
            End If
        Next

        ' OnOffValue.Value is a Boolean, so values written differently but meaning the same, such
        ' as 1 and true, compare equal.
        If Not workDP.Enforcement.Value.Equals(answerDP.Enforcement.Value) Then
            Return False
        End If
        If Not workDP.Formatting.Value.Equals(answerDP.Formatting.Value) Then
            Return False
        End If
        If Not WorkDocument.Settings.AutoFormatOverride Is Nothing Then
            Return False
        End If
        If Not WorkDocument.Settings.StyleLockThemesPart Is Nothing Then
            Return False
        End If
        If Not WorkDocument.Settings.StyleLockStylesPart Is Nothing Then
            Return False
        End If
        ' An edit attribute of any value fails, so only enforcement and formatting are left to
        ' judge the protection.
        If Not WorkDocument.Settings.DocumentProtection.Edit Is Nothing Then
            Return False
        End If

        '1)ワークDOCの適用範囲がアドバイスDOCの適用範囲と一致している
        For Each tt As String In TargetTexts
            Dim workPara = WorkDocument.GetParagraph(tt, True, False, True)
            If workPara Is Nothing Then
                Return False
            End If
            Dim answerPara = AnswerDocument.GetParagraph(tt, True, False, True)
            Dim workR = workPara.Elements(Of Run)()
            If workR Is Nothing Then
                Return False
            End If
            Dim answerR = answerPara.Elements(Of Run)()
            ' Run counts must match, so the text must be split into the same number of runs; runs
            ' are then paired by index.
            If workR.Count <> answerR.Count Then
                Return False
            End If
            For j = 0 To answerR.Count - 1
                Dim workRP As RunProperties = workR.ElementAtOrDefault(j).RunProperties
                Dim answerRP As RunProperties = answerR.ElementAtOrDefault(j).RunProperties
                ' FontSize is in half-points, so a value of 28 means 14 pt.
                If Not IsSameVal_OpenXmlLeafElement(workRP.GetFirstChild(Of FontSize), answerRP.GetFirstChild(Of FontSize)) Then
                    Return False
                End If
                If Not IsSameVal_OpenXmlLeafElement(workRP.GetFirstChild(Of FontSizeComplexScript), answerRP.GetFirstChild(Of FontSizeComplexScript)) Then
                    Return False
                End If

            Next
        Next

        Return True
    End Function
End Class
