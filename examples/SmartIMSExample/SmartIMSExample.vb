' Example: SmartIMSExample <server URL> <user> <password> <database>
Imports RemObjects.SDK
Imports SmartAccLibrary.SmartAcc
Imports SmartIMSConnectionLib
Imports SmartIMSConnectionLib.SmartIMSLibrary

Module SmartIMSExample
    Sub Main(args As String())
        ' Arguments are read by position with no count check, so fewer than four makes args(3)
        ' throw IndexOutOfRangeException before anything connects.
        Dim url As String = args(0), database As String = args(3)
        SmartIMSSocket.Instance().InitSocketInstance(url)
        If Not SmartIMSSocket.Instance().Login(args(1), args(2), database) Then
            Console.WriteLine("Login failed for {0} on {1}.", args(1), database)
            Return
        End If
        Console.WriteLine("Logged in as {0}.", SmartConnectionLib.Instance.SmartUserInfo.UserID)

        Dim proxy As New SmartMultiDBLoginService_AsyncProxy(New BinaryMessage, New HttpClientChannel(url))
        ' Begin and End are called back to back with no callback or state, so this line waits for
        ' the answer just like a synchronous call.
        Console.WriteLine("Connection string: {0}", proxy.EndGetConnectionString(proxy.BeginGetConnectionString(database, Nothing, Nothing)))

        ' BaseDirectory is the executable's folder, so the file is found there whatever the
        ' working directory is.
        SmartClientEmbeddedDB.Instance().DatasetFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConnections.xml")
        For Each row As Data.DataRow In SmartIMSSocket.Instance().GetServerConnectionList()
            Console.WriteLine("Server connection {0}: {1}", row("AcServerSequenceNo"), row("AcServerConnectionName"))
        Next

        Console.WriteLine("Program command: {0}", SmartUpdaterInfo.Instance().getProgramCommand())
        SmartIMSSocket.Instance().Logout()
        Console.WriteLine("Logged out.")
    End Sub
End Module
