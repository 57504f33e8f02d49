' Checks that a macro is stored with the exact expected source and bound to a shortcut, and that
' no run keeps both underline and shading. VerifyInner and VerifyRealInner do the same three steps
' in the same order. First each requires a key-map entry in the CustomizationPart with
' ShortcutKeyCode and MacroName. Then it compares the macro body from a Word15Status against
' either accepted listing through IsSameMacro. Last it scans the body's run properties. The two
' differ only in where the status comes from: WorkOfficeManager.LastStatus, or the current
' RealTestContent's LastStatuses looked up by TaskRow.ProjectRow.
Imports System.Collections.Generic
Imports System.Linq
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Office
Imports DocumentFormat.OpenXml.Office.Word
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_4_5
    Inherits AbstractWordprocessingDocumentVerifier

#Region "private property"
    ''' <summary>
    ''' Compared as text against KeyCodePrimary.InnerText, so leading zeros and letter case must
    ''' match exactly.
    ''' </summary>
    Private Const ShortcutKeyCode As String = "0269"
    ''' <summary>
    ''' Must equal the key-map entry's MacroName text in full, including the PROJECT.NEWMACROS
    ''' prefix, under an ordinal comparison.
    ''' </summary>
    Private Const MacroName As String = "PROJECT.NEWMACROS.下線と網かけ"

    ''' <summary>
    ''' マクロコード
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly AnswerMacroCode_a As New List(Of String)(New String() {
            "Sub 下線と網かけ()",
            "'",
            "' 下線と網かけ Macro",
            "'",
            "'",
            "    Selection.Font.UnderlineColor = wdColorAutomatic",
            "    Selection.Font.Underline = wdUnderlineSingle",
            "    With Selection.Font.Shading",
            "        If .Texture = wdTextureNone Then",
            "            .Texture = wdTexture15Percent",
            "            .ForegroundPatternColor = wdColorBlack",
            "            .BackgroundPatternColor = wdColorWhite",
            "        Else",
            "            .Texture = wdTextureNone",
            "        End If",
            "    End With",
            "End Sub"
        })

    ''' <summary>
    ''' Holds the same statements as AnswerMacroCode_a, with the underline lines moved after the
    ''' shading block; either order is accepted.
    ''' </summary>
    Private Shared ReadOnly AnswerMacroCode_b As New List(Of String)(New String() {
            "Sub 下線と網かけ()",
            "'",
            "' 下線と網かけ Macro",
            "'",
            "'",
            "    With Selection.Font.Shading",
            "        If .Texture = wdTextureNone Then",
            "            .Texture = wdTexture15Percent",
            "            .ForegroundPatternColor = wdColorBlack",
            "            .BackgroundPatternColor = wdColorWhite",
            "        Else",
            "            .Texture = wdTextureNone",
            "        End If",
            "    End With",
            "    Selection.Font.UnderlineColor = wdColorAutomatic",
            "    Selection.Font.Underline = wdUnderlineSingle",
            "End Sub"
        })
#End Region

#Region "public property"

#End Region

#Region "constructor"
    Public Sub New()

    End Sub

#End Region

