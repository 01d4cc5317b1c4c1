''' <summary>
''' Maps one directory attribute (ActiveDirectoryFieldName) to the UserRecord property it fills
''' (StructureFieldName).
''' </summary>
Public Class AdditionalActiveDirectoryProperty
    Implements IAdditionalActiveDirectoryProperty
    Public Property ActiveDirectoryFieldName As String Implements IAdditionalActiveDirectoryProperty.ActiveDirectoryFieldName
    Public Property StructureFieldName As String Implements IAdditionalActiveDirectoryProperty.StructureFieldName
End Class
