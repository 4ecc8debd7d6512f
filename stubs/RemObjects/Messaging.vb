' Stand-in for the RemObjects SDK messages and client channels: a message of named fields over
' the serializer, posted over HTTP to the server's URL.
Namespace RemObjects.SDK

    ''' <summary>
    ''' This IMessage declares only the calls the library makes, while the RemObjects SDK IMessage
    ''' also has typed writes and reads such as WriteInt32 and ReadInt32.
    ''' </summary>
    Public Interface IMessage
        Sub InitializeRequestMessage(aChannel As IClientChannel, aLibraryName As String, aInterfaceName As String, aMessageName As String)
        Sub WriteUtf8String(aName As String, aValue As String)
        Function ReadAnsiString(aName As String) As String
        Function ReadBoolean(aName As String) As Boolean
        Function ReadComplex(aName As String, aType As Type) As Types.ComplexType
        Sub FinalizeMessage()
        Sub Clear()
        Sub WriteToStream(aStream As Stream)
        Sub ReadFromStream(aStream As Stream)
    End Interface

    Public Interface IClientChannel
        Sub Dispatch(aMessage As IMessage)
        Function AsyncDispatch(aMessage As IMessage, aCallback As AsyncCallback, aUserData As Object) As IClientAsyncResult
    End Interface

    Public Interface IClientAsyncResult
        Inherits IAsyncResult
        ''' <summary>Waits for the answer; a server error is thrown here.</summary>
        ReadOnly Property Message As IMessage
    End Interface

    Public Interface IRemoteService
        ReadOnly Property Message As IMessage
        ReadOnly Property ClientChannel As IClientChannel
    End Interface

    Public Class RemoteService
        Implements IRemoteService
        Public ReadOnly Property Message As IMessage Implements IRemoteService.Message
        Public ReadOnly Property ClientChannel As IClientChannel Implements IRemoteService.ClientChannel
        Public Sub New(aMessage As IMessage, aClientChannel As IClientChannel)
            Message = aMessage
            ClientChannel = aClientChannel
        End Sub
    End Class

    ''' <summary>
    ''' A header (client, library, interface, message name) and the fields written up to
    ''' FinalizeMessage. An answer named Exception carries a server error, which reading it throws.
    ''' </summary>
    Public Class BinaryMessage
        Inherits Serializer
        Implements IMessage

        Public Const ExceptionMessageName As String = "Exception"
        Private FData As Byte() = {}

        Public Property ClientID As Guid = Guid.NewGuid()
        Public Property LibraryName As String
        Public Property InterfaceName As String
        Public Property MessageName As String

        Public Sub New()
            MyBase.New(New MemoryStream())
        End Sub

        Public Sub InitializeRequestMessage(aChannel As IClientChannel, aLibraryName As String, aInterfaceName As String, aMessageName As String) Implements IMessage.InitializeRequestMessage
            Clear()
            LibraryName = aLibraryName
            InterfaceName = aInterfaceName
            MessageName = aMessageName
        End Sub

        Public Sub FinalizeMessage() Implements IMessage.FinalizeMessage
            FData = CType(Stream, MemoryStream).ToArray()
        End Sub

        Public Sub Clear() Implements IMessage.Clear
            Stream = New MemoryStream()
            FData = {}
        End Sub

        Public Sub WriteToStream(aStream As Stream) Implements IMessage.WriteToStream
            Dim header As New Serializer(aStream)
            header.WriteUtf8String("ClientID", ClientID.ToString())
            header.WriteUtf8String("LibraryName", LibraryName)
            header.WriteUtf8String("InterfaceName", InterfaceName)
            header.WriteUtf8String("MessageName", MessageName)
            aStream.Write(FData, 0, FData.Length)
        End Sub

        Public Sub ReadFromStream(aStream As Stream) Implements IMessage.ReadFromStream
            Dim header As New Serializer(aStream)
            ClientID = New Guid(header.ReadUtf8String("ClientID"))
            LibraryName = header.ReadUtf8String("LibraryName")
            InterfaceName = header.ReadUtf8String("InterfaceName")
            MessageName = header.ReadUtf8String("MessageName")
            Stream = New MemoryStream()
            aStream.CopyTo(Stream)
            Stream.Position = 0
            If MessageName = ExceptionMessageName Then Throw New Exception(ReadUtf8String("Message"))
        End Sub

        Private Sub IMessage_WriteUtf8String(aName As String, aValue As String) Implements IMessage.WriteUtf8String
            WriteUtf8String(aName, aValue)
        End Sub

        Private Function IMessage_ReadAnsiString(aName As String) As String Implements IMessage.ReadAnsiString
            Return ReadAnsiString(aName)
        End Function

        Private Function IMessage_ReadBoolean(aName As String) As Boolean Implements IMessage.ReadBoolean
            Return ReadBoolean(aName)
        End Function

        Private Function IMessage_ReadComplex(aName As String, aType As Type) As Types.ComplexType Implements IMessage.ReadComplex
            Return ReadComplex(aName, aType)
        End Function
    End Class

    ''' <summary>Posts each message to TargetUrl and reads the answer back into the same message.</summary>
    Public Class HttpClientChannel
        Implements IClientChannel

        Public Property TargetUrl As String

        Public Sub New(aTargetUrl As String)
            TargetUrl = aTargetUrl
        End Sub

        Public Sub Dispatch(aMessage As IMessage) Implements IClientChannel.Dispatch
            Dim request As New MemoryStream()
            aMessage.WriteToStream(request)
            Using client As New Net.WebClient()
                aMessage.ReadFromStream(New MemoryStream(client.UploadData(TargetUrl, request.ToArray())))
            End Using
        End Sub

        Public Function AsyncDispatch(aMessage As IMessage, aCallback As AsyncCallback, aUserData As Object) As IClientAsyncResult Implements IClientChannel.AsyncDispatch
            Dim result As New ClientAsyncResult(aMessage, aUserData, Task.Run(Sub() Dispatch(aMessage)))
            If aCallback IsNot Nothing Then result.Work.ContinueWith(Sub(t) aCallback(result))
            Return result
        End Function

        Private Class ClientAsyncResult
            Implements IClientAsyncResult

            Public ReadOnly Work As Task
            Private ReadOnly FMessage As IMessage

            Public Sub New(aMessage As IMessage, aUserData As Object, aTask As Task)
                FMessage = aMessage
                AsyncState = aUserData
                Work = aTask
            End Sub

            Public ReadOnly Property Message As IMessage Implements IClientAsyncResult.Message
                Get
                    Work.GetAwaiter().GetResult()
                    Return FMessage
                End Get
            End Property

            Public ReadOnly Property AsyncState As Object Implements IAsyncResult.AsyncState
            Public ReadOnly Property AsyncWaitHandle As Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
                Get
                    Return CType(Work, IAsyncResult).AsyncWaitHandle
                End Get
            End Property
            Public ReadOnly Property CompletedSynchronously As Boolean Implements IAsyncResult.CompletedSynchronously
                Get
                    Return False
                End Get
            End Property
            Public ReadOnly Property IsCompleted As Boolean Implements IAsyncResult.IsCompleted
                Get
                    Return Work.IsCompleted
                End Get
            End Property
        End Class
    End Class

End Namespace
