Imports System.Text.RegularExpressions

Public Class ActiveDirectoryOrganisationUnit
    ''' <summary>
    ''' Gives the organisation units of a distinguished name, outermost first, joined by "/", with
    ''' the "OU=" prefixes and escapes taken off. For example,
    ''' "CN=Ann,OU=Staff,OU=School,DC=example,DC=com" gives "School/Staff". A name without units,
    ''' or Nothing, gives an empty string.
    ''' </summary>
    Public Shared Function GenerateSafeOrganisationUnitName(DistinguishedName As String) As String
        If DistinguishedName Is Nothing Then Return String.Empty
        Dim Units = Regex.Split(DistinguishedName, "(?<!\\),").
            Select(Function(t) t.Trim).
            Where(Function(t) t.StartsWith("OU=", StringComparison.OrdinalIgnoreCase)).
            Select(Function(t) Regex.Replace(t.Substring(3).Trim, "\\(.)", "$1")).
            Reverse
        Return String.Join("/", Units)
    End Function
End Class
