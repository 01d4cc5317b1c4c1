' Declares a Computer class that has no members; only directory-services types are imported.
Imports System.DirectoryServices

Public Class Computer
End Class
