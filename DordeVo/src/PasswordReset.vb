' Changes an Active Directory user's password using that user's own current credentials.
' ResetPassword binds to the domain as the user, finds the user's own account by samAccountName,
' and asks the directory to change the password. Any failure comes back in the result structure
' instead of as a thrown exception.
Imports System.DirectoryServices

Public Class PasswordReset
    Structure ResetPasswordResult
        Dim Success As Boolean
        Dim Exception As String
    End Structure

    Public Function ResetPassword(Domain As String, Username As String, Password As String, NewPassword As String) As ResetPasswordResult
        Dim Result As New ResetPasswordResult

        Try
            ' The bind uses the old password, so a wrong current password fails when FindOne first
            ' connects and is reported through the Catch.
            Dim UserRootEntry As New DirectoryEntry("LDAP://" & Domain, Username, Password)
            Dim Searcher As New DirectorySearcher(UserRootEntry) With {
                    .SearchScope = SearchScope.Subtree,
                    .Filter = String.Format("(&(objectClass=user)(samAccountName={0}))", UserActions.EscapeLdapFilterValue(Username))
                }

            Dim FoundUser As SearchResult = Searcher.FindOne
            If Not FoundUser Is Nothing Then
                Dim UserEntry As DirectoryEntry = FoundUser.GetDirectoryEntry
                ' ChangePassword needs both the old and new password, so the old one must still be
                ' correct here.
                UserEntry.Invoke("ChangePassword", New Object() {Password, NewPassword})

                Result.Success = True
            Else
                Result.Success = False
                Result.Exception = "Unable To Locate Your User Account"
            End If
        Catch ex As Exception
            Result.Success = False
            Result.Exception = ex.ToString
        End Try

        Return Result
    End Function

End Class
