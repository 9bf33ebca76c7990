' Stand-in for the members of System.DirectoryServices that WindowsMembershipProvider calls.
' Mono's own System.DirectoryServices hands every attribute back as a String, so objectSid can't
' be read as Byte(). This one hands the LDAP work to Mono's Novell.Directory.Ldap and gives
' objectSid as Byte() and every other attribute as String.
Namespace System.DirectoryServices
    Public Enum SearchScope
        Base
        OneLevel
        Subtree
    End Enum

    Public Enum ReferralChasingOption
        None = 0
        Subordinate = 32
        External = 64
        All = 96
    End Enum

    ''' <summary>
    ''' The directory server of an "LDAP://host" path, on port 389. "LDAP://" alone is this
    ''' machine's directory, as a path without a server names the machine's own domain.
    ''' </summary>
    Public Class DirectoryEntry
        Inherits ComponentModel.Component

        Friend ReadOnly Host As String

        Public Sub New(ByVal path As String)
            Host = If(path.Length > "LDAP://".Length, path.Substring("LDAP://".Length), "localhost")
        End Sub
    End Class

    ''' <summary>
    ''' Searches the server from its default search base (an empty base DN).
    ''' </summary>
    Public Class DirectorySearcher
        Inherits ComponentModel.Component

        Private ReadOnly m_Entry As DirectoryEntry

        Public Property SearchScope As SearchScope
        Public Property ReferralChasing As ReferralChasingOption
        Public Property Filter As String
        Public ReadOnly Property PropertiesToLoad As New Specialized.StringCollection()

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            m_Entry = searchRoot
        End Sub

        ''' <summary>
        ''' The first entry that matches the filter, or Nothing when none does.
        ''' </summary>
        Public Function FindOne() As SearchResult
            Dim connection As New Novell.Directory.Ldap.LdapConnection()
            Try
                connection.Connect(m_Entry.Host, 389)
                Dim names(PropertiesToLoad.Count - 1) As String
                PropertiesToLoad.CopyTo(names, 0)
                Dim results As Novell.Directory.Ldap.LdapSearchResults = connection.Search("", SearchScope, Filter, names, False)
                If Not results.hasMore() Then Return Nothing
                Return New SearchResult(results.next())
            Finally
                connection.Disconnect()
            End Try
        End Function
    End Class

    Public Class SearchResult
        Public ReadOnly Property Properties As New ResultPropertyCollection()

        Friend Sub New(ByVal entry As Novell.Directory.Ldap.LdapEntry)
            For Each attribute As Novell.Directory.Ldap.LdapAttribute In entry.getAttributeSet()
                If String.Equals(attribute.Name, "objectSid", StringComparison.OrdinalIgnoreCase) Then
                    Properties.Add(attribute.Name, New ResultPropertyValueCollection(Array.ConvertAll(Of SByte(), Object)(attribute.ByteValueArray, AddressOf ToBytes)))
                Else
                    Properties.Add(attribute.Name, New ResultPropertyValueCollection(attribute.StringValueArray))
                End If
            Next
        End Sub

        Private Shared Function ToBytes(ByVal value As SByte()) As Object
            Dim bytes(value.Length - 1) As Byte
            Buffer.BlockCopy(value, 0, bytes, 0, bytes.Length)
            Return bytes
        End Function
    End Class

    ''' <summary>
    ''' The attributes of a result by name, not case-sensitive. A name that the entry does not
    ''' hold gives an empty collection.
    ''' </summary>
    Public Class ResultPropertyCollection
        Inherits Dictionary(Of String, ResultPropertyValueCollection)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Default Public Shadows ReadOnly Property Item(ByVal name As String) As ResultPropertyValueCollection
            Get
                Return If(ContainsKey(name), MyBase.Item(name), New ResultPropertyValueCollection(New Object() {}))
            End Get
        End Property

        Public Function Contains(ByVal name As String) As Boolean
            Return ContainsKey(name)
        End Function
    End Class

    Public Class ResultPropertyValueCollection
        Inherits ObjectModel.ReadOnlyCollection(Of Object)

        Public Sub New(ByVal values As IList(Of Object))
            MyBase.New(values)
        End Sub
    End Class
End Namespace
