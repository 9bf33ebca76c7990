' Mono's AppDomain.CreateDomain races when two tests host an application at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A copy of the start's application (its Web.config and assemblies) in a new folder, over a new
''' database made from the shipped schema and the start's mapped groups.
''' </summary>
Friend Class Site
    Public ReadOnly Folder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sites", Guid.NewGuid().ToString("N"))

    Public Sub New(Optional ByVal keepDomain As Boolean = True)
        Dim base As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(Folder, "bin"))
        Directory.CreateDirectory(Path.Combine(Folder, "App_Data"))
        For Each name As String In {"Start.exe", "App.dll", "Security.dll", "Tests.dll"}
            File.Copy(Path.Combine(base, name), Path.Combine(Folder, "bin", name))
        Next
        Dim config As String = File.ReadAllText(Path.Combine(base, "Web.config"))
        File.WriteAllText(Path.Combine(Folder, "Web.config"), If(keepDomain, config, config.Replace(" keepDomain=""true""", "")))
        Query(File.ReadAllText(Path.Combine(base, "Schema.sql")) & File.ReadAllText(Path.Combine(base, "Groups.sql")))
    End Sub

    ''' <summary>
    ''' The response of the start's sign-in for that Windows login.
    ''' </summary>
    Public Function SignIn(ByVal login As String) As String
        Return Host.Create(Folder).SignIn(login)
    End Function

    Public Function Query(ByVal sql As String) As DataTable
        Dim table As New DataTable()
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(Folder, "App_Data", "security.db")), command As New SqliteCommand(sql, connection)
            connection.Open()
            table.Load(command.ExecuteReader())
        End Using
        Return table
    End Function
End Class
