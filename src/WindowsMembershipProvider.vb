' Maps a Windows-authenticated request onto a local application user. ValidateUser takes the logon
' name from the request and finds the account in Active Directory. It collects the account's group
' names, following nested groups through GetWindowsGroups and adding the primary group through
' GetPrimaryGroup. It then matches those names against the stored Windows groups to choose a
' business unit. With no match, any stored user is deleted and the login is refused; otherwise the
' user is created if needed, its group subscriptions are synced to AD and its address is filled
' from AD attributes. The KeepDomain setting is read once in the constructor and decides whether
' stored names keep the domain prefix.
Imports Cybevex.DataObjects
Imports Cybevex.Controller
Imports System.Configuration
Imports Cybevex.Model
Imports System.Web.Configuration
Imports System.Text
Imports System.Web
Imports System.DirectoryServices

Namespace Cybevex.MembershipSecurity
    ''' <summary>
    ''' Cybevex Membership Provider for Windows Authentication
    ''' </summary>
    Public Class WindowsMembershipProvider
        Inherits Cybevex.MembershipSecurity.InfinitiMembershipProviderBase
        Implements IWinMembershipProvider

        ''' <summary>
        ''' When True, the name stored and returned keeps its "DOMAIN\" prefix; when False (the
        ''' default), only the part after the backslash is used.
        ''' </summary>
        Private m_KeepDomain As Boolean = False

        ''' <summary>
        ''' Constructor reads KeepDomain setting from web.config if it exists
        ''' </summary>
        Public Sub New()
            ' The membership section is read once per instance, so a change to KeepDomain takes
            ' effect only for providers created afterwards.
            Dim section As MembershipSection = CType(ConfigurationManager.GetSection("system.web/membership"), MembershipSection)

            For Each ps As ProviderSettings In section.Providers
                ' Only the first provider entry whose type contains ".windowsmembership"
                ' (case-insensitive) is inspected; later matching entries are ignored.
                If (ps.Type.ToLower.Contains(".windowsmembership")) Then
                    For i = 0 To ps.Parameters.Count - 1
                        If ps.Parameters.GetKey(i).ToLower = "keepdomain" Then
                            ' The parameter is a string and is converted to Boolean implicitly, so
                            ' it must read as a Boolean or a number for the conversion to succeed.
                            m_KeepDomain = ps.Parameters.Get(i)
                            Exit For
                        End If
                    Next
                    ' Leaves after the first matching provider even when it has no keepdomain key,
                    ' which leaves m_KeepDomain False.
                    Exit For
                End If
            Next

        End Sub

        ''' <summary>
        ''' The application name is fixed as an empty string, and assignments to it are discarded.
        ''' </summary>
        Public Overrides Property ApplicationName() As String
            Get
                Return ""
            End Get
            Set(ByVal value As String)
            End Set
        End Property

     
        ''' <summary>
        ''' The password-related properties from here on report the features as off and the limits
        ''' as zero, because the user's password is never checked here.
        ''' </summary>
        Public Overrides ReadOnly Property EnablePasswordReset() As Boolean
            Get
                Return False
            End Get
        End Property

      
        Public Overrides ReadOnly Property EnablePasswordRetrieval() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property MaxInvalidPasswordAttempts() As Integer
            Get
                Return 0
            End Get
        End Property


        Public Overrides ReadOnly Property MinRequiredNonAlphanumericCharacters() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property MinRequiredPasswordLength() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property PasswordAttemptWindow() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property PasswordFormat() As System.Web.Security.MembershipPasswordFormat
            Get
                Return System.Web.Security.MembershipPasswordFormat.Clear
            End Get
        End Property

        Public Overrides ReadOnly Property PasswordStrengthRegularExpression() As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property RequiresQuestionAndAnswer() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Reported as True although no method here reads or compares e-mail addresses.
        ''' </summary>
        Public Overrides ReadOnly Property RequiresUniqueEmail() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The account-management overrides from here to UpdateUser do nothing. Nothing converts to
        ''' False for Boolean results and to 0 for GetNumberOfUsersOnline, and object results come
        ''' back as Nothing.
        ''' </summary>
        Public Overrides Function ChangePassword(ByVal username As String, ByVal oldPassword As String, ByVal newPassword As String) As Boolean
            Return Nothing
        End Function

        Public Overrides Function ChangePasswordQuestionAndAnswer(ByVal username As String, ByVal password As String, ByVal newPasswordQuestion As String, ByVal newPasswordAnswer As String) As Boolean
            Return Nothing
        End Function

        Public Overrides Function CreateUser(ByVal username As String, ByVal password As String, ByVal email As String, ByVal passwordQuestion As String, ByVal passwordAnswer As String, ByVal isApproved As Boolean, ByVal providerUserKey As Object, ByRef status As System.Web.Security.MembershipCreateStatus) As System.Web.Security.MembershipUser
            Return Nothing
        End Function

        Public Overrides Function DeleteUser(ByVal username As String, ByVal deleteAllRelatedData As Boolean) As Boolean
            Return Nothing
        End Function

        Public Overrides Function FindUsersByEmail(ByVal emailToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As System.Web.Security.MembershipUserCollection
            Return Nothing
        End Function

        Public Overrides Function FindUsersByName(ByVal usernameToMatch As String, ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As System.Web.Security.MembershipUserCollection
            Return Nothing
        End Function

        Public Overrides Function GetAllUsers(ByVal pageIndex As Integer, ByVal pageSize As Integer, ByRef totalRecords As Integer) As System.Web.Security.MembershipUserCollection
            Return Nothing
        End Function

        Public Overrides Function GetNumberOfUsersOnline() As Integer
            Return Nothing
        End Function

        Public Overrides Function GetPassword(ByVal username As String, ByVal answer As String) As String
            Return ""
        End Function

        Public Overrides Function GetUser(ByVal providerUserKey As Object, ByVal userIsOnline As Boolean) As System.Web.Security.MembershipUser
            Return Nothing
        End Function

        Public Overrides Function GetUser(ByVal username As String, ByVal userIsOnline As Boolean) As System.Web.Security.MembershipUser
            Return Nothing
        End Function

        Public Overrides Function GetUserNameByEmail(ByVal email As String) As String
            Return ""
        End Function

        Public Overrides Function ResetPassword(ByVal username As String, ByVal answer As String) As String
            Return ""
        End Function

        Public Overrides Function UnlockUser(ByVal userName As String) As Boolean
            Return Nothing
        End Function


        Public Overrides Sub UpdateUser(ByVal user As System.Web.Security.MembershipUser)

        End Sub

        ''' <summary>
        ''' The username argument is overwritten by GetUserName with the name from the request's
        ''' LOGON_USER, and the password argument is never used. The result is True only when a
        ''' matching business unit is found, the stored user is not disabled and the user can be
        ''' found again after syncing.
        ''' </summary>
        Public Overrides Function ValidateUser(ByVal username As String, ByVal password As String) As Boolean
            Dim userdomain As String
            Dim domainUser As String
            Dim updateStatus As Boolean

            Dim sMemberOf As New List(Of String)
            Dim buId As Guid = Guid.Empty
            Dim mResult As SearchResult

            userdomain = Nothing
            domainUser = Nothing
            GetUserName(userdomain, username, domainUser)

            mResult = GetUserObject(userdomain, username)

            ' When no AD account is found, sMemberOf stays empty, so no business unit matches and
            ' the method returns False before mResult is read again.
            If Not (mResult Is Nothing) Then
                'Get windows group memberships for current userName
                GetWindowsGroups(userdomain, sMemberOf, mResult.Properties("MemberOf"))

                'Get primary group
                sMemberOf.Add(GetPrimaryGroup(userdomain, mResult.Properties("PrimaryGroupId")(0).ToString(), CType(mResult.Properties("objectSid")(0), Byte())))

            End If

            ' Searches in sMemberOf order: direct groups, their nested groups depth-first, then
            ' the primary group. The first name that equals a stored group name, ignoring case,
            ' supplies buId.
            Dim allGroups As GroupCollection = GroupController.GetWindowsGroups()
            For Each s As String In sMemberOf
                For Each g As Group In allGroups
                    If s.ToLower = g.Name.ToLower Then
                        'set the business unit Id
                        buId = g.BusinessUnitGuid
                        Exit For
                    End If
                Next
                ' Stops at the first matching Windows group, so a later group with a different
                ' business unit is never used.
                If buId <> Guid.Empty Then Exit For
            Next

            'Load the user object
            Dim iUser As Cybevex.DataObjects.User
            Dim mUser As Cybevex.Model.User = UserController.FindUserByUsername(domainUser)
            Dim userExists As Boolean = Not mUser Is Nothing
            ' A user with no matching group is removed from local storage, so losing AD membership
            ' also removes local access at the next login.
            If buId = Guid.Empty Then ' ix Business Unit ID not found . no matching groups so user not allowed to log in

                If userExists Then
                    UserController.Delete(mUser.UserGuid)
                End If

                ' reject user
                Return False
            Else
                If Not mUser Is Nothing Then
                    If (mUser.IsDisabled) Then
                        Return False
                    End If
                End If
            End If

            'Check if the user has been added to ix, if not create user in ix
            If Not userExists Then
                ' A new user starts with ID 0; after Update, a nonzero ID shows that the insert
                ' succeeded.
                iUser = New Cybevex.DataObjects.User(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString, "SQL")
                iUser.ID = 0
                iUser.Username = domainUser
                iUser.WinNTUser = True
                iUser.BusinessUnitGuid = buId
                iUser.Update(updateStatus)
                If iUser.ID = 0 Then
                    ' Assigning to the function name sets a pending result without leaving the
                    ' method. Execution continues, and the Return at the end decides the outcome.
                    ValidateUser = False
                Else
                    iUser.UserGroups.Load(Guid.Empty, Cybevex.DataObjects.DataMemberBase.IDTypeEnum.User, iUser.ID)
                End If
            Else
                iUser = New Cybevex.DataObjects.User(ConfigurationManager.ConnectionStrings("ConnectionString").ConnectionString, "SQL")
                ' Loads the existing record before its subscriptions, so the group sync below
                ' compares against the current state.
                iUser.Load(mUser.UserId, Cybevex.DataObjects.DataMemberBase.IDTypeEnum.User, False, False)
                iUser.UserGroups.Load(Guid.Empty, Cybevex.DataObjects.DataMemberBase.IDTypeEnum.User, mUser.UserId)
            End If

            'Check if user groups need to be added or removed
            For Each g As Group In allGroups
                If IsMember(sMemberOf, g.Name) Then
                    If iUser.UserGroups(g.GroupId.ToString) Is Nothing Then
                        iUser.SubscribeUserGroup(g.GroupId.ToString, False)
                    End If
                Else
                    If iUser.UserGroups(g.GroupId.ToString) IsNot Nothing Then
                        iUser.UnsubscribeUserGroup(g.GroupId.ToString)
                    End If
                End If
            Next

            ' Looks the user up again so that the result reflects what is actually stored after
            ' creation and syncing.
            mUser = UserController.FindUserByUsername(domainUser)
            Dim userAuth As Boolean = (mUser IsNot Nothing)

            If userAuth Then
                ' Check we have AD user details. Could be first time, or if something has changed.
                Try
                    Dim ad As AddressBookItem = AddressController.GetUserAddress(mUser.UserId)

                    If mResult.Properties.Contains("givenName") Then
                        ad.FirstName = mResult.Properties("givenName")(0).ToString
                    End If

                    If mResult.Properties.Contains("SN") Then
                        ad.LastName = mResult.Properties("SN")(0).ToString
                    End If

                    If mResult.Properties.Contains("displayName") Then
                        ad.FullName = mResult.Properties("displayName")(0).ToString
                    End If

                    If mResult.Properties.Contains("mail") Then
                        ad.EmailAddress = mResult.Properties("mail")(0).ToString
                    End If

                    AddressController.Update(ad)

                    ' Links the address to the user and saves the user. Any exception in this
                    ' block is caught, and the login result does not change.
                    iUser.AddressId = ad.AddressId
                    iUser.Update(updateStatus)
                Catch
                    ' an error here would not be fatal. address just wont have proper details, can be edited by administrator
                End Try
            End If

            Return userAuth

        End Function

        ''' <summary>
        ''' Gets current username of the active directory
        ''' </summary>
        ''' <returns>String</returns>
        Public Function GetUserName() As String Implements IWinMembershipProvider.GetUserName
            ' The empty literals go to ByRef parameters, so the domain and user name written back
            ' are discarded and only domainUser is returned.
            Dim domainUser As String = Nothing
            GetUserName("", "", domainUser)
            Return domainUser
        End Function

        ''' <summary>
        ''' Gets domain, username, or full path user name
        ''' </summary>
        ''' <param name="domain">Domain of user if available</param>
        ''' <param name="userName">Username</param>
        ''' <param name="domainUser">Full path username</param>
        Private Sub GetUserName(ByRef domain As String, ByRef userName As String, ByRef domainUser As String)
            Dim dUser As String = HttpContext.Current.Request.ServerVariables("LOGON_USER")

            If dUser.Length > 0 Then
                ' A login without "\" has no domain; the whole login is the user name.
                domain = dUser.Substring(0, Math.Max(dUser.IndexOf("\"), 0))
                ' IndexOf returns -1 when there is no backslash, so Substring(0) keeps the whole
                ' login.
                userName = dUser.Substring(dUser.IndexOf("\") + 1)
            Else
                domain = ""
                userName = ""
            End If

            ' domainUser is the value used as the stored username, so changing KeepDomain makes
            ' existing users unmatched under their other form of name.
            If (m_KeepDomain) Then
                domainUser = dUser
            Else
                domainUser = userName
            End If
        End Sub

        ''' <summary>
        ''' Get windows groups recursively
        ''' </summary>
        ''' <param name="domain">Domain</param>
        ''' <param name="winGroups">List of groups as string</param>
        ''' <param name="adGroups">List of active directory groups</param>
        Private Sub GetWindowsGroups(ByVal domain As String, ByVal winGroups As List(Of String), ByVal adGroups As ResultPropertyValueCollection)
            Dim s As String
            Dim sResult As String
            Dim sGroups As ResultPropertyValueCollection

            If Not (adGroups Is Nothing) Then
                For i = 0 To adGroups.Count - 1
                    s = adGroups(i)
                    ' Each memberOf value is a distinguished name. The text before the first comma
                    ' with "CN=" removed gives the group name, so "CN=Sales,OU=Groups,DC=corp"
                    ' yields "Sales".
                    sResult = Left(s, InStr(s, ",") - 1)
                    sResult = sResult.Replace("CN=", "")
                    ' Each group is expanded only the first time it is seen, which stops the
                    ' recursion when groups are nested in each other.
                    If Not (winGroups.Contains(sResult)) Then
                        winGroups.Add(sResult)
                        ' Looks up the parent groups of this group by using its CN as
                        ' sAMAccountName. If no group is found, Nothing comes back and this branch
                        ' ends.
                        sGroups = GetADsObject("group", domain, sResult)
                        GetWindowsGroups(domain, winGroups, sGroups)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Builds the primary group's SID from the user's SID with its last four bytes (the
        ''' relative ID) replaced by primaryGroupId.
        ''' </summary>
        Private Function GetPrimaryGroup(ByVal domain As String, ByVal primaryGroupId As Integer, ByVal objectSid() As Byte) As String
            Dim strSid As New StringBuilder()
            Dim i As Integer
            ' Copies every byte except the last four, each formatted as "\xx", the escaped byte
            ' form that LDAP filters accept for binary values.
            For i = 0 To objectSid.Length - 5
                strSid.AppendFormat("\{0:x2}", objectSid(i))
            Next
            ' Appends primaryGroupId low byte first. For 1000 (hex 3E8), the bytes are e8, 03, 00,
            ' 00, giving "\e8\03\00\00".
            For i = 0 To 3
                strSid.AppendFormat("\{0:x2}", primaryGroupId And &HFF)
                primaryGroupId = primaryGroupId >> 8
            Next

            Using dirEntry As New DirectoryEntry("LDAP://" & domain), search As New DirectorySearcher(dirEntry)
                search.SearchScope = SearchScope.Subtree
                search.ReferralChasing = ReferralChasingOption.All

                ' Matches the group whose objectSID equals the built SID, and only its cn is
                ' needed.
                search.Filter = "(&(objectCategory=Group)(objectSID=" & strSid.ToString() & "))"
                search.PropertiesToLoad.Add("cn")

                Return search.FindOne().Properties("cn")(0).ToString
            End Using
        End Function

        ''' <summary>
        ''' Get AD object of user
        ''' </summary>
        ''' <param name="domain"></param>
        ''' <param name="adsName"></param>
        ''' <returns></returns>
        Private Function GetUserObject(ByVal domain As String, adsName As String) As SearchResult
            ' The account name is escaped before it goes into the filter, so characters with
            ' meaning in LDAP filters match literally.
            Dim filter As String = String.Format("(&(ObjectClass=person)(sAMAccountName={0}))", EscapeValue(adsName))
            Using dirEntry As New DirectoryEntry("LDAP://" & domain), search As New DirectorySearcher(dirEntry)
                search.SearchScope = SearchScope.Subtree
                search.ReferralChasing = ReferralChasingOption.All

                search.Filter = filter
                ' Loads exactly the attributes that ValidateUser reads later: group links for the
                ' group search, SID data for the primary group, and name and mail for the address.
                search.PropertiesToLoad.Add("cn")
                search.PropertiesToLoad.Add("memberof")

                search.PropertiesToLoad.Add("objectSid")
                search.PropertiesToLoad.Add("PrimaryGroupID")

                search.PropertiesToLoad.Add("givenName")
                search.PropertiesToLoad.Add("SN")
                search.PropertiesToLoad.Add("displayName")
                search.PropertiesToLoad.Add("mail")

                ' FindOne returns Nothing when no person has this sAMAccountName, which
                ' ValidateUser checks for.
                Return search.FindOne()
            End Using
        End Function

        ''' <summary>
        ''' Get AD object of ADsName
        ''' </summary>
        ''' <param name="ADsType">Active Directory Type e.g. user, group</param>
        ''' <param name="domain">Domain</param>
        ''' <param name="ADsName">Username</param>
        ''' <returns>ResultPropertyValueCollection containing active directory object</returns>
        Private Function GetADsObject(ByVal ADsType As String, ByVal domain As String, ByVal ADsName As String) As ResultPropertyValueCollection
            Dim filter As String = String.Format("(&(ObjectClass={0})(sAMAccountName={1}))", ADsType, EscapeValue(ADsName))
            Using dirEntry As New DirectoryEntry("LDAP://" & domain), search As New DirectorySearcher(dirEntry)
                search.SearchScope = SearchScope.Subtree
                search.ReferralChasing = ReferralChasingOption.All
                search.Filter = filter
                search.PropertiesToLoad.Add("cn")
                search.PropertiesToLoad.Add("memberof")
                Dim results As SearchResult = search.FindOne

                ' Returns only the object's memberOf values, which are what GetWindowsGroups needs
                ' to go one level further up.
                If Not (results Is Nothing) Then Return results.Properties("MemberOf")

                Return Nothing
            End Using
        End Function

        ''' <summary>
        ''' Compares the users windows group with the group in ix
        ''' </summary>
        ''' <param name="myWinGroups">Users windows groups</param>
        ''' <param name="ixGroup">ix group name</param>
        ''' <returns>True if the windows group is equal to the ix group</returns>
        Private Function IsMember(ByVal myWinGroups As List(Of String), ByVal ixGroup As String) As Boolean
            ' Compares names ignoring case, just like the business-unit search in ValidateUser, so
            ' both agree on what counts as membership.
            For Each s As String In myWinGroups
                If s.ToLower = ixGroup.ToLower Then
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Returns an ldap encoded string
        ''' </summary>
        ''' <param name="value">Value to be encoded</param>
        ''' <returns>Safe ldap string</returns>
        Private Function EscapeValue(value As String) As String
            ' Null or empty input is returned as it is, without calling the encoder.
            If String.IsNullOrEmpty(value) Then Return value

            ' Encodes characters that have special meaning in LDAP filter values, so the value
            ' matches literally.
            Return Microsoft.Security.Application.Encoder.LdapFilterEncode(value)
        End Function

    End Class
End Namespace
