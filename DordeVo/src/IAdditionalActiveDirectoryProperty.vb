''' <summary>
''' Exposes two settable strings: an Active Directory field name and a structure field name.
''' </summary>
Public Interface IAdditionalActiveDirectoryProperty
    Property ActiveDirectoryFieldName As String
    Property StructureFieldName As String
End Interface
