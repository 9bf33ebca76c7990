Namespace Cybevex.Controller
    ''' <summary>
    ''' Platform groups, read from the database named by the "ConnectionString" connection string.
    ''' </summary>
    Public Class GroupController
        ''' <summary>
        ''' The groups that are mapped to Windows groups, each with its business unit.
        ''' </summary>
        Public Shared Function GetWindowsGroups() As Model.GroupCollection
            Dim groups As New Model.GroupCollection()
            For Each row As DataRow In Query("SELECT GroupId, Name, BusinessUnitGuid FROM Groups WHERE WindowsGroup = 1").Rows
                groups.Add(New Model.Group With {.GroupId = New Guid(CStr(row("GroupId"))), .Name = CStr(row("Name")),
                                                 .BusinessUnitGuid = New Guid(CStr(row("BusinessUnitGuid")))})
            Next
            Return groups
        End Function
    End Class

    Public Class UserController
        ''' <summary>
        ''' The user with that name (not case-sensitive), or Nothing when there is none.
        ''' </summary>
        Public Shared Function FindUserByUsername(ByVal username As String) As Model.User
            Dim rows As DataRowCollection = Query("SELECT UserId, UserGuid, IsDisabled FROM Users WHERE Username = @p0", username).Rows
            If rows.Count = 0 Then Return Nothing
            Return New Model.User With {.UserId = CInt(rows(0)("UserId")), .UserGuid = New Guid(CStr(rows(0)("UserGuid"))),
                                        .IsDisabled = CBool(rows(0)("IsDisabled"))}
        End Function

        ''' <summary>
        ''' Deletes the user and the user's group subscriptions.
        ''' </summary>
        Public Shared Sub Delete(ByVal userGuid As Guid)
            Query("DELETE FROM UserGroups WHERE UserId IN (SELECT UserId FROM Users WHERE UserGuid = @p0); DELETE FROM Users WHERE UserGuid = @p0", userGuid)
        End Sub
    End Class

    Public Class AddressController
        ''' <summary>
        ''' The user's address, or a new empty one (AddressId 0) when the user has none.
        ''' </summary>
        Public Shared Function GetUserAddress(ByVal userId As Integer) As Model.AddressBookItem
            Dim rows As DataRowCollection = Query("SELECT a.* FROM Addresses a JOIN Users u ON u.AddressId = a.AddressId WHERE u.UserId = @p0", userId).Rows
            If rows.Count = 0 Then Return New Model.AddressBookItem()
            Return New Model.AddressBookItem With {.AddressId = CInt(rows(0)("AddressId")), .FirstName = rows(0)("FirstName").ToString(),
                .LastName = rows(0)("LastName").ToString(), .FullName = rows(0)("FullName").ToString(), .EmailAddress = rows(0)("EmailAddress").ToString()}
        End Function

        ''' <summary>
        ''' Saves the address. A new one (AddressId 0) is inserted and gets its AddressId.
        ''' </summary>
        Public Shared Sub Update(ByVal item As Model.AddressBookItem)
            item.AddressId = CInt(Query("INSERT OR REPLACE INTO Addresses (AddressId, FirstName, LastName, FullName, EmailAddress) VALUES (NULLIF(@p0, 0), @p1, @p2, @p3, @p4); SELECT last_insert_rowid()",
                                        item.AddressId, item.FirstName, item.LastName, item.FullName, item.EmailAddress).Rows(0)(0))
        End Sub
    End Class

    Friend Module Database
        Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Return DataObjects.DataMemberBase.Query(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString, sql, values)
        End Function
    End Module
End Namespace
