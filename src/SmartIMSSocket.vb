' Serves as the socket program's front end to the SmartIMS remote service and database, held as
' one shared instance. InitSocketInstance resets SmartConnectionLib to a service URL, and Login,
' LoginWithEncryptPassword and Logout then go through its login service. InitSmartSQLInstance
' points SmartSQLClient at a connection string looked up by location. GetServerConnectionList
' reads saved server entries from the embedded database file, not from the server.
Imports SmartIMSConnectionLib.SmartIMSLibrary
Imports SmartAccLibrary.SmartAcc
Imports SmartAccLibrary.SmartAcc.Security


Public Class SmartIMSSocket
    Private Const STR_SmartIMSService As String = "SmartIMSService"

    Private Shared FInstance As SmartIMSSocket

    Protected Sub New()
    End Sub
    ''' <summary>
    ''' Creates the instance lazily and without locking; since the constructor is Protected, this is
    ''' how code outside subclasses gets the instance.
    ''' </summary>
    Public Shared Function Instance() As SmartIMSSocket
        If FInstance Is Nothing Then
            FInstance = New SmartIMSSocket()
        End If
        Instance = FInstance
    End Function
    Public Function GetServerConnectionList() As DataRow()
        Dim updData As New DataSet
        updData.Clear()
        updData.ReadXml(SmartClientEmbeddedDB.Instance().DatasetFile)
        ' An empty filter selects every row, and the rows come sorted by sequence number, then by
        ' name.
        Return updData.Tables("AcServerConnection").Select(String.Empty, "AcServerSequenceNo, AcServerConnectionName")
    End Function

    Public Function Login( _
        ByVal UserID As String, _
        ByVal Password As String, _
        ByVal DatabaseName As String) As Boolean

        ' The password is lowercased before encryption, so passwords that differ only in case
        ' encrypt to the same value.
        Dim s As New SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey(), SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV())

        Return SmartConnectionLib.Instance.SmartLoginService.Login(UserID, s.Encrypt(Password.ToLower), DatabaseName, SmartConnectionLib.Instance.SmartUserInfo)
    End Function
    Public Function LoginWithEncryptPassword( _
        ByVal UserID As String, _
        ByVal EncryptedPassword As String, _
        ByVal DatabaseName As String) As Boolean

        Return SmartConnectionLib.Instance.SmartLoginService.Login(UserID, EncryptedPassword.ToLower, DatabaseName, SmartConnectionLib.Instance.SmartUserInfo)
    End Function
    Public Sub Logout()
        Call SmartConnectionLib.Instance.SmartLoginService.Logout()
    End Sub


    Public Sub InitSocketInstance( _
           ByVal Protocol As String, _
           ByVal IPHost As String, _
           ByVal PortNo As String)

        ' The URL is built from the protocol, "://", the host, ":", the port and "/bin"; the port
        ' is taken as text and not checked.
        Call SmartConnectionLib.ResetInstance(String.Format("{0}://{1}:{2}/bin", Protocol, IPHost, PortNo), STR_SmartIMSService)

    End Sub
    Public Sub InitSocketInstance( _
           ByVal URL As String)

        ' Formatting with "{0}" passes the URL through unchanged.
        Call SmartConnectionLib.ResetInstance(String.Format("{0}", URL), STR_SmartIMSService)

    End Sub
    Public Sub InitSmartSQLInstance(strAcLocationID As String)
        Dim err As New SmartAccErrMsgList
        Dim dtConnectionString As DataTable
        ' Takes the newest connection string, by EditDate, for the company that owns the location.
        ' A failed query throws with its error; when no row matches, Rows(0) throws.
        Dim sc As New SmartCommand("Select Top 1 LocalConnectionString From AcClientSocketSQL Where AcCompanyID=(Select Top 1 AcCompanyID From AcLocation Where AcLocationID=@AcLocationID#s) Order By EditDate Desc")
        sc.SetParameter("AcLocationID", strAcLocationID)
        dtConnectionString = sc.ExecuteDataTable(err)
        If err.Count > 0 Then Throw New Exception(err.Text)
        Call SmartSQLClient.ReInitInstance(dtConnectionString.Rows(0)(0).ToString)
    End Sub
End Class