#Region "override method"
    ''' <summary>
    ''' Fails at the first missing piece: no CustomizationPart, no matching shortcut entry, a body
    ''' matching neither listing, or a run still carrying both formats.
    ''' </summary>
    Protected Overrides Function VerifyInner() As Boolean
        Dim customizationPart As CustomizationPart = WorkDocument.Document.MainDocumentPart.CustomizationPart

        If customizationPart Is Nothing Then
            Return False
        End If

        Dim tcg As TemplateCommandGroup = CType(customizationPart.RootElement, TemplateCommandGroup)

        'ショートカットキー
        Dim KeyMapCustomizations As KeyMapCustomizations = tcg.Elements(Of KeyMapCustomizations)().FirstOrDefault
        Dim shortcutAssigned As Boolean = False
        ' Every entry is examined, and one entry matching both key code and macro name is enough.
        ' Entries for other keys, or without a MacroKeyboardCustomization, are skipped.
        For Each KeyMapEntry As KeyMapEntry In KeyMapCustomizations.Elements(Of KeyMapEntry)()
            If Not ShortcutKeyCode.Equals(KeyMapEntry.KeyCodePrimary.InnerText) Then
                Continue For
            End If

            Dim MacroKeyboardCustomization As MacroKeyboardCustomization = KeyMapEntry.MacroKeyboardCustomization
            If MacroKeyboardCustomization Is Nothing Then
                Continue For
            End If

            If Not MacroName.Equals(MacroKeyboardCustomization.MacroName.InnerText) Then
                Continue For
            End If
            shortcutAssigned = True
        Next
        If Not shortcutAssigned Then
            Return False
        End If

        ' The macro body is read from the last captured Word15Status, not from the document file.
        Dim LastStatus As Word16Manager.Word15Status = WorkOfficeManager.LastStatus
        ' And does not short-circuit, so both listings are always compared. The check fails only
        ' when the body matches neither AnswerMacroCode_a nor AnswerMacroCode_b.
        If (Not IsSameMacro(LastStatus, "下線と網かけ", AnswerMacroCode_a) And Not IsSameMacro(LastStatus, "下線と網かけ", AnswerMacroCode_b)) Then
            Return False
        End If


        ' Only the presence of Underline and Shading elements counts, not their values. The
        ' formatting must have been removed again, so any run holding both elements fails.
        'フォントの網かけは外されているかを確認する
        For Each runp As RunProperties In WorkDocument.Body.Descendants(Of RunProperties)
            ' Only RunProperties under Body are scanned, so headers, footers and other parts are
            ' not examined.
            If runp.Underline IsNot Nothing And runp.Shading IsNot Nothing Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Runs the same steps as VerifyInner. The only change is that the Word15Status is taken from
    ''' the current RealTestContent's LastStatuses, keyed by TaskRow.ProjectRow.
    ''' </summary>
    Protected Overrides Function VerifyRealInner() As Boolean
        Dim customizationPart As CustomizationPart = WorkDocument.Document.MainDocumentPart.CustomizationPart

        If customizationPart Is Nothing Then
            Return False
        End If

        Dim tcg As TemplateCommandGroup = CType(customizationPart.RootElement, TemplateCommandGroup)

        'ショートカットキー
        Dim KeyMapCustomizations As KeyMapCustomizations = tcg.Elements(Of KeyMapCustomizations)().FirstOrDefault
        Dim shortcutAssigned As Boolean = False
        For Each KeyMapEntry As KeyMapEntry In KeyMapCustomizations.Elements(Of KeyMapEntry)()
            If Not ShortcutKeyCode.Equals(KeyMapEntry.KeyCodePrimary.InnerText) Then
                Continue For
            End If

            Dim MacroKeyboardCustomization As MacroKeyboardCustomization = KeyMapEntry.MacroKeyboardCustomization
            If MacroKeyboardCustomization Is Nothing Then
                Continue For
            End If

            If Not MacroName.Equals(MacroKeyboardCustomization.MacroName.InnerText) Then
                Continue For
            End If
            shortcutAssigned = True
        Next
        If Not shortcutAssigned Then
            Return False
        End If

        Dim testContent As Mos2016.Core.RealTestContent = TestManager.Instance.CurrentTestContent
        Dim LastStatus As Word16Manager.Word15Status = testContent.LastStatuses(TaskRow.ProjectRow)

        If (Not IsSameMacro(LastStatus, "下線と網かけ", AnswerMacroCode_a) And Not IsSameMacro(LastStatus, "下線と網かけ", AnswerMacroCode_b)) Then
            Return False
        End If


        'フォントの網かけは外されているかを確認する
        For Each runp As RunProperties In WorkDocument.Body.Descendants(Of RunProperties)
            ' A run that keeps both an Underline and a Shading element fails, exactly as in
            ' VerifyInner.
            If runp.Underline IsNot Nothing And runp.Shading IsNot Nothing Then
                Return False
            End If
        Next

        Return True
    End Function
#End Region

#Region "other method"
    ''' <summary>
    ''' Uses only the first and last characters of targetText. The first run containing the first
    ''' character opens the span, and each later run is added. The run containing the last character
    ''' is added and stops the walk. Example: targetText "AB" with runs "x", "A", "y", "B", "z"
    ''' gives "A", "y", "B". A p of Nothing returns Nothing, not an empty list.
    ''' </summary>
    Private Function GetRuns(p As Paragraph, targetText As String) As IEnumerable(Of Run)
        Dim result As New List(Of Run)

        If p Is Nothing Then
            Return Nothing
        End If

        Dim flg As Boolean = False
        For Each r As Run In p.Descendants(Of Run)
            ' The first branch wins while flg is False. So a single run holding both characters
            ' only opens the span, and the walk continues to a later run with the last character.
            ' An empty targetText makes Substring throw.
            If r.InnerText.Contains(targetText.Substring(0, 1)) And flg = False Then
                result.Add(r)
                flg = True

            ElseIf r.InnerText.Contains(targetText.Substring(targetText.Length - 1, 1)) Then
                result.Add(r)
                Exit For
            ElseIf flg = True Then
                result.Add(r)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' The MacroName parameter shadows the class constant. Callers pass the bare macro name, not
    ''' the PROJECT.NEWMACROS form used for the shortcut.
    ''' </summary>
    Private Function IsSameMacro(LastStatus As Word16Manager.Word15Status, MacroName As String, AnswerMacroCode As List(Of String)) As Boolean

        Dim MacroNamesAndBody As Dictionary(Of String, String) = LastStatus.MacroNamesAndBody
        Dim macroLines() As String
        ' Checking the key first returns False for an absent macro instead of letting Item throw.
        If Not MacroNamesAndBody.ContainsKey(MacroName) Then
            Return False
        End If
        ' Splitting on CRLF turns a trailing line break into an extra empty element. Example: a
        ' 17-line body ending in CRLF yields 18 elements and fails the count check below.
        macroLines = Split(MacroNamesAndBody.Item(MacroName), vbCrLf, , vbBinaryCompare)

        If macroLines Is Nothing Then
            Return False
        End If

        If macroLines.Count <> AnswerMacroCode.Count Then
            Return False
        End If

        For i As Integer = 0 To AnswerMacroCode.Count - 1
            ' Equals is ordinal, so a difference in indentation, trailing spaces or case fails the
            ' match.
            If Not AnswerMacroCode(i).Equals(macroLines(i))
                Return False
            End If
        Next

        Return True
    End Function

#End Region

End Class
