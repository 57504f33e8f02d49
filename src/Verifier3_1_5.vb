' Checks the 配布先リスト_bp.mdb list file resolved by FileUtility.ResourceFileInDocument, reading it
' through the Jet OLE DB provider. One aggregate query returns the total row count and the number
' of rows whose 役職 is 和戸市議会議員. The check passes only when there are 13 rows and none of them has
' that title.
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier3_1_5
  Inherits AbstractWordprocessingDocumentVerifier

  Private Const ListFileName As String = "配布先リスト_bp.mdb"
  Private Const TargetSQL As String =
      "SELECT count(*) AS 件数, SUM(IIF(役職 = '和戸市議会議員', 1, 0)) AS 対象件数 " &
      "FROM Office_Address_List"

  Protected Overrides Function VerifyInner() As Boolean

    If Me.VerifyMdbData(TargetSQL) = False Then
      Return False
    End If

    Return True
  End Function

  Protected Function VerifyMdbData(ByVal Sql As String) As Boolean

    Dim RowCount As Integer
    Dim TargetRowCount As Integer
    Dim Result As Boolean
    Dim targetConnection As New System.Data.OleDb.OleDbConnection
    Dim targetCommand As System.Data.OleDb.OleDbCommand
    Dim targetSet As System.Data.OleDb.OleDbDataReader

    RowCount = 0
    TargetRowCount = 0
    Result = False

    ' 課題ファイルの名前を変更し、回答フォルダに置き換え
    Dim listFile As IO.FileInfo = FileUtility.ResourceFileInDocument(New IO.FileInfo(ListFileName))

    ' データベース接続設定
    Try
      With targetConnection
        .ConnectionString = _
            "Provider=Microsoft.Jet.OLEDB.4.0;" & _
            "Data Source=" & listFile.FullName & ";"
      End With

      ' SQL文実行設定
      targetCommand = targetConnection.CreateCommand
      targetCommand.CommandText = TargetSQL

      ' データベース接続
      targetConnection.Open()
      ' SQL文実行
      targetSet = targetCommand.ExecuteReader()

      ' データベース値読取設定（今回は一行のみ）
      Do While targetSet.Read()
        ' The query yields one row; for example 13 and 0 pass, while 13 and 1, or 12 and 0, leave
        ' Result False.
        RowCount = Integer.Parse(targetSet.Item(0).ToString())
        TargetRowCount = Integer.Parse(targetSet.Item(1).ToString())

        ' 検証
        If RowCount = 13 And TargetRowCount = 0 Then
          Result = True
        End If
      Loop

      ' データベースコマンドの処分
      targetConnection.Close()
      targetCommand.Dispose()
      targetConnection.Dispose()


    Catch ex As Exception
      ' Any exception, such as a failed open or a value Integer.Parse cannot read, is shown in a
      ' message box, and the method returns the current Result, which is False unless a passing
      ' row was already read.
      MessageBox.Show(ex.Message, "エラー")
    End Try

    Return Result

  End Function

End Class
