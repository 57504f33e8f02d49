' Stand-in enums of the word processor's automation interface (Microsoft.Office.Interop.Word),
' with the word processor's own values; only the members that are used.

Public Enum WdMailMergeMainDocType
    wdNotAMergeDocument = -1
    wdFormLetters = 0
End Enum

Public Enum WdMailMergeActiveRecord
    wdFirstRecord = -4
    wdNextDataSourceRecord = -8
End Enum

Public Enum WdRevisionsMarkup
    wdRevisionsMarkupSimple = 1
    wdRevisionsMarkupAll = 2
End Enum

Public Enum WdRevisionsView
    wdRevisionsViewFinal = 0
End Enum
