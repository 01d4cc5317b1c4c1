' Maps ExternalJobs rows: a typed job with its creator, creation time and JSON arguments.
Namespace External

    <DatabaseTableName("ExternalJobs")>
    Public Class ExternalJob

        Public Property Id As Guid
        ''' <summary>
        ''' Tagged DbType.String, so the enum Type is marked as a text column.
        ''' </summary>
        <DatabaseFieldType(System.Data.DbType.String)> Public Property Type As ExternalJobType
        Public Property CreatedDateTime As Date
        Public Property CreatedBy As String
        Public Property JsonArgs As String

    End Class

End Namespace
