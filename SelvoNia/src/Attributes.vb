''' <summary>
''' Declares attribute classes that tag types and fields with a database table name, column name,
''' column type or display type, or that act as bare flags. Each one only stores what its
''' constructor gets. Other files here apply them, such as DatabaseTableName on Company and
''' NonPersistent on Device.Actions.
''' </summary>
Public NotInheritable Class DatabaseTableNameAttribute
    Inherits System.Attribute

    Public Property TableName As String

    Public Sub New(Name As String)
        TableName = Name
    End Sub
End Class

Public NotInheritable Class DatabaseFieldNameAttribute
    Inherits System.Attribute

    Public Property FieldName As String

    Public Sub New(Name As String)
        FieldName = Name
    End Sub
End Class

Public NotInheritable Class DisplayTypeAttribute
    Inherits System.Attribute

    Public Sub New(DisplayType As System.Type)
        TypeToDisplay = DisplayType
    End Sub

    Public Property TypeToDisplay As Type
End Class

''' <summary>
''' Carries no data; applying it is the whole signal, as with the other empty attributes below.
''' </summary>
Public NotInheritable Class ListIndexAttribute
    Inherits System.Attribute

End Class

Public NotInheritable Class DatabaseFieldTypeAttribute
    Inherits System.Attribute

    Public Sub New(FieldType As DbType)
        DatabaseType = FieldType
    End Sub

    Public Property DatabaseType As DbType
End Class

Public NotInheritable Class DatabasePrimaryKeyAttribute
    Inherits System.Attribute

End Class

Public NotInheritable Class NonPersistentAttribute
    Inherits System.Attribute

End Class


Public NotInheritable Class NonNullableAttribute
    Inherits System.Attribute

End Class

Public NotInheritable Class IsUpdateWhereOperatorAttribute
    Inherits System.Attribute

End Class
