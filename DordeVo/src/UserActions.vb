' Wraps Active Directory queries against one domain, holding service-account credentials given at
' construction. AuthenticateUserCredentials checks a user's own credentials,
' AuthenticateCurrentUser looks up one enabled account by SID, and the GetAllUsers overloads list
' user objects into UserRecord values. Callers choose which attributes to read through property
' mappings, and the OU filter is applied after the search. Each method catches its own exceptions
' and returns a failure result with the exception text.
Imports System.DirectoryServices
Imports System.Reflection
Imports System.Security.Principal

Public Class UserActions
    Public Property ADDomain As String
    Public Property ADUsername As String
    Public Property ADPassword As String
    Public Property ADDomainControllerName As String

    ''' <summary>
    ''' AuthenticateCurrentUser and GetAllUsers bind with the user and password stored here, while
    ''' AuthenticateUserCredentials uses only ADDomain.
    ''' </summary>
    Public Sub New(ActiveDirectoryDomain As String, ActiveDirectoryDomainControllerName As String, ActiveDirectoryUser As String, ActiveDirectoryPassword As String)
        ADDomain = ActiveDirectoryDomain
        ADUsername = ActiveDirectoryUser
        ADPassword = ActiveDirectoryPassword
        ADDomainControllerName = ActiveDirectoryDomainControllerName
    End Sub

    ''' <summary>
    ''' Escapes characters that have meaning in an LDAP filter so the value is matched literally;
    ''' for example "a*b" becomes "a\2ab". Nothing returns Nothing, and an empty string returns an
    ''' empty string.
    ''' </summary>
    Friend Shared Function EscapeLdapFilterValue(Value As String) As String
        If Value Is Nothing Then Return Nothing
        Dim Builder As New System.Text.StringBuilder
        For Each Character As Char In Value
            Select Case Character
                Case "\"c
                    Builder.Append("\5c")
                Case "*"c
                    Builder.Append("\2a")
                Case "("c
                    Builder.Append("\28")
                Case ")"c
                    Builder.Append("\29")
                Case ChrW(0)
                    Builder.Append("\00")
                Case Else
                    Builder.Append(Character)
            End Select
        Next
        Return Builder.ToString
    End Function

    ''' <summary>
    ''' Flags is untyped, so the And runs late-bound on whatever the directory returned. Any value
    ''' with bit 2 set counts as disabled. A value that cannot be converted throws, and the Catch
    ''' then reports the account as disabled.
    ''' </summary>
    Public Function IsAccountEnabled(Flags) As Boolean
        Try
            If (Flags And 2) Then
                Return False
            End If

            '2 = Account Disabled Flag
            '512 = Enabled
            '514 = Disabled

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The SecurityIdentifier constructor throws on text that is not a valid SID string, and also
    ''' on Nothing, so either case returns False.
    ''' </summary>
    Public Function IsValidIdentifier(SSID As String) As Boolean
        Try
            Dim CheckIdentifier = New SecurityIdentifier(SSID)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Structure AuthenticateUserCredentialsResult
        Dim Success As Boolean
        Dim Exception As String
    End Structure

    ''' <summary>
    ''' Binds with the caller's own credentials and searches for the caller's own account. Success
    ''' therefore means the bind was accepted and the account was found. A rejected password
    ''' surfaces as an exception from FindOne rather than as the "Unable To Authenticate User"
    ''' branch.
    ''' </summary>
    Public Function AuthenticateUserCredentials(Username As String, Password As String) As AuthenticateUserCredentialsResult
        Dim Result As New AuthenticateUserCredentialsResult

        Try
            Dim UserRootEntry As New DirectoryEntry("LDAP://" & ADDomain, Username, Password)
            Dim Searcher As New DirectorySearcher(UserRootEntry) With {
        .SearchScope = SearchScope.Subtree,
        .Filter = String.Format("(&(objectClass=user)(samAccountName={0}))", EscapeLdapFilterValue(Username))
    }

            Dim FoundUser As SearchResult = Searcher.FindOne
            If Not FoundUser Is Nothing Then
                Result.Success = True
            Else
                Result.Success = False
                Result.Exception = "Unable To Authenticate User"
            End If

        Catch ex As Exception
            Result.Success = False
            Result.Exception = ex.ToString
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Finds the account by SID using the service credentials. The bitwise matching rule on
    ''' userAccountControl excludes accounts with bit 2 set, so disabled accounts are never
    ''' returned.
    ''' </summary>
    Public Function AuthenticateCurrentUser(AccountSid As String, AdditionalProperties As IEnumerable(Of IAdditionalActiveDirectoryProperty)) As AuthenticateCurrentUserResult
        Dim Result As New AuthenticateCurrentUserResult

        Try
            Dim UserRootEntry As New DirectoryEntry("LDAP://" & ADDomain, ADUsername, ADPassword)
            Dim Searcher As New DirectorySearcher(UserRootEntry) With {
        .SearchScope = SearchScope.Subtree,
        .Filter = String.Format("(&(objectClass=user)(ObjectSID={0})(!(userAccountControl:1.2.840.113556.1.4.803:=2)))", EscapeLdapFilterValue(AccountSid))
    }

            Dim SearchResults = Searcher.FindAll
            ' Exactly one match is required. Zero or several matches give a message such as "2
            ' Record(s) Returned From Active Directory".
            If SearchResults.Count = 1 Then
                Result.Result = New Dictionary(Of String, String)

                For Each User As SearchResult In SearchResults
                    For Each Property_Map As AdditionalActiveDirectoryProperty In AdditionalProperties
                        ' Keys are the AD attribute names. A requested attribute that the account
                        ' lacks throws from Item(0), and a repeated mapping makes Add throw.
                        ' Either way the whole call fails through the Catch.
                        Result.Result.Add(Property_Map.ActiveDirectoryFieldName, User.Properties(Property_Map.ActiveDirectoryFieldName).Item(0).ToString)
                    Next
                Next

                Result.Success = True
            Else
                Result.Success = False
                Result.Exception = String.Format("{0} Record(s) Returned From Active Directory", SearchResults.Count)
            End If

        Catch ex As Exception
            Result.Success = False
            Result.Exception = ex.ToString
        End Try

        Return Result
    End Function

    Public Function GetAllUsersFromAllOUs(AdditionalProperties As IEnumerable(Of IAdditionalActiveDirectoryProperty), IgnoreUserClassSearch As Boolean) As QueryResult
        ' Passing Nothing for the OU list means no OU filter is applied.
        Return GetAllUsers(AdditionalProperties, Nothing, IgnoreUserClassSearch)
    End Function

    Public Function GetAllUsersFromAllOUs(AdditionalProperties As IEnumerable(Of IAdditionalActiveDirectoryProperty)) As QueryResult
        Return GetAllUsers(AdditionalProperties, Nothing, False)
    End Function

    Public Function GetAllUsers(AdditionalProperties As IEnumerable(Of IAdditionalActiveDirectoryProperty), OrganisationUnits As List(Of String)) As QueryResult
        Return GetAllUsers(AdditionalProperties, OrganisationUnits, False)
    End Function

    Public Function GetAllUsers(AdditionalProperties As IEnumerable(Of IAdditionalActiveDirectoryProperty), OrganisationUnits As List(Of String), IgnoreUserClassSearch As Boolean) As QueryResult
        ' Result.Result is created as a concrete List so the cast when adding records always
        ' succeeds.
        Dim Result As New QueryResult With {.Result = New List(Of IActiveDirectoryStructure)}

        Try
            Dim UserRootEntry As New DirectoryEntry("LDAP://" & ADDomain, ADUsername, ADPassword)

            Dim Searcher As New DirectorySearcher(UserRootEntry) With {.SearchScope = SearchScope.Subtree}

            Searcher.PropertiesToLoad.Clear()



            If Not AdditionalProperties Is Nothing Then
                ' When no mapping reads userAccountControl, one targeting EnableRecord is appended
                ' to the caller's own collection. The argument must therefore be a List(Of
                ' AdditionalActiveDirectoryProperty), and later calls with the same list will
                ' already find it.
                Dim CheckUserAccountControl = AdditionalProperties.ToList.Find(Function(t) t.ActiveDirectoryFieldName = "userAccountControl")
                If CheckUserAccountControl Is Nothing Then
                    CType(AdditionalProperties, List(Of AdditionalActiveDirectoryProperty)).Add(New AdditionalActiveDirectoryProperty With {.StructureFieldName = "EnableRecord", .ActiveDirectoryFieldName = "userAccountControl"})
                    Searcher.PropertiesToLoad.Add("userAccountControl")
                End If

                For Each Property_Map In AdditionalProperties
                    Searcher.PropertiesToLoad.Add(Property_Map.ActiveDirectoryFieldName)
                Next

                ' distinguishedName must be loaded because every result is read for it below. When
                ' AdditionalProperties is Nothing, PropertiesToLoad stays empty and the searcher
                ' returns all attributes.
                Dim CheckDistinguishedname = AdditionalProperties.ToList.Find(Function(t) t.ActiveDirectoryFieldName = "distinguishedName")
                If CheckDistinguishedname Is Nothing OrElse String.IsNullOrWhiteSpace(CheckDistinguishedname.ActiveDirectoryFieldName) Then
                    Searcher.PropertiesToLoad.Add("distinguishedName")
                End If
            End If

            ' With IgnoreUserClassSearch set, the searcher keeps its default filter, so every
            ' object class under the domain root is returned.
            If Not IgnoreUserClassSearch Then
                Searcher.Filter = "(objectClass=user)"
            End If

            ' A nonzero PageSize turns on paged searching, letting FindAll return more entries
            ' than the server's per-request limit.
            Searcher.PageSize = 25000
            Dim SearchResults = Searcher.FindAll

            For Each FoundUser As SearchResult In SearchResults
                Dim UserStruct As New UserRecord
                Dim DistinguishedName As String = FoundUser.Properties("distinguishedName").Item(0)
                Dim OUName As String = ActiveDirectoryOrganisationUnit.GenerateSafeOrganisationUnitName(DistinguishedName)
                Dim HasOrganisationUnitsFilter As Boolean = (Not OrganisationUnits Is Nothing) AndAlso OrganisationUnits.Count > 0
                ' Keeps the entry only if some listed OU text is a case-insensitive substring of
                ' the generated OU name. For example, {"sales"} keeps any entry whose generated
                ' name contains "Sales". When nothing matches, Find returns Nothing and the entry
                ' is skipped.
                If HasOrganisationUnitsFilter AndAlso String.IsNullOrWhiteSpace(OrganisationUnits.Find(Function(t) OUName.ToLower.Contains(t.ToLower))) Then
                    Continue For
                End If

                For Each Property_Map In If(AdditionalProperties, New List(Of IAdditionalActiveDirectoryProperty))
                    ' StructureFieldName must match a UserRecord property name, since GetProperty
                    ' is case-sensitive. Each mapped field is set only when the attribute has a
                    ' value, so an object without userAccountControl keeps EnableRecord False.
                    If Property_Map.StructureFieldName.ToLower = "enablerecord" Then
                        If FoundUser.Properties.Contains(Property_Map.ActiveDirectoryFieldName) Then
                            ' The raw flags are turned into a Boolean here rather than being
                            ' copied directly.
                            UserStruct.GetType.GetProperty(Property_Map.StructureFieldName).SetValue(UserStruct, IsAccountEnabled(FoundUser.Properties(Property_Map.ActiveDirectoryFieldName).Item(0)))
                        End If
                    Else
                        If FoundUser.Properties.Contains(Property_Map.ActiveDirectoryFieldName) Then
                            ' The first attribute value is assigned as is. If no property has that
                            ' name, GetProperty returns Nothing and the call fails, which stops
                            ' the whole search through the Catch.
                            UserStruct.GetType.GetProperty(Property_Map.StructureFieldName).SetValue(UserStruct, FoundUser.Properties(Property_Map.ActiveDirectoryFieldName).Item(0))
                        End If
                    End If
                Next

                CType(Result.Result, List(Of IActiveDirectoryStructure)).Add(UserStruct)
            Next

            ' Success is reported even when no entries matched the search or the OU filter.
            Result.Success = True
        Catch ex As Exception
            Result.Success = False
            Result.Exception = $"Unable To Complete GetAllUsers Mechanism. Exception Thrown: {ex.ToString}"
        End Try

        Return Result
    End Function
End Class
