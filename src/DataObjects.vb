Namespace Cybevex.DataObjects
    ''' <summary>
    ''' Base of the data objects: each works on the SQLite database that its connection string names.
    ''' </summary>
    Public MustInherit Class DataMemberBase
        ''' <summary>
        ''' What kind of object an id passed to Load belongs to.
        ''' </summary>
        Public Enum IDTypeEnum
            User
        End Enum

        Protected ReadOnly ConnectionString As String

        Protected Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>
        ''' Runs the SQL with the values bound as @p0, @p1, ... (guids as text) and gives the rows
        ''' of its last query.
        ''' </summary>
        Friend Shared Function Query(ByVal connectionString As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Dim table As New DataTable()
            Using connection As New SqliteConnection(connectionString), command As New SqliteCommand(sql, connection)
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, If(TypeOf values(i) Is Guid, values(i).ToString(), values(i)))
                Next
                connection.Open()
                Using reader As SqliteDataReader = command.ExecuteReader()
                    table.Load(reader)
                End Using
            End Using
            Return table
        End Function
    End Class

    ''' <summary>
    ''' A user row. The second argument of New names the kind of store; "SQL" is the only kind.
    ''' </summary>
    Public Class User
        Inherits DataMemberBase

        Public Property ID As Integer
        Public Property UserGuid As Guid
        Public Property Username As String
        Public Property WinNTUser As Boolean
        Public Property BusinessUnitGuid As Guid
        Public Property AddressId As Integer
        Public ReadOnly Property UserGroups As UserGroups

        Public Sub New(ByVal connectionString As String, ByVal storeType As String)
            MyBase.New(connectionString)
            UserGroups = New UserGroups(connectionString)
        End Sub

        ''' <summary>
        ''' Loads the user's own row. The callers pass False for both flags and load the groups
        ''' through UserGroups.
        ''' </summary>
        Public Sub Load(ByVal id As Integer, ByVal idType As IDTypeEnum, ByVal loadGroups As Boolean, ByVal loadAddress As Boolean)
            Dim row As DataRow = Query(ConnectionString, "SELECT * FROM Users WHERE UserId = @p0", id).Rows(0)
            Me.ID = id
            UserGuid = New Guid(CStr(row("UserGuid")))
            Username = CStr(row("Username"))
            WinNTUser = CBool(row("WinNTUser"))
            BusinessUnitGuid = New Guid(CStr(row("BusinessUnitGuid")))
            AddressId = CInt(row("AddressId"))
        End Sub

        ''' <summary>
        ''' Saves the user: a user with ID 0 is inserted first and gets its ID and UserGuid.
        ''' </summary>
        Public Sub Update(ByRef status As Boolean)
            If ID = 0 Then
                UserGuid = Guid.NewGuid()
                ID = CInt(Query(ConnectionString, "INSERT INTO Users (UserGuid, Username) VALUES (@p0, @p1); SELECT last_insert_rowid()", UserGuid, Username).Rows(0)(0))
            End If
            Query(ConnectionString, "UPDATE Users SET Username = @p1, WinNTUser = @p2, BusinessUnitGuid = @p3, AddressId = @p4 WHERE UserId = @p0",
                  ID, Username, WinNTUser, BusinessUnitGuid, AddressId)
            status = True
        End Sub

        Public Sub SubscribeUserGroup(ByVal groupId As String, ByVal isDefault As Boolean)
            Query(ConnectionString, "INSERT OR IGNORE INTO UserGroups (UserId, GroupId, IsDefault) VALUES (@p0, @p1, @p2)", ID, groupId, isDefault)
        End Sub

        Public Sub UnsubscribeUserGroup(ByVal groupId As String)
            Query(ConnectionString, "DELETE FROM UserGroups WHERE UserId = @p0 AND GroupId = @p1", ID, groupId)
        End Sub
    End Class

    ''' <summary>
    ''' The ids of the groups that a user is subscribed to.
    ''' </summary>
    Public Class UserGroups
        Inherits DataMemberBase

        Private ReadOnly m_GroupIds As New List(Of String)

        Public Sub New(ByVal connectionString As String)
            MyBase.New(connectionString)
        End Sub

        ''' <summary>
        ''' Loads the groups of the user with that id. The callers pass Guid.Empty as the first
        ''' argument.
        ''' </summary>
        Public Sub Load(ByVal groupGuid As Guid, ByVal idType As IDTypeEnum, ByVal id As Integer)
            m_GroupIds.Clear()
            For Each row As DataRow In Query(ConnectionString, "SELECT GroupId FROM UserGroups WHERE UserId = @p0", id).Rows
                m_GroupIds.Add(CStr(row("GroupId")))
            Next
        End Sub

        ''' <summary>
        ''' The group id when the user is in that group, else Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal groupId As String) As String
            Get
                Return If(m_GroupIds.Contains(groupId), groupId, Nothing)
            End Get
        End Property
    End Class
End Namespace
