Imports System.Net
Imports System.Net.Sockets
Imports RemObjects.SDK
Imports SmartAccLibrary.SmartAcc
Imports SmartAccLibrary.SmartAcc.Security
Imports SmartIMSConnectionLib.SmartIMSLibrary

''' <summary>Runs the library against the stand-in server, started in this process on a free port.</summary>
Public Class ConnectionTests
    Implements IDisposable

    Private ReadOnly FPort As Integer
    Private ReadOnly FServer As SmartIMSServer.StandInServer

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FPort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        FServer = New SmartIMSServer.StandInServer(String.Format("http://127.0.0.1:{0}/bin/", FPort), "SmartIMSServer.xml")
        FServer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit builds a new instance for each test and disposes it afterwards, so each test gets
        ' its own server on its own port and stops it here.
        FServer.Stop()
    End Sub

    Private ReadOnly Property Url As String
        Get
            Return String.Format("http://127.0.0.1:{0}/bin", FPort)
        End Get
    End Property

    <Fact>
    Public Sub LoginAnyCaseOfTheStoredPasswordThenLogout()
        ' This is the scheme, host and port form of InitSocketInstance; the other tests pass the
        ' whole URL.
        SmartIMSSocket.Instance().InitSocketInstance("http", "127.0.0.1", FPort.ToString)
        ' The stored password is given in another case ("ADMIN123" here, "Admin123" below), and
        ' the login still succeeds.
        Assert.True(SmartIMSSocket.Instance().Login("admin", "ADMIN123", "SmartIMS_Demo"))
        Assert.Equal("admin", SmartConnectionLib.Instance.SmartUserInfo.UserID)
        ' The server holds one session per login, mapped to its user ID, so exactly one admin
        ' session is expected.
        Assert.Equal({"admin"}, FServer.Sessions.Values)

        SmartIMSSocket.Instance().Logout()
        Assert.Empty(FServer.Sessions)
    End Sub

    <Fact>
    Public Sub LoginFailsForWrongPasswordUnknownUserOrUnknownDatabase()
        SmartIMSSocket.Instance().InitSocketInstance(Url)
        Assert.False(SmartIMSSocket.Instance().Login("admin", "wrong", "SmartIMS_Demo"))
        Assert.False(SmartIMSSocket.Instance().Login("nobody", "Admin123", "SmartIMS_Demo"))
        Assert.False(SmartIMSSocket.Instance().Login("admin", "Admin123", "NoSuchDatabase"))
        ' Failed logins must leave no session behind on the server.
        Assert.Empty(FServer.Sessions)
    End Sub

    <Fact>
    Public Sub LoginWithEncryptedPassword()
        SmartIMSSocket.Instance().InitSocketInstance(Url)
        Dim security As New SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey(), SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV())
        ' The encrypted password is upper-cased before sending, and the login still succeeds, so
        ' the encrypted form is matched in any case.
        Assert.True(SmartIMSSocket.Instance().LoginWithEncryptPassword("clerk", security.Encrypt("clerk").ToUpper, "SmartIMS_Branch"))
        Assert.Equal("clerk", SmartConnectionLib.Instance.SmartUserInfo.UserID)
    End Sub

    <Fact>
    Public Sub GetConnectionStringThroughTheAsyncProxy()
        Dim proxy As New SmartMultiDBLoginService_AsyncProxy(New RemoteService(New BinaryMessage, New HttpClientChannel(Url)))
        Dim called As New Threading.ManualResetEventSlim
        ' The callback only signals the event; the state object must come back unchanged as
        ' AsyncState.
        Dim result = proxy.BeginGetConnectionString("SmartIMS_Branch", Sub(r) called.Set(), "state")
        Assert.True(called.Wait(10000))
        Assert.Equal("state", result.AsyncState)
        Assert.Equal("Data Source=SmartIMS_Branch.db", proxy.EndGetConnectionString(result))

        ' For an unknown connection name, EndGetConnectionString throws the server's error, and
        ' that error names the connection.
        Dim unknown = proxy.BeginGetConnectionString("NoSuchConnection", Nothing, Nothing)
        Assert.Contains("NoSuchConnection", Assert.ThrowsAny(Of Exception)(Function() proxy.EndGetConnectionString(unknown)).Message)
    End Sub

    <Fact>
    Public Sub OverrideInterfaceNameIsAddressed()
        ' The third constructor argument replaces the interface name, and the server's error shows
        ' the call was addressed as OtherLoginService.GetConnectionString.
        Dim proxy As New SmartMultiDBLoginService_AsyncProxy(New BinaryMessage, New HttpClientChannel(Url), "OtherLoginService")
        Dim result = proxy.BeginGetConnectionString("SmartIMS_Demo", Nothing, Nothing)
        Assert.Contains("OtherLoginService.GetConnectionString", Assert.ThrowsAny(Of Exception)(Function() proxy.EndGetConnectionString(result)).Message)
    End Sub

End Class
