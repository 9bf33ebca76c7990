''' <summary>
''' Hosts the provider the way ASP.NET runs it: the application in start/, the folder above the
''' program's bin/ (its Web.config and SignInHandler), gets one request whose LOGON_USER is the
''' Windows login given on the command line, as IIS's Windows authentication would set it. Prints
''' the response.
''' </summary>
Public Module Program
    Public Sub Main(ByVal args() As String)
        Console.WriteLine(Host.Create(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory))).SignIn(args(0)))
    End Sub
End Module

''' <summary>
''' The hosted application, in its own domain.
''' </summary>
Public Class Host
    Inherits MarshalByRefObject

    Public Shared Function Create(ByVal physicalDir As String) As Host
        Return CType(ApplicationHost.CreateApplicationHost(GetType(Host), "/", physicalDir), Host)
    End Function

    Public Function SignIn(ByVal login As String) As String
        Dim response As New IO.StringWriter()
        HttpRuntime.ProcessRequest(New WindowsWorkerRequest(login, response))
        Return response.ToString()
    End Function
End Class

Public Class WindowsWorkerRequest
    Inherits SimpleWorkerRequest

    Private ReadOnly m_Login As String

    Public Sub New(ByVal login As String, ByVal output As IO.TextWriter)
        MyBase.New("signin", "", output)
        m_Login = login
    End Sub

    Public Overrides Function GetServerVariable(ByVal name As String) As String
        Return If(name = "LOGON_USER", m_Login, MyBase.GetServerVariable(name))
    End Function
End Class

''' <summary>
''' Signs the request's Windows login in through the identity extension, as the platform does.
''' </summary>
Public Class SignInHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim identity As New MembershipProviderIdentity()
        Dim valid As Boolean = identity.ValidateUserAsync("", "").Result
        context.Response.Write(String.Format("{0} {1} EnablePasswordReset={2}", valid,
            CType(Membership.Provider, IWinMembershipProvider).GetUserName(), identity.EnablePasswordReset))
    End Sub
End Class
