' Declares the remote contract of a RemObjects SDK / Data Abstract service, plus a second login
' service and an asynchronous client proxy for it. The synchronous interfaces list what a client
' can ask of the server: ad hoc SQL queries and commands, compressing query output to a file or a
' record, listing, downloading and removing files, and a long run of argument-free product, cover
' and service provider checks. Each _Async interface mirrors its synchronous twin as Begin/End
' pairs. Begin returns an IAsyncResult that the caller must later hand to the matching End to get
' the value. The proxy class shows that flow for GetConnectionString: it builds a request message,
' dispatches it on a client channel, and reads the reply back in End.
Imports System.Xml.Serialization
Imports RemObjects.SDK
Imports RemObjects.DataAbstract
Imports RemObjects.DataAbstract.Server
Imports System.Xml


Namespace SmartIMSLibrary

	#Region "Interfaces"
	''' <summary>
	''' This interface defines the methods exposed by SmartIMSLibrary.
	''' </summary>
	Public Interface ISmartIMSService
		Inherits IDataAbstractService
		''' <summary>
		''' The rows come back as an opaque Binary blob rather than typed data, so the caller has to
		''' decode it. The schema flag and record limit travel to the server together with the SQL
		''' text, and no connection string is taken here.
		''' </summary>
		Function CustomSQLGetData(aSQLText As String, aIncludeSchema As Boolean, aMaxRecords As Integer) As RemObjects.SDK.Types.Binary
		''' <summary>
		''' Both compress variants take an explicit connection string, which CustomSQLGetData and
		''' CustomSQLExecuteCommand do not. Each reports the outcome only as a Boolean, with no
		''' further detail.
		''' </summary>
		Function CompressDataToFile(aSQLText As String, aFileName As String, aConnectionString As String) As Boolean
		''' <summary>
		''' Differs from CompressDataToFile only by the extra aFileSource argument, which is passed
		''' before the connection string; swapping the two strings would still compile.
		''' </summary>
		Function CompressDataToRecord(aSQLText As String, aFileName As String, aFileSource As String, aConnectionString As String) As Boolean
		''' <summary>
		''' Returns an Integer instead of rows, and like CustomSQLGetData it takes the SQL text
		''' alone.
		''' </summary>
		Function CustomSQLExecuteCommand(aSQLText As String) As Integer
		Function CustomSQLClientCommand(aSQLText As String, aConnectionString As String) As String
		''' <summary>
		''' The XML variants take the same inputs. This one returns a parsed XmlNode that must
		''' survive serialization across the channel; the String twin leaves parsing to the caller.
		''' </summary>
		Function CustomSQLGetXML(aSQLText As String, aConnectionString As String) As System.Xml.XmlNode
		Function CustomSQLGetXMLString(aSQLText As String, aConnectionString As String) As String
		''' <summary>
		''' Returns an array of TFileInfo. A file name obtained here is the kind of value that
		''' DownloadFile, DownloadFilePart and RemoveFile accept.
		''' </summary>
		Function GetFileList() As TFileInfo()
		''' <summary>
		''' Lets a client pull one file in several calls, each selected by part number and part
		''' size, instead of one large DownloadFile payload.
		''' </summary>
		Function DownloadFilePart(FileName As String, PartNo As Integer, PartSize As Integer) As RemObjects.SDK.Types.Binary
		Function DownloadFile(FileName As String) As RemObjects.SDK.Types.Binary
		''' <summary>
		''' Has no return value; in the async form EndRemoveFile is still the point at which the
		''' call completes for the caller.
		''' </summary>
		Sub RemoveFile(FileName As String)
		Function GetSystemVersion() As String
		''' <summary>
		''' None of the Check members below take arguments, so each answers for the server's own
		''' setup rather than for a key supplied by the caller. Every value costs its own round
		''' trip.
		''' </summary>
		Function CheckProductIsActivate() As Boolean
		Function CheckProductRegisteredToCompanyName() As String
		Function CheckProductRegisteredToCompanyROC() As String
		Function CheckProductSerialKey() As String
		Function CheckProductActivationDate() As DateTime
		Function CheckProductExpiryDate() As DateTime
		Function CheckProductIsExpired() As Boolean
		Function CheckProductLicenseType() As String
		Function CheckProductLicenseUserCount() As Integer
		Function CheckProductAllow_Business_Intelligence() As Boolean
		Function CheckProductAllow_Promotion() As Boolean
		Function CheckProductIsBlock() As Boolean
		Function CheckProductBlockFromDate() As DateTime
		Function CheckProductBlockMessage() As String
		Function CheckCoverIsSubscribe() As Boolean
		Function CheckCoverSerialKey() As String
		Function CheckCoverActivateDate() As DateTime
		Function CheckCoverExpiryDate() As DateTime
		''' <summary>
		''' Exposes the remaining days as an Integer beside CheckCoverExpiryDate, so a client can
		''' read the count without doing date arithmetic on its own clock.
		''' </summary>
		Function CheckCoverDaysToExpire() As Integer
		Function CheckCoverYearVersion() As Integer
		Function CheckServiceProviderName() As String
		Function CheckServiceProviderContactPerson() As String
		Function CheckServiceProviderTelephone() As String
		Function CheckServiceProviderFax() As String
		Function CheckServiceProviderEmail() As String
		Function CheckServiceProviderWebSite() As String
		Function CheckSmartAccWebSite() As String
		''' <summary>
		''' Returns a single Boolean verdict on the cover dates, separate from the individual date
		''' getters above it.
		''' </summary>
		Function CheckCoverDateIsValid() As Boolean

		''' <summary>
		''' Returns an Integer status rather than a Boolean, so callers must test for specific
		''' values instead of true/false.
		''' </summary>
		Function CheckLicense() As Integer
		Function CheckLicenseUserCount() As Integer
		Function CheckLicenseExpiryDate() As DateTime
	End Interface

	''' <summary>
	''' Async versions of SmartIMSLibrary methods.
	''' </summary>
	Public Interface ISmartIMSService_Async
		Inherits IDataAbstractService_Async

		''' <summary>
		''' Every Begin here takes the same arguments as its synchronous twin, plus a callback and
		''' an opaque user-state object, and returns at once.
		''' </summary>
		Function BeginCustomSQLGetData(aSQLText As String, aIncludeSchema As Boolean, aMaxRecords As Integer, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		''' <summary>
		''' Under the standard .NET Begin/End pattern, End waits for the reply if it has not yet
		''' arrived. It must receive the IAsyncResult produced by the matching Begin.
		''' </summary>
		Function EndCustomSQLGetData(__AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary
		Function BeginCompressDataToFile(aSQLText As String, aFileName As String, aConnectionString As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCompressDataToFile(__AsyncResult As System.IAsyncResult) As Boolean
		Function BeginCompressDataToRecord(aSQLText As String, aFileName As String, aFileSource As String, aConnectionString As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCompressDataToRecord(__AsyncResult As System.IAsyncResult) As Boolean
		Function BeginCustomSQLExecuteCommand(aSQLText As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCustomSQLExecuteCommand(__AsyncResult As System.IAsyncResult) As Integer
		Function BeginCustomSQLClientCommand(aSQLText As String, aConnectionString As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCustomSQLClientCommand(__AsyncResult As System.IAsyncResult) As String
		Function BeginGetFileList(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndGetFileList(__AsyncResult As System.IAsyncResult) As TFileInfo()
		Function BeginCustomSQLGetXML(aSQLText As String, aConnectionString As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCustomSQLGetXML(__AsyncResult As System.IAsyncResult) As System.Xml.XmlNode
		Function BeginCustomSQLGetXMLString(aSQLText As String, aConnectionString As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCustomSQLGetXMLString(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginDownloadFilePart(FileName As String, PartNo As Integer, PartSize As Integer, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndDownloadFilePart(__AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary
		Function BeginDownloadFile(FileName As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndDownloadFile(__AsyncResult As System.IAsyncResult) As RemObjects.SDK.Types.Binary
		Function BeginRemoveFile(FileName As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		''' <summary>
		''' Must still be called even though it returns nothing, so the caller knows the removal
		''' request has finished.
		''' </summary>
		Sub EndRemoveFile(__AsyncResult As System.IAsyncResult)
		Function BeginGetSystemVersion(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndGetSystemVersion(__AsyncResult As System.IAsyncResult) As String
		Function BeginCheckProductIsActivate(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductIsActivate(__AsyncResult As System.IAsyncResult) As Boolean
		Function BeginCheckProductRegisteredToCompanyName(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductRegisteredToCompanyName(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckProductRegisteredToCompanyROC(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductRegisteredToCompanyROC(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckProductSerialKey(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductSerialKey(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckProductActivationDate(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductActivationDate(__AsyncResult As System.IAsyncResult) As DateTime
		Function BeginCheckProductExpiryDate(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductExpiryDate(__AsyncResult As System.IAsyncResult) As DateTime
		Function BeginCheckProductIsExpired(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductIsExpired(__AsyncResult As System.IAsyncResult) As Boolean
		Function BeginCheckProductLicenseType(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductLicenseType(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckProductLicenseUserCount(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductLicenseUserCount(__AsyncResult As System.IAsyncResult) As Integer
		Function BeginCheckProductAllow_Business_Intelligence(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductAllow_Business_Intelligence(__AsyncResult As System.IAsyncResult) As System.Boolean
		Function BeginCheckProductAllow_Promotion(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductAllow_Promotion(__AsyncResult As System.IAsyncResult) As System.Boolean
		Function BeginCheckProductIsBlock(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductIsBlock(__AsyncResult As System.IAsyncResult) As Boolean
		Function BeginCheckProductBlockFromDate(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductBlockFromDate(__AsyncResult As System.IAsyncResult) As DateTime
		Function BeginCheckProductBlockMessage(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckProductBlockMessage(__AsyncResult As System.IAsyncResult) As String
		Function BeginCheckCoverIsSubscribe(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckCoverIsSubscribe(__AsyncResult As System.IAsyncResult) As Boolean
		Function BeginCheckCoverSerialKey(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckCoverSerialKey(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckCoverActivateDate(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckCoverActivateDate(__AsyncResult As System.IAsyncResult) As DateTime
		Function BeginCheckCoverExpiryDate(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckCoverExpiryDate(__AsyncResult As System.IAsyncResult) As DateTime
		Function BeginCheckCoverDaysToExpire(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckCoverDaysToExpire(__AsyncResult As System.IAsyncResult) As Integer
		Function BeginCheckCoverYearVersion(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckCoverYearVersion(__AsyncResult As System.IAsyncResult) As Integer
		Function BeginCheckServiceProviderName(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckServiceProviderName(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckServiceProviderContactPerson(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckServiceProviderContactPerson(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckServiceProviderTelephone(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckServiceProviderTelephone(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckServiceProviderFax(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckServiceProviderFax(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckServiceProviderEmail(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckServiceProviderEmail(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckServiceProviderWebSite(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckServiceProviderWebSite(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckSmartAccWebSite(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckSmartAccWebSite(__AsyncResult As System.IAsyncResult) As System.String
		Function BeginCheckCoverDateIsValid(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckCoverDateIsValid(__AsyncResult As System.IAsyncResult) As System.Boolean
		Function BeginCheckLicense(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckLicense(__AsyncResult As System.IAsyncResult) As Integer
		Function BeginCheckLicenseUserCount(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckLicenseUserCount(__AsyncResult As System.IAsyncResult) As Integer
		Function BeginCheckLicenseExpiryDate(__Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult
		Function EndCheckLicenseExpiryDate(__AsyncResult As System.IAsyncResult) As DateTime
	End Interface

	''' <summary>
	''' Client-side async proxy that adds GetConnectionString on top of the inherited login proxy.
	''' It shares the same message and channel mechanics as the base class.
	''' </summary>
	Public Class SmartMultiDBLoginService_AsyncProxy
		Inherits MultiDbLoginServiceV5_AsyncProxy
		Implements ISmartMultiDBLoginService_Async


		''' <summary>
		''' Each constructor only forwards to the base class. The variants taking
		''' aOverrideInterfaceName let requests target a different interface name than the default
		''' below.
		''' </summary>
		Public Sub New(aMessage As IMessage, aClientChannel As IClientChannel)
			MyBase.New(aMessage, aClientChannel)
		End Sub

		Public Sub New(aMessage As IMessage, aClientChannel As IClientChannel, aOverrideInterfaceName As String)
			MyBase.New(aMessage, aClientChannel, aOverrideInterfaceName)
		End Sub

		''' <summary>
		''' Builds the proxy from an existing remote service object instead of from a separate
		''' message and channel.
		''' </summary>
		Public Sub New(aRemoteService As IRemoteService)
			MyBase.New(aRemoteService)
		End Sub

		Public Sub New(aRemoteService As IRemoteService, aOverrideInterfaceName As String)
			MyBase.New(aRemoteService, aOverrideInterfaceName)
		End Sub

		''' <summary>
		''' The default interface name. Begin asks the base class for the active name rather than
		''' using this constant, so an override passed to a constructor takes precedence.
		''' </summary>
		Protected Overrides Function __GetInterfaceName() As String
			Return "SmartMultiDBLoginService"
		End Function

		''' <summary>
		''' Sends the request and returns without waiting for the reply. The string result is
		''' collected later by EndGetConnectionString using the returned IAsyncResult.
		''' </summary>
		Public Overridable Function BeginGetConnectionString(aConnectionName As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult Implements ISmartMultiDBLoginService_Async.BeginGetConnectionString
			' Obtains the message object from the base class; the request is written into it and
			' the reply is later read from it.
			Dim __Message As IMessage = __GetMessage()
			' Stamps the request with the fixed library name, the active interface name and the
			' method name. These three values are what route the call to the right server method.
			__Message.InitializeRequestMessage(__ClientChannel, "SmartIMSLibrary", __GetActiveInterfaceName(), "GetConnectionString")
			' The connection name is written under the field name aConnectionName as a UTF-8
			' string.
			__Message.WriteUtf8String("aConnectionName", aConnectionName)
			' Finalizing must come after all parameters are written and before dispatch; otherwise
			' the request goes out incomplete.
			__Message.FinalizeMessage()
			' Hands the message to the channel for asynchronous dispatch. The callback, if one is
			' given, fires when the reply is ready.
			Return __ClientChannel.AsyncDispatch(__Message, __Callback, __UserData)
		End Function

		Public Overridable Function EndGetConnectionString(__AsyncResult As System.IAsyncResult) As String Implements ISmartMultiDBLoginService_Async.EndGetConnectionString
			' Recovers the reply message from the async result. This cast throws if the
			' IAsyncResult did not come from a client channel dispatch.
			Dim __Message As IMessage = CType(__AsyncResult, IClientAsyncResult).Message
			' Reads the reply field named Result as an ANSI string, while the request wrote its
			' parameter as UTF-8.
			Dim __Result As String = (__Message.ReadAnsiString("Result"))
			' Clears the message only after the result has been copied into a local variable.
			' Clearing first would discard the reply before it could be read.
			__Message.Clear()
			Return __Result
		End Function

	End Class

	''' <summary>
	''' This interface defines the methods exposed by SmartMultiDBLoginService.
	''' </summary>
	Public Interface ISmartMultiDBLoginService
		Inherits IMultiDbLoginServiceV5

		''' <summary>
		''' Synchronous form of the one call this login service adds to the inherited V5 login
		''' contract.
		''' </summary>
		Function GetConnectionString(aConnectionName As String) As String
	End Interface

	''' <summary>
	''' Async versions of SmartMultiDBLoginService methods.
	''' </summary>
	Public Interface ISmartMultiDBLoginService_Async
		Inherits IMultiDbLoginServiceV5_Async

		''' <summary>
		''' Async form: takes the same connection name plus a callback and user state.
		''' </summary>
		Function BeginGetConnectionString(aConnectionName As String, __Callback As System.AsyncCallback, __UserData As Object) As System.IAsyncResult

		''' <summary>
		''' Returns the connection string carried by the reply of the matching
		''' BeginGetConnectionString call.
		''' </summary>
		Function EndGetConnectionString(__AsyncResult As System.IAsyncResult) As String
	End Interface

	#End Region 'Interfaces

End Namespace
