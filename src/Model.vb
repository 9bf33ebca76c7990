Namespace Cybevex.Model
    ''' <summary>
    ''' A platform user as the controllers read it.
    ''' </summary>
    Public Class User
        Public Property UserId As Integer
        Public Property UserGuid As Guid
        Public Property IsDisabled As Boolean
    End Class

    ''' <summary>
    ''' A platform group. Name is the name of the Windows group that the group is mapped to.
    ''' </summary>
    Public Class Group
        Public Property GroupId As Guid
        Public Property Name As String
        Public Property BusinessUnitGuid As Guid
    End Class

    Public Class GroupCollection
        Inherits List(Of Group)
    End Class

    Public Class AddressBookItem
        Public Property AddressId As Integer
        Public Property FirstName As String
        Public Property LastName As String
        Public Property FullName As String
        Public Property EmailAddress As String
    End Class
End Namespace
