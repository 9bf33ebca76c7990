''' <summary>
''' Windows sign-in through the start's hosted application against the directory stand-in
''' (stubs/ldap/seed.ldif: alice in Sales, Sales in Staff, primary group Domain Users; bob in Guests).
''' </summary>
Public Class SignInTests
    Private Shared Function Subscriptions(ByVal site As Site) As String
        Return String.Join(",", site.Query("SELECT g.Name FROM UserGroups u JOIN Groups g ON g.GroupId = u.GroupId ORDER BY g.Name").
                           Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Sub SignInCreatesTheUserAndFollowsTheMappedGroups()
        Dim site As New Site()
        site.Query("INSERT INTO Groups VALUES ('6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4e03', 'Sales', '6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4eb3', 0),
                    ('6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4e04', 'Admins', '6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4eb4', 1)")

        Assert.Equal("True localhost\alice EnablePasswordReset=False", site.SignIn("localhost\alice"))
        Dim user As DataRow = site.Query("SELECT u.*, g.Name AS Unit FROM Users u LEFT JOIN Groups g ON g.BusinessUnitGuid = u.BusinessUnitGuid").Rows.Cast(Of DataRow)().Single()
        Assert.Equal({"localhost\alice", "1", "Staff"}, {user("Username"), user("WinNTUser"), user("Unit")}.Select(Function(v) v.ToString()))
        Assert.Equal("Domain Users,Staff", Subscriptions(site))
        Assert.Equal({"Alice", "Liddell", "Alice Liddell", "alice@localhost"},
                     site.Query("SELECT a.FirstName, a.LastName, a.FullName, a.EmailAddress FROM Addresses a JOIN Users u ON u.AddressId = a.AddressId").Rows(0).ItemArray)

        ' The group mapped to Domain Users is mapped to Guests, which alice is not in.
        site.Query("UPDATE Groups SET Name = 'Guests' WHERE Name = 'Domain Users'")
        Assert.StartsWith("True", site.SignIn("localhost\alice"))
        Assert.Equal("Staff", Subscriptions(site))
    End Sub

    <Fact>
    Public Sub SignInIsRefused()
        Dim site As New Site()
        ' In no mapped group: the local account goes.
        site.Query("INSERT INTO Users (UserGuid, Username) VALUES ('6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4ec1', 'localhost\bob')")
        Assert.StartsWith("False", site.SignIn("localhost\bob"))
        ' Not in the directory, or a name that would match alice were it not escaped.
        Assert.StartsWith("False", site.SignIn("localhost\nobody"))
        Assert.StartsWith("False", site.SignIn("localhost\a*"))
        Assert.Equal(0, site.Query("SELECT * FROM Users").Rows.Count)
        ' Disabled.
        site.Query("INSERT INTO Users (UserGuid, Username, IsDisabled) VALUES ('6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4ec2', 'localhost\alice', 1)")
        Assert.StartsWith("False", site.SignIn("localhost\alice"))
    End Sub

    <Fact>
    Public Sub WithoutKeepDomainTheUserNameLosesTheDomain()
        Dim site As New Site(keepDomain:=False)
        Assert.Equal("True alice EnablePasswordReset=False", site.SignIn("localhost\alice"))
        Assert.Equal("alice", site.Query("SELECT Username FROM Users").Rows(0)(0))
    End Sub
End Class
