Imports System.IO
Imports Microsoft.Office.Interop.Word
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core

Public Class Exam1VerifierTests
    Private Const Field As String = "<w:r><w:fldChar w:fldCharType=""begin""/></w:r><w:r><w:instrText xml:space=""preserve"">{0}</w:instrText></w:r>" &
        "<w:r><w:fldChar w:fldCharType=""separate""/></w:r><w:r><w:t>{1}</w:t></w:r><w:r><w:fldChar w:fldCharType=""end""/></w:r>"

    <Fact>
    Public Sub Verifier1_3_1_MergeFieldAfterPostMark()
        Dim paragraph = Function(code As String) Docx("<w:p><w:r><w:t>〒</w:t></w:r>" & String.Format(Field, code, "«郵便番号»") & "</w:p>")
        Assert.True(Verify(Of Verifier1_3_1)(paragraph(" MERGEFIELD 郵便番号 ")))
        Assert.False(Verify(Of Verifier1_3_1)(paragraph(" MERGEFIELD 住所 ")))
    End Sub

    <Fact>
    Public Sub Verifier1_3_2_PaymentInTheListAndMergedFields()
        Dim fields = {"郵便番号 244-0801", "お届け先 神奈川県横浜市戸塚区品濃町 x-xx-123", "姓 山田", "商品1 モカシン", "金額1 9560", "商品2 ", "金額2 "}
        Dim work = Docx(String.Concat(fields.Select(Function(f) "<w:p>" & String.Format(Field, " MERGEFIELD " & f.Split({" "c}, 2)(0) & " ", f.Split({" "c}, 2)(1)) & "</w:p>")))
        Dim list = Path.Combine(Path.GetDirectoryName(work), "発送先リスト_bp.mdb")
        Database(list, "CREATE TABLE リスト (お客様ID INTEGER, 姓 TEXT, 名 TEXT, 支払い TEXT)", "INSERT INTO リスト VALUES (201302, '山田', '花子', '未')")
        Assert.False(Verify(Of Verifier1_3_2)(work))
        Database(list, "UPDATE リスト SET 支払い = '済'")
        Assert.True(Verify(Of Verifier1_3_2)(work))
    End Sub

    <Fact>
    Public Sub Verifier1_4_3_AllMarkupFinalViewAndBalloons()
        Using New SavedUserState()
            WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(1)
            Dim work = Docx("<w:p/>")
            Dim manager As New Word16Manager()
            manager.OpenDocument(New FileInfo(work))
            manager.CloseDocument()
            Assert.False(Verify(Of Verifier1_4_3)(work, manager:=manager))
            manager.OpenDocument(New FileInfo(work))
            manager.Application.ActiveWindow.View.RevisionsFilter.Markup = WdRevisionsMarkup.wdRevisionsMarkupAll
            manager.CloseDocument()
            Assert.True(Verify(Of Verifier1_4_3)(work, manager:=manager))
            Assert.True(Verify(Of Verifier1_4_3)(work, mode:=TestMode.Test, manager:=manager))
            WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(2)
            Assert.False(Verify(Of Verifier1_4_3)(work, manager:=manager))
        End Using
    End Sub

    <Fact>
    Public Sub Verifier1_4_5_DeveloperTab()
        Using New SavedUserState()
            Dim work = Docx("<w:p/>")
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(0)
            Assert.False(Verify(Of Verifier1_4_5)(work))
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
            Assert.True(Verify(Of Verifier1_4_5)(work))
        End Using
    End Sub
End Class
