' Stand-in for the Data Abstract service contracts and its multi-database login proxies.
Imports RemObjects.SDK

Namespace RemObjects.DataAbstract

    ''' <summary>
    ''' The interface declares no members in this stub, while the Data Abstract interface of that
    ''' name declares the data service calls, such as GetSchema and GetData.
    ''' </summary>
    Public Interface IDataAbstractService
    End Interface

    Public Interface IDataAbstractService_Async
    End Interface

End Namespace

Namespace RemObjects.DataAbstract.Server

    <Remotable(ActivatorClass:=GetType(UserInfo_Activator))>
    Public Class UserInfo
        Inherits Types.ComplexType

        ''' <summary>
        ''' This UserInfo carries only UserID and SessionID, while Data Abstract's UserInfo also
        ''' carries the user's privileges and attributes.
        ''' </summary>
        Public Property UserID As String
        Public Property SessionID As String

        Public Overrides Sub ReadComplex(aSerializer As Serializer)
            UserID = aSerializer.ReadUtf8String("UserID")
            SessionID = aSerializer.ReadUtf8String("SessionID")
        End Sub

        Public Overrides Sub WriteComplex(aSerializer As Serializer)
            aSerializer.WriteUtf8String("UserID", UserID)
            aSerializer.WriteUtf8String("SessionID", SessionID)
        End Sub
    End Class

    <Activator()>
    Public Class UserInfo_Activator
        Inherits TypeActivator
        Public Overrides Function CreateInstance() As Object
            Return New UserInfo()
        End Function
    End Class

    Public Interface IMultiDbLoginServiceV5
        Function Login(aUserID As String, aPassword As String, aConnectionName As String, ByRef aUserInfo As UserInfo) As Boolean
        Sub Logout()
    End Interface

    Public Interface IMultiDbLoginServiceV5_Async
    End Interface

    ''' <summary>Sends Login and Logout to the service that it is made for, and waits for the answer.</summary>
    Public Class MultiDbLoginServiceV5_Proxy
        Implements IMultiDbLoginServiceV5

        Private ReadOnly FMessage As IMessage
        Private ReadOnly FClientChannel As IClientChannel
        Private ReadOnly FInterfaceName As String

        Public Sub New(aMessage As IMessage, aClientChannel As IClientChannel, aInterfaceName As String)
            FMessage = aMessage
            FClientChannel = aClientChannel
            FInterfaceName = aInterfaceName
        End Sub

        Public Function Login(aUserID As String, aPassword As String, aConnectionName As String, ByRef aUserInfo As UserInfo) As Boolean Implements IMultiDbLoginServiceV5.Login
            FMessage.InitializeRequestMessage(FClientChannel, "DataAbstract", FInterfaceName, "Login")
            FMessage.WriteUtf8String("aUserID", aUserID)
            FMessage.WriteUtf8String("aPassword", aPassword)
            FMessage.WriteUtf8String("aConnectionName", aConnectionName)
            FMessage.FinalizeMessage()
            FClientChannel.Dispatch(FMessage)
            Login = FMessage.ReadBoolean("Result")
            aUserInfo = CType(FMessage.ReadComplex("aUserInfo", GetType(UserInfo)), UserInfo)
            FMessage.Clear()
        End Function

        Public Sub Logout() Implements IMultiDbLoginServiceV5.Logout
            FMessage.InitializeRequestMessage(FClientChannel, "DataAbstract", FInterfaceName, "Logout")
            FMessage.FinalizeMessage()
            FClientChannel.Dispatch(FMessage)
            FMessage.Clear()
        End Sub
    End Class

    ''' <summary>Holds the message and channel that derived async proxies send their calls through.</summary>
    Public Class MultiDbLoginServiceV5_AsyncProxy
        Implements IMultiDbLoginServiceV5_Async

        Private ReadOnly FMessage As IMessage
        Protected ReadOnly __ClientChannel As IClientChannel
        Private ReadOnly FOverrideInterfaceName As String

        Public Sub New(aMessage As IMessage, aClientChannel As IClientChannel)
            Me.New(aMessage, aClientChannel, Nothing)
        End Sub

        Public Sub New(aMessage As IMessage, aClientChannel As IClientChannel, aOverrideInterfaceName As String)
            FMessage = aMessage
            __ClientChannel = aClientChannel
            FOverrideInterfaceName = aOverrideInterfaceName
        End Sub

        Public Sub New(aRemoteService As IRemoteService)
            Me.New(aRemoteService, Nothing)
        End Sub

        Public Sub New(aRemoteService As IRemoteService, aOverrideInterfaceName As String)
            Me.New(aRemoteService.Message, aRemoteService.ClientChannel, aOverrideInterfaceName)
        End Sub

        Protected Overridable Function __GetInterfaceName() As String
            Return "MultiDbLoginServiceV5"
        End Function

        Protected Function __GetActiveInterfaceName() As String
            Return If(String.IsNullOrEmpty(FOverrideInterfaceName), __GetInterfaceName(), FOverrideInterfaceName)
        End Function

        Protected Function __GetMessage() As IMessage
            Return FMessage
        End Function
    End Class

End Namespace
