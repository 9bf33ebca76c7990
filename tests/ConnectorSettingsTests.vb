''' <summary>
''' Checks that registering a connector settings type and its two elements twice, through the hosted
''' application's membership provider, leaves one row for the type and one per element. ConnectorJob
''' runs inside the domain that ApplicationHost creates over the site folder, so it uses the
''' provider that folder's Web.config loads.
''' </summary>
Public Class ConnectorSettingsTests
    <Fact>
    Public Sub RegisteringAgainKeepsOneRowEach()
        Dim site As New Site()
        Dim job As ConnectorJob = CType(ApplicationHost.CreateApplicationHost(GetType(ConnectorJob), "/", site.Folder), ConnectorJob)
        job.Register()
        ' Only the repeat matters: it must add no rows.
        job.Register()
        Assert.Equal({ConnectorJob.TypeId.ToString(), "Directory", Nothing},
                     site.Query("SELECT * FROM ConnectorSettingsTypes").Rows.Cast(Of DataRow)().Single().ItemArray.Select(Function(v) If(IsDBNull(v), Nothing, v.ToString())))
        Assert.Equal({"Server|1|localhost|0|0", "Secret|2||1|0"},
                     site.Query("SELECT Description || '|' || SortOrder || '|' || ElementValue || '|' || ObfuscateDisplay || '|' || IsRequired FROM ConnectorSettingsElementTypes WHERE ConnectorSettingsTypeId = '" & ConnectorJob.TypeId.ToString() & "' ORDER BY SortOrder").
                     Rows.Cast(Of DataRow)().Select(Function(r) r(0)))
    End Sub
End Class

''' <summary>
''' Registers connector settings, in the hosted application, through the provider that its
''' Web.config loads.
''' </summary>
Public Class ConnectorJob
    Inherits MarshalByRefObject

    Public Shared ReadOnly TypeId As New Guid("6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4ed1")

    Public Sub Register()
        Dim provider As Cybevex.MembershipSecurity.WindowsMembershipProvider = System.Web.Security.Membership.Provider
        provider.RegisterConnectorSettingsType(TypeId, "Directory")
        provider.RegisterConnectorSettingsElementType(New Guid("6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4ed2"), TypeId, "Server", False, 1, "localhost")
        provider.RegisterConnectorSettingsElementType(New Guid("6f1c2a52-3d4e-4b7a-9c1d-0a1b2c3d4ed3"), TypeId, "Secret", True, 2, "")
    End Sub
End Class
