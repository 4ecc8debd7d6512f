' Stand-in for the SmartIMS application server: an HTTP listener at the /bin URL that answers
' Login and Logout on SmartIMSService and GetConnectionString on SmartMultiDBLoginService, from
' the users and connections of its data file.
Imports System.IO
Imports System.Net
Imports RemObjects.DataAbstract.Server
Imports RemObjects.SDK
Imports SmartAccLibrary.SmartAcc.Security

Public Class StandInServer
    Private ReadOnly FListener As New HttpListener
    Private ReadOnly FData As XElement
    Private ReadOnly FSecurity As New SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey(), SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV())

    ''' <summary>The logged-in user of each client.</summary>
    Public ReadOnly Sessions As New Dictionary(Of Guid, String)

    Public Sub New(aPrefix As String, aDataFile As String)
        FData = XElement.Load(aDataFile)
        FListener.Prefixes.Add(aPrefix)
    End Sub

    Public Shared Sub Main(args As String())
        Dim prefix As String = If(args.Length > 0, args(0), "http://127.0.0.1:8099/bin/")
        Dim dataFile As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmartIMSServer.xml"))
        Dim server As New StandInServer(prefix, dataFile)
        server.Start()
        Console.WriteLine("SmartIMS stand-in server at {0}, data {1}", prefix, dataFile)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        FListener.Start()
        Threading.Tasks.Task.Run(Sub()
                                     While FListener.IsListening
                                         Dim context As HttpListenerContext
                                         Try
                                             context = FListener.GetContext()
                                         Catch ex As HttpListenerException
                                             Exit While
                                         End Try
                                         Answer(context)
                                     End While
                                 End Sub)
    End Sub

    Public Sub [Stop]()
        FListener.Close()
    End Sub

    Private Sub Answer(aContext As HttpListenerContext)
        Dim message As New BinaryMessage
        Dim answer As New MemoryStream
        Try
            message.ReadFromStream(aContext.Request.InputStream)
            Dim request = message.InterfaceName & "." & message.MessageName
            Dim response As New BinaryMessage With {.ClientID = message.ClientID, .InterfaceName = message.InterfaceName, .MessageName = message.MessageName & "Response"}
            Select Case request
                Case "SmartIMSService.Login"
                    Dim info = Login(message.ClientID, message.ReadUtf8String("aUserID"), message.ReadUtf8String("aPassword"), message.ReadUtf8String("aConnectionName"))
                    response.WriteBoolean("Result", info IsNot Nothing)
                    response.WriteComplex("aUserInfo", info)
                Case "SmartIMSService.Logout"
                    SyncLock Sessions
                        Sessions.Remove(message.ClientID)
                    End SyncLock
                Case "SmartMultiDBLoginService.GetConnectionString"
                    Dim name = message.ReadUtf8String("aConnectionName")
                    Dim found = Connection(name)
                    If found Is Nothing Then Throw New KeyNotFoundException("Unknown connection " & name)
                    response.WriteAnsiString("Result", found.Attribute("ConnectionString").Value)
                Case Else
                    Throw New InvalidOperationException("Unknown service or method " & request)
            End Select
            response.FinalizeMessage()
            response.WriteToStream(answer)
        Catch ex As Exception
            Dim failure As New BinaryMessage With {.ClientID = message.ClientID, .MessageName = BinaryMessage.ExceptionMessageName}
            failure.WriteUtf8String("Message", ex.Message)
            failure.FinalizeMessage()
            failure.WriteToStream(answer)
        End Try
        aContext.Response.OutputStream.Write(answer.ToArray(), 0, CInt(answer.Length))
        aContext.Response.Close()
    End Sub

    Private Function Connection(aName As String) As XElement
        Return FData.Elements("Connection").FirstOrDefault(Function(c) c.Attribute("Name").Value = aName)
    End Function

    ''' <summary>The user info of a new session, or Nothing for an unknown user or database or a wrong password.</summary>
    Private Function Login(aClientID As Guid, aUserID As String, aPassword As String, aConnectionName As String) As UserInfo
        Dim user = FData.Elements("User").FirstOrDefault(Function(u) u.Attribute("UserID").Value = aUserID)
        If user Is Nothing OrElse Connection(aConnectionName) Is Nothing OrElse
           FSecurity.Encrypt(user.Attribute("Password").Value.ToLower) <> aPassword Then Return Nothing
        SyncLock Sessions
            Sessions(aClientID) = aUserID
        End SyncLock
        Return New UserInfo With {.UserID = aUserID, .SessionID = aClientID.ToString()}
    End Function
End Class
