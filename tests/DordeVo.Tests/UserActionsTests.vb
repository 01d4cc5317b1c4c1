''' <summary>
''' DordeVo's jobs against the slapd stand-in seeded from stubs/ldap/seed.ldif, through the
''' service account cn=admin,dc=example,dc=com.
''' </summary>
Public Class UserActionsTests
    Implements IClassFixture(Of LdapDirectory)
    Private ReadOnly Actions As UserActions

    Public Sub New(Directory As LdapDirectory)
        Actions = New UserActions(Directory.Domain, "", "cn=admin,dc=example,dc=com", "adminpw")
    End Sub

    ''' <summary>Pairs of directory attribute and UserRecord property.</summary>
    Private Shared Function Map(ParamArray Pairs As String()) As List(Of AdditionalActiveDirectoryProperty)
        ' The names are read two at a time: element 2i is the directory attribute and 2i+1 the
        ' UserRecord property. Five names give 5 \ 2 = 2 pairs, so an odd last name is dropped.
        Return Enumerable.Range(0, Pairs.Length \ 2).Select(Function(i) New AdditionalActiveDirectoryProperty With {.ActiveDirectoryFieldName = Pairs(2 * i), .StructureFieldName = Pairs(2 * i + 1)}).ToList
    End Function

    <Fact>
    Public Sub AuthenticateUserCredentials_RefusesAWrongPassword()
        Dim Result = Actions.AuthenticateUserCredentials("cn=alice,ou=Staff,dc=example,dc=com", "wrongpw")

        Assert.False(Result.Success)
        ' Only a substring is checked, since Exception carries the directory's own error text.
        Assert.Contains("Invalid Credentials", Result.Exception)
    End Sub

    <Fact>
    Public Sub AuthenticateCurrentUser_ReturnsTheMappedPropertiesOfTheEnabledUser()
        ' The Result dictionary is keyed by directory attribute, not by property name, as the two
        ' lookups below show.
        Dim Result = Actions.AuthenticateCurrentUser("S-1-5-21-1000-2000-3000-1001", Map("sAMAccountName", "ADUserName", "mail", "EmailAddress"))

        Assert.True(Result.Success, Result.Exception)
        Assert.Equal("alice", Result.Result("sAMAccountName"))
        Assert.Equal("alice@example.com", Result.Result("mail"))
    End Sub

    <Fact>
    Public Sub AuthenticateCurrentUser_ReportsTheCountWhenNoEnabledUserMatches()
        ' bob is disabled; "*" is escaped, so it matches no SID rather than every user.
        For Each Sid In {"S-1-5-21-1000-2000-3000-1002", "*"}
            Dim Result = Actions.AuthenticateCurrentUser(Sid, Map("sAMAccountName", "ADUserName"))

            Assert.False(Result.Success)
            Assert.Null(Result.Result)
            Assert.Equal("0 Record(s) Returned From Active Directory", Result.Exception)
        Next
    End Sub

    <Fact>
    Public Sub GetAllUsersFromAllOUs_FillsTheMappedFieldsAndEnableRecord()
        Dim Result = Actions.GetAllUsersFromAllOUs(Map("sAMAccountName", "ADUserName", "givenName", "Forename", "sn", "Surname", "mail", "EmailAddress"))

        Assert.True(Result.Success, Result.Exception)
        ' Sorting by user name fixes the order alice, bob, carol, so the parallel arrays below
        ' line up entry by entry.
        Dim Users = Result.Result.Cast(Of UserRecord).OrderBy(Function(t) t.ADUserName).ToList
        Assert.Equal({"alice", "bob", "carol"}, Users.Select(Function(t) t.ADUserName))
        Assert.Equal({"Alice", "Bob", "Carol"}, Users.Select(Function(t) t.Forename))
        Assert.Equal({"Smith", "Jones", "Brown"}, Users.Select(Function(t) t.Surname))
        Assert.Equal({"alice@example.com", "bob@example.com", "carol@example.com"}, Users.Select(Function(t) t.EmailAddress))
        ' 512 enabled, 514 disabled, 66048 (512 plus "password never expires") enabled.
        Assert.Equal({True, False, True}, Users.Select(Function(t) t.EnableRecord))
    End Sub

    <Fact>
    Public Sub GetAllUsersFromAllOUs_AnswersWithoutAPropertyListAndForEveryObjectClass()
        Dim Plain = Actions.GetAllUsersFromAllOUs(Nothing)
        Assert.True(Plain.Success, Plain.Exception)
        ' Without a mapping, the three user entries are still returned.
        Assert.Equal(3, Plain.Result.Count)

        ' The root and the two units hold no userAccountControl, so they are not enabled records.
        Dim Everything = Actions.GetAllUsersFromAllOUs(Map("sAMAccountName", "ADUserName"), True)
        Assert.True(Everything.Success, Everything.Exception)
        Dim Records = Everything.Result.Cast(Of UserRecord).ToList
        ' Six is the three users plus the root and the two units.
        Assert.Equal(6, Records.Count)
        Assert.Equal({"alice", "carol"}, Records.Where(Function(t) t.EnableRecord).Select(Function(t) t.ADUserName).OrderBy(Function(t) t))
    End Sub

    <Fact>
    Public Sub GetAllUsers_KeepsOnlyUsersOfTheListedUnits()
        ' The lowercase "staff" is expected to select the users under ou=Staff, so carol, outside
        ' it, drops out.
        Dim Result = Actions.GetAllUsers(Map("sAMAccountName", "ADUserName"), New List(Of String) From {"staff"})

        Assert.True(Result.Success, Result.Exception)
        ' The names are ordered before comparing because the directory promises no order for its
        ' results.
        Assert.Equal({"alice", "bob"}, Result.Result.Select(Function(t) t.ADUserName).OrderBy(Function(t) t))
    End Sub
End Class
