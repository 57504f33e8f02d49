Imports System.IO
Imports System.Text.RegularExpressions
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Wordprocessing
Imports Zalrovan.Mos.Mos2016.Core

Public Class Verifier5_5_4
   Inherits AbstractWordprocessingDocumentVerifier

   'Excel側のファイル名
   Private Const FileName As String = "生徒名簿_bp.xlsx"

   ' Excelデータの答え
   Private Const AnswerText As String = "千葉県千葉市美浜区中瀬1-*"

   ''' <summary>
   ''' Passes when the document is a form-letter mail merge linked to the course's 生徒名簿_bp.xlsx
   ''' and cell E5 of Sheet1 in that file holds the expected text.
   ''' </summary>
   Protected Overrides Function VerifyInner() As Boolean

      Dim workSettings As DocumentFormat.OpenXml.Wordprocessing.Settings = WorkDocument.Settings.Base

      '宛先の選択がされているかの確認
      Dim WorkMailMerge As MailMerge = workSettings.Elements(Of MailMerge)().FirstOrDefault()
      If WorkMailMerge Is Nothing Then
         Return False
      End If

      ' 差し込み文書の種類がレターであるか。
      If WorkMailMerge.MainDocumentType.Val.Value <> DocumentFormat.OpenXml.Wordprocessing.MailMergeDocumentValues.FormLetter Then
         Return False
      End If

      '接続情報の取得
      If WorkMailMerge.ConnectString Is Nothing Then
         Return False
      End If

      ' The path is the text after Data Source= up to the next semicolon. When the pattern does
      ' not match, the group value is an empty string and the check below fails.
      Dim WorkConnectString As String = WorkMailMerge.ConnectString.Val.Value
      'データソースの設定データの要素検索
      Dim WorkMatch As Match = _
          Regex.Match(WorkConnectString, "Data Source=(?<DataSource>[^;]*);")

      '宛先データの存在確認
      Dim workDataSourcePath As String = WorkMatch.Groups("DataSource").Value

      If String.IsNullOrEmpty(workDataSourcePath) Then
         Return False
      End If

      ' ファイルの存在確認
      Dim workfile As New FileInfo(workDataSourcePath)
      If workfile.Exists = False Then
         Return False
      End If

      'Excelファイルの適合確認
      Dim answerfile As FileInfo = FileUtility.ResourceFileInDocument(New FileInfo(FileName))
      ' String.Equals compares ordinally and case-sensitively. The merge must therefore point
      ' at the very file in the course resource folder, with identical path text, not at a copy
      ' elsewhere.
      If String.Equals(workfile.FullName, answerfile.FullName) = False Then
         Return False
      End If

      ' The linked file's own cell is read, so its content is checked as well as its location.
      Dim WorkCellValue As String = XLGetCellValue(workfile.FullName, "Sheet1", "E5")

      If WorkCellValue.Equals(AnswerText) = False Then
         Return False
      End If

      Return True
   End Function


   ''' <summary>
   ''' Returns the text of one cell, or Nothing when the cell is absent. Throws ArgumentException
   ''' when no sheet has the given name. Shared strings are looked up and Booleans become TRUE or
   ''' FALSE. Numbers and dates come back as stored.
   ''' </summary>
   Public Function XLGetCellValue(ByVal fileName As String, _
                          ByVal sheetName As String, _
                          ByVal addressName As String) As String
      Dim value As String = Nothing

      ' Open the spreadsheet document for read-only access.
      Using document As SpreadsheetDocument = SpreadsheetDocument.Open(fileName, _
                                                                      False)
         ' Retrieve a reference to the workbook part.
         Dim wbPart As WorkbookPart = document.WorkbookPart

         ' Find the sheet with the supplied name, and then use that 
         ' Sheet object to retrieve a reference to the appropriate
         ' worksheet.
         Dim theSheet As Sheet = wbPart.Workbook.Descendants(Of Sheet)() _
           .Where(Function(s) s.Name = sheetName).FirstOrDefault()

         ' Throw an exception if there is no sheet.
         If (theSheet Is Nothing) Then
            Throw New ArgumentException("sheetName")
         End If

         ' Retrieve a reference to the worksheet part.
         Dim wsPart As WorksheetPart = CType(wbPart.GetPartById(theSheet.Id), _
                                            WorksheetPart)

         ' Use its Worksheet property to get a reference to the cell 
         ' whose address matches the address you've supplied.
         Dim theCell As Cell = wsPart.Worksheet.Descendants(Of Cell)() _
           .Where(Function(c) c.CellReference = addressName).FirstOrDefault()

         ' If the cell doesn't exist, return Nothing.
         If (theCell IsNot Nothing) Then
            value = theCell.InnerText

            ' If the cell represents an integer number, you're done. 
            ' For dates, this code returns the serialized value that 
            ' represents the date. The code handles strings and 
            ' Booleans individually. For shared strings, the code 
            ' looks up the corresponding value in the shared string 
            ' table. For Booleans, the code converts the value into 
            ' the words TRUE or FALSE.
            If (theCell.DataType IsNot Nothing) Then
               Select Case theCell.DataType.Value
                  Case CellValues.SharedString

                     ' For shared strings, look up the value in the
                     ' shared strings table.
                     Dim stringTable As SharedStringTablePart = _
                       wbPart.GetPartsOfType(Of SharedStringTablePart)() _
                       .FirstOrDefault()

                     ' If the shared string table is missing, something is
                     ' wrong. Just return the index that is in
                     ' the cell. Otherwise, look up the correct text in 
                     ' the table.
                     If (stringTable IsNot Nothing) Then
                        ' The cell holds a zero-based index into the shared string table, so
                        ' "3" returns the fourth entry.
                        value = _
                          stringTable.SharedStringTable _
                          .ElementAt(Integer.Parse(value)).InnerText
                     End If

                     Exit Select
                  Case CellValues.Boolean
                     ' Any Boolean value other than "0" reads as TRUE.
                     Select Case value
                        Case "0"
                           value = "FALSE"
                           Exit Select
                        Case Else
                           value = "TRUE"
                           Exit Select
                     End Select
                     Exit Select
               End Select
            End If
         End If
      End Using

      Return value
   End Function
End Class
