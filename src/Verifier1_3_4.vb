' Grades the company-name style task by comparing the work document with the answer document and
' stopping at the first check that fails. VerifyInner first calls IsSameStyle to compare the "社名"
' style's based-on and primary-style elements, its lack of paragraph formatting, its fonts, its
' color and its size. It then requires that the Normal, header and footer styles declare no font
' size of their own. Last, it requires the VBA supplementary data to list an Mcd entry whose name
' equals MacroName. IsSameStyle2 compares only the Rsid of one named style in both documents.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Office.CustomUI
Imports DocumentFormat.OpenXml.Packaging
Imports Vml = DocumentFormat.OpenXml.Vml
Imports Wp = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports a = DocumentFormat.OpenXml.Drawing
Imports DocumentFormat.OpenXml.Office.Word
Imports System.Text
Imports Zalrovan.Mos.Mos2016.Core
Public Class Verifier1_3_4
    Inherits AbstractWordprocessingDocumentVerifier

    ''' <summary>
    ''' The name is compared with String.Equals, so it must match the stored Mcd macro name exactly,
    ''' including the module-qualified prefix and letter case.
    ''' </summary>
    Private Const MacroName = "PROJECT.NEWMACROS.太字幅"
    Public Sub New()

    End Sub
    Protected Overrides Function VerifyInner() As Boolean

        If Not IsSameStyle() Then
            Return False
        End If

        Dim normalStyle = WorkDocument.GetStyleByName("Normal")
        ' Any FontSize under the Normal style means a size was set on it, so the check passes only
        ' when Normal declares no size of its own; header and footer follow the same rule below.
        Dim normalFontSize = normalStyle.Descendants(Of FontSize).FirstOrDefault()
        If normalFontSize IsNot Nothing Then
            Return False
        End If

        Dim headerStyle = WorkDocument.GetStyleByName("header")
        Dim headerFontSize = headerStyle.Descendants(Of FontSize).FirstOrDefault()
        If headerFontSize IsNot Nothing Then
            Return False
        End If

        Dim footerStyle = WorkDocument.GetStyleByName("footer")
        Dim footerFontSize = footerStyle.Descendants(Of FontSize).FirstOrDefault()
        If footerFontSize IsNot Nothing Then
            Return False
        End If

        '①VBProjectコンポーネントを確認する（マクロ「太字幅」の存在を確認する）
        Dim vbaSuppData = WorkDocument.Document.MainDocumentPart.VbaProjectPart?.VbaDataPart?.VbaSuppData
        ' The null-conditional chain gives Nothing when there is no VBA project part or no VBA
        ' data part, so a document without macros fails here before the loop runs.
        If vbaSuppData Is Nothing Then
            Return False
        End If
        Dim ovbawarnings = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()

        Dim foundMacro As Boolean = False
        ' The loop keeps scanning after a match, so extra or duplicate macros do not change the
        ' result; one matching name anywhere is enough.
        For Each mcd As Mcd In vbaSuppData.Mcds
            If MacroName.Equals(mcd.MacroName.Value) Then
                foundMacro = True
            End If
        Next

        Return foundMacro
    End Function

    ''' <summary>
    ''' Both documents must contain the "社名" style, because its members are read without null
    ''' checks.
    ''' </summary>
    Private Function IsSameStyle() As Boolean

        Dim wStyle = WorkDocument.GetStyleByName("社名")
        Dim aStyle = AnswerDocument.GetStyleByName("社名")

        '・スタイル名：社名
        If Not IsSameVal_OpenXmlLeafElement(wStyle.BasedOn, aStyle.BasedOn) Then
            Return False
        End If

        'ベーススタイル：(解答にBasedOnの要素があれば、ワークドキュメントにも同じ要素があるか)
        If Not IsSameVal_OpenXmlLeafElement(wStyle.PrimaryStyle, aStyle.PrimaryStyle) Then
            Return False
        End If

        '段落書式：なし 
        If wStyle.StyleParagraphProperties IsNot Nothing Then
            Return False
        End If


        '文字書式
        Dim wRFonts = wStyle.StyleRunProperties.RunFonts
        ' StyleRunProperties and RunFonts are dereferenced directly, so both styles must carry run
        ' properties with an rFonts element.
        Dim aRFonts = aStyle.StyleRunProperties.RunFonts
        'フォント「Century」
        If Not IsSameVal_OpenXmlSimpleType(wRFonts.Ascii, aRFonts.Ascii, Nothing) Then
            Return False
        End If
        'フォント：日本語用["MS P明朝"]
        If wRFonts.EastAsia IsNot Nothing Then
            ' The East Asian font and the complex-script theme font are not matched to the answer;
            ' the work style must simply leave them unset.
            Return False
        End If
        'フォント：その他の文字["Century"] 
        If Not IsSameVal_OpenXmlSimpleType(wRFonts.HighAnsi, aRFonts.HighAnsi, Nothing) Then
            Return False
        End If
        '文字種：複合["ヘブライ語"]
        If wRFonts.ComplexScriptTheme IsNot Nothing Then
            Return False
        End If
        '色：白、背景１
        Dim wColor = wStyle.StyleRunProperties.Color
        Dim aColor = aStyle.StyleRunProperties.Color
        If Not IsSameVal_OpenXmlSimpleType(wColor.Val, aColor.Val, Nothing) Then
            Return False
        End If
        'サイズ [14] PT
        If Not IsSameVal_OpenXmlSimpleType(wStyle.StyleRunProperties.FontSize.Val, aStyle.StyleRunProperties.FontSize.Val, Nothing) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True when neither style has an Rsid, False when only one has it, and otherwise
    ''' compares the two Val attributes.
    ''' </summary>
    Private Function IsSameStyle2(StyleName As String) As Boolean

        Dim wStyle = WorkDocument.GetStyleByName(StyleName)
        Dim aStyle = AnswerDocument.GetStyleByName(StyleName)

        If wStyle.Rsid Is Nothing And aStyle.Rsid IsNot Nothing Then
            Return False
        End If
        If wStyle.Rsid IsNot Nothing And aStyle.Rsid Is Nothing Then
            Return False
        End If
        If wStyle.Rsid IsNot Nothing And aStyle.Rsid IsNot Nothing Then
            If Not IsSameVal_OpenXmlSimpleType(wStyle.Rsid.Val, aStyle.Rsid.Val, Nothing) Then
                Return False
            End If
        End If


        Return True

    End Function

End Class
