' Stand-in for the word processor's mail merge objects (Microsoft.Office.Interop.Word); see
' Application.vb.

Public Class MailMerge
    Private _mainDocumentType As WdMailMergeMainDocType = WdMailMergeMainDocType.wdNotAMergeDocument

    ''' <summary>Nothing until a data source is opened.</summary>
    Public Property DataSource As MailMergeDataSource

    Public Property MainDocumentType As WdMailMergeMainDocType
        Get
            Return _mainDocumentType
        End Get
        Set(value As WdMailMergeMainDocType)
            Console.WriteLine("Word: MailMerge.MainDocumentType {0}", value)
            _mainDocumentType = value
        End Set
    End Property

    Public Sub OpenDataSource(Name As String)
        Console.WriteLine("Word: OpenDataSource {0}", Name)
        ' Only the name is kept here; nothing is opened or checked, unlike the word processor,
        ' which connects to the data source and raises an error when it cannot.
        DataSource = New MailMergeDataSource(Name)
    End Sub
End Class

Public Class MailMergeDataSource
    Private _activeRecord As WdMailMergeActiveRecord = WdMailMergeActiveRecord.wdFirstRecord
    Private _queryString As String

    Public ReadOnly Property Name As String

    Friend Sub New(name As String)
        Me.Name = name
    End Sub

    Public Property ActiveRecord As WdMailMergeActiveRecord
        Get
            Return _activeRecord
        End Get
        Set(value As WdMailMergeActiveRecord)
            Console.WriteLine("Word: DataSource.ActiveRecord {0}", value)
            _activeRecord = value
        End Set
    End Property

    Public Property QueryString As String
        Get
            Return _queryString
        End Get
        Set(value As String)
            Console.WriteLine("Word: DataSource.QueryString {0}", value)
            _queryString = value
        End Set
    End Property
End Class
