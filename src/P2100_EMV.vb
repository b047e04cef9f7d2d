Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Reflection

<ClassInterface(ClassInterfaceType.None), Guid("26C25FA7-33C6-43ed-A357-2CD3BDD102E5"), ComSourceInterfaces(GetType(_P2100_EMVEvents))> _
Public Class P2100_EMV
	Implements _P2100_EMV

#Region "DECLARATIONS"

	Public Event CardDrawnEvent As CardDrawnEventHandler
	Public Event PinEnteredEvent As PinEnteredEventHandler
	Public Event CardChoiceEvent As CardChoiceEventHandler
	Public Event AmountConfirmedEvent As AmountConfirmedEventHandler
	Public Event AuthorizeEvent As AuthorizeEventHandler
	Public Event AmountRequiredEvent As AmountRequiredEventHandler
	Public Event PersonnummerRequiredEvent As PersonnummerRequiredEventHandler
	Public Event PinKeyPressedEvent As PinKeyPressedEventHandler
	Public Event InfoEvent As InfoEventHandler

	Friend Const FUNCTION_UNAVAILABLE As Integer = -99
	Friend Const REGISTRY_SETTINGS_KEY_NAME As String = "Talnedor POSiTION P2100 EMV"
	Protected Const IPOS_DLL_FILENAME As String = "FG197045.dll"

	' Delphi declarations needed to use the dll
	Friend Declare Function ipos_Init Lib "FG197045.dll" (ByVal Handle As Integer, ByVal Message As UInt32, ByVal Callback As CallBack, ByVal Id As Integer) As Integer
	Friend Declare Function ipos_Read Lib "FG197045.dll" (<MarshalAs(UnmanagedType.LPArray)> ByVal Data() As Byte, ByVal MaxLen As Integer, ByRef DataLen As Integer, ByVal Id As Integer) As Integer
	Friend Declare Function ipos_Close Lib "FG197045.dll" (ByVal Id As Integer) As Integer
	Friend Declare Function ipos_GetVersion Lib "FG197045.dll" (<MarshalAs(UnmanagedType.LPStruct)> ByVal versionInfo As IPOS_VERSIONINFO) As Integer
	Friend Declare Function ipos_Write Lib "FG197045.dll" (ByVal Data As Byte(), ByVal DataLen As Integer, ByVal Id As Integer) As Integer

	<StructLayout(LayoutKind.Sequential)> _
	Friend Structure IPOS_VERSIONINFO
		Public DLLVersionMajor As Int64
		Public DLLVersionMinor As Int64
		Public IsDebugVersion As Int64
		Public Name As String
		Public Manufacturer As String
		Public Copyright As String
	End Structure

	Private Enum DLL_Event_States
		No_Event = 0
		RequestAuthorize = 1
		RequestCard = 2
		RequestCardChoice = 3
		RequestConfirmAmount = 4
		RequestPIN = 5
		RequestPersonnummer = 6
		RequestConnect = 7
	End Enum

	Friend Enum FireEventETypes
		Info = 0
		Err = 1
		Authorize = 2
		Card = 3
		CardChoice = 4
		ConfirmAmount = 5
		Personnummer = 6
		PIN = 7
		PINKeyPressed = 8
		AmountRequired = 9
	End Enum 'KEEP IN SYNC!!!

	Private Shared CurrentDLLEventState As DLL_Event_States = DLL_Event_States.No_Event
	Private Shared CurrentTransactionType As TransactionType = TransactionType.Purchase

	Friend Enum TransactionType
		Purchase = 0
		Refund = 1
		Deposit = 2
		Withdrawal = 3
		Transfer = 4
		Balance = 5
		ChangePIN = 6
		Loyalty = 7
	End Enum

	Friend Enum Messages
		Start_State = 0
		Init_State = 1
		Close_State = 2
		Open_State = 3
		New_Customer_State = 4
		Card_Inserted_State = 5
		Transaction_State = 6
		Error_State = 7
		Busy_State = 8
	End Enum

	Friend Shared doiPOS As iPOS
	Friend Shared callHandle As CallBack
	Friend Shared infoFlag As Messages
	Friend Shared InfoEventData As String

	Private RequestDataSequenceNumber As Integer

	' Other declarations needed in the code
	Protected Const BAUD_RATE As Integer = 19200
	Protected Const PARITY As Integer = 2
	Protected Const DATA_BITS As Integer = 8

	Protected Const READ_ERROR As Integer = -100
	Protected Const WRITE_ERROR As Integer = -101
	Protected Const PORT_ERROR As Integer = -104
	Protected Const NO_DATA_RECEIVED As Integer = -107
	Protected Const OK As Integer = 1

	Protected Const DATE_TIME_FORMAT_STRING As String = "yyyy-MM-dd HH:mm"
	Protected Const DATE_FORMAT_STRING As String = "yyyy-MM-dd"
	Protected Const TIME_FORMAT_STRING As String = "HH:mm"

	Protected Const CHAR_CAPITAL_Å As Char = ChrW(93)
	Protected Const CHAR_CAPITAL_Ä As Char = ChrW(91)
	Protected Const CHAR_CAPITAL_Ö As Char = ChrW(92)
	Protected Const CHAR_Å As Char = ChrW(125)
	Protected Const CHAR_Ä As Char = ChrW(123)
	Protected Const CHAR_Ö As Char = ChrW(124)
	Protected Const CHAR_EURO As Char = ChrW(127)
	
	Protected Const TransactionStatusDefault As Integer = 0

	Protected Const WebResponseTimeout As Integer = 30000
	Protected Const SleepTime As Integer = 70
	Protected Const ThreadWaitTime As Integer = 600000
	Protected Const RegistryPath As String = "\Software\VB and VBA Program Settings\Talnedor POSiTION P2100\Settings"
	Protected Const DisplayTextFormatError As String = "DisplayFormatErr"
	Friend Const PPL_FTP_IP As String = "203.0.113.27:53634"

	Protected Shared Cont As Object
	Protected Shared Tim As Integer
	Protected Shared Cont_Type As String
	Protected Shared Cont_Amount As String
	Protected Shared Cont_CashbackAmount As String
	Protected Shared Cont_Moms As String
	Protected Shared Cont_AmountX As String
	Protected Shared Cont_Curr As String
	Protected Shared Cont_ID As String
	Protected Shared TransactionStatus As Integer = TransactionStatusDefault

	'Timers
	''' <summary>This timer is used to reset the Credit Card Timer.</summary>
	''' <remarks>NOT USED ANYMORE</remarks>
	Protected Shared CCTimer As Thread
	Protected Shared CCTimerRunning As Boolean = False
	''' <summary>This timer is used to reset the Personnummer Timer.</summary>
	''' <remarks>NOT USED ANYMORE</remarks>
	Protected Shared PINTimer As Thread
	Protected Shared PINTimerRunning As Boolean = False

	Protected Shared TermActive As Boolean
	Protected Shared PersNo As String
	Protected Shared Return_Password As String
	''' <summary>True if we have asked for the Pin</summary>
	Protected Shared PIN As Boolean
	Friend Shared PAN As String
	Protected Shared TRACK3 As String
	Protected Shared PROCESS_CODE As String
	Friend Shared TRACK2HASH As String
	Friend Shared EXPDATE As String
	Friend Shared CARDHOLDERNAME As String
	Protected Shared RawPinData As String
	Protected Shared THROW_EXCEPTION As Boolean
	Protected Shared TransactionActive As Boolean
	''' <summary>This timer is used to queue the different Request functions.</summary>
	''' <remarks>Setting this to False gives the thread a signal to abort itself.</remarks>
	Protected Shared TransactionHandlerThread As Thread
	''' <summary>This timer is used to enter the Amount.</summary>
	Protected Shared AMTtimer As Thread
	Protected Shared AMTtimerRunning As Boolean
	Protected Shared FSBtimer As Thread
	Protected Shared FSBtimerRunning As Boolean
	Protected Shared AmountThread As Thread
	Protected Shared AmountThreadRunning As Boolean
	Protected Shared PersNoThread As Thread
	Protected Shared PersNoThreadRunning As Boolean

	''' <summary>This property gives error info from the latest REST call.</summary>
	Protected Shared NetError As Integer
	Friend Shared LatestResponseCode As String
	Friend Shared LatestAuthNumber As String
	Friend Shared LatestReceiptData As String

	''' <summary>If we are in a managed loop or not.</summary>
	Protected Shared ManagedTransaction As Boolean
	Protected Shared BankAxeptCard As Boolean
	Protected Shared DoubleDUKPT As Boolean

	Friend Shared IsLoyalty As Boolean

	Friend Shared tagHT As New Hashtable

	Friend Shared DIRECT_CAPTURE As Boolean = False

	''' <summary>DLL functions as pin and dukpt keyloading are variable here.</summary>
	Protected Shared isK1200 As Boolean = False
	''' <summary>Contains the MAC for the Pin.</summary>
	Protected Shared PIN_MAC As String = ""
	Protected Shared PINBLOCK As String = ""
	Protected Shared PINSTR As String = ""
	Protected Shared PINKEY As String = ""
	Friend Shared ABORTED As Boolean = False

#End Region

	''' <summary>
	''' Joins the parts: the iPOS object and its reply handlers' way back to this object, the
	''' structure layouts (tags.xml), the callback that the DLL announces each message through, and the
	''' saved host.
	''' </summary>
	Public Sub New()
		doiPOS = New iPOS
		iPOS.myP2100 = Me
		If tagHT.Count = 0 Then Call New XMLWorker2().XMLReader(tagHT)
		callHandle = AddressOf doiPOS.Callback
		ipos_Init(0, 0, callHandle, 1)
		doiPOS.AuthHost = GetSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "Host", "")
	End Sub

#Region "ENTRY POINTS"

	''' <summary>This function starts a transaction, and puts the terminal in the RequestCard status.</summary>
	''' <param name="amount">The amount, entered without a comma.</param>
	''' <param name="vat">Vat, entered without a comma.</param>
	''' <param name="currency">Only 752 is supported in 'normal' transactions.</param>
	''' <param name="ID">The reference number for the transaction.</param>
	Public Function BeginTransaction(ByVal amount As String, ByVal vat As String, ByVal currency As String, ByVal ID As String, Optional ByVal usePin As Boolean = True, Optional ByVal DirectCapture As Boolean = True) As Object Implements _P2100_EMV.BeginTransaction

		ManagedTransaction = False
		Cont_Amount = amount
		Cont_CashbackAmount = String.Empty
		Cont_Moms = vat
		Cont_Curr = currency
		Cont_ID = ID
		PersNo = ""
		LatestResponseCode = ""
		LatestAuthNumber = ""
		LatestReceiptData = ""
		PIN = usePin
		DIRECT_CAPTURE = DirectCapture
		ABORTED = False
		BankAxeptCard = False
		DoubleDUKPT = False

		CurrentTransactionType = TransactionType.Purchase

		Dim result As Integer = RequestCard()
		If result = OK Then
			TransactionStatus = TransactionStatusDefault
			TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_ACTIVE
		End If

		Return result

	End Function

	''' <summary>Cancels the active transaction and goes back to the idle/activate state.</summary>
	Public Sub CancelTransaction() Implements _P2100_EMV.CancelTransaction
		'Synonym for Cancel Managed Transaction
		CancelManagedTransaction()
	End Sub

	''' <summary>Starts a managed transaction.</summary>
	''' <param name="ID">An ID for the receipt.</param>
	''' <returns>1 if Ok, otherwise negative.</returns>
	''' <remarks>When it returns 1 the system has gone to the RequestCard state.</remarks>
	Public Function BeginManagedTransaction(ByVal ID As String, Optional ByVal usePin As Boolean = True, Optional ByVal DirectCapture As Boolean = True) As Integer Implements _P2100_EMV.BeginManagedTransaction

		If Not ManagedTransaction Then
			'FIX for bug #392
			If infoFlag = Messages.Card_Inserted_State Or infoFlag = Messages.Transaction_State Then
				CancelTransaction()
			End If
		Else
			If infoFlag = Messages.Card_Inserted_State Or infoFlag = Messages.Transaction_State Then
				CancelManagedTransaction()
			End If
		End If

		ManagedTransaction = True
		CurrentDLLEventState = DLL_Event_States.No_Event
		doiPOS.AuthCalled = False
		doiPOS.resetTransInfo()

		PIN = usePin
		DIRECT_CAPTURE = DirectCapture
		ABORTED = False

		Cont = ""
		Tim = 0
		Cont_Type = ""
		Cont_Amount = ""
		Cont_CashbackAmount = String.Empty
		Cont_Moms = ""
		Cont_AmountX = ""
		Cont_Curr = ""
		If ID.Length < 101 Then
			Cont_ID = ID
		Else
			Return -1
		End If
		PersNo = ""
		Return_Password = ""
		PIN_MAC = ""
		PINBLOCK = ""
		PINSTR = ""
		PINKEY = ""
		PAN = ""
		PROCESS_CODE = ""
		TRACK2HASH = "" 'Implemented for 2100
		EXPDATE = ""
		CARDHOLDERNAME = ""
		RawPinData = ""
		LatestResponseCode = ""
		LatestAuthNumber = ""
		LatestReceiptData = ""
		CurrentTransactionType = TransactionType.Purchase

		TransactionStatus = TransactionStatusDefault
		TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_ACTIVE
		Return OK

	End Function

	Public Function CancelManagedTransaction() As Integer Implements _P2100_EMV.CancelManagedTransaction
		TransactionStatus = TransactionStatus And Not TransactionStatusEnum.TRANSACTION_ACTIVE

		Dim ret As Integer

		If infoFlag = Messages.New_Customer_State Or infoFlag = Messages.Card_Inserted_State Then
			ret = doiPOS.iPOS_End()
			'Set the transaction status
			Me.RemoveStatus(TransactionStatusEnum.WAITING_FOR_CARD)
			System.Threading.Thread.Sleep(500)
		Else
			ret = doiPOS.iPOS_Cancel()
			System.Threading.Thread.Sleep(500)
		End If

		Return ret
	End Function

	''' <summary>
	''' 2100 specific; Does nothing but call Refund().
	''' </summary>
	Public Function Chargeback(ByVal password As String, ByVal amount As String, ByVal vat As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As Integer Implements _P2100_EMV.Chargeback
		Return Refund(password, amount, vat, cardNumber, validMMYY, ID, currency, DirectCapture)
	End Function

	''' <summary>Only assumes control and gives return values back. Use SERIAL 16 for refund instead.</summary>
	''' <remarks>This feature is a little hack to stay away from 12-13 updates, should be built for live use.</remarks>
	Public Function Refund(ByVal password As String, ByVal amount As String, ByVal vat As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As Integer Implements _P2100_EMV.Refund

		PIN = False
		Cont = ""
		Tim = 0
		Cont_Type = ""
		Cont_Amount = ""
		Cont_CashbackAmount = String.Empty
		Cont_Moms = ""
		Cont_AmountX = ""
		If currency = "" Then
			currency = "752"
		End If
		Cont_Curr = currency
		Cont_ID = ID
		PIN_MAC = ""
		PINBLOCK = ""
		PINSTR = ""
		PINKEY = ""
		PAN = ""
		PROCESS_CODE = "200000"
		DIRECT_CAPTURE = DirectCapture
		ABORTED = False
		RawPinData = ""
		LatestResponseCode = ""
		LatestAuthNumber = ""
		LatestReceiptData = ""

		'Set up transaction details.
		ManagedTransaction = True
		doiPOS.AuthCalled = False
		doiPOS.resetTransInfo()

		CurrentTransactionType = TransactionType.Refund

		'Set the transaction status
		TransactionStatus = TransactionStatusDefault
		TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_ACTIVE

		Return OK
	End Function

	''' <summary>Tries to unload the iPOS DLL from the system.</summary>
	''' <returns>True if unloaded false if failed.</returns>
	Public Function Disconnect() As Integer Implements _P2100_EMV.Disconnect
		If infoFlag = Messages.Transaction_State Or infoFlag = Messages.Card_Inserted_State Or infoFlag = Messages.Busy_State Then
			Return -2
		Else
			Return doiPOS.iPOS_Close
		End If
	End Function

	Public Function Connect(ByVal portNbr As Integer) As Integer Implements _P2100_EMV.Connect
		infoFlag = Messages.Start_State
		Try
			Dim executablePath As New Uri(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase)
			Dim fileName As New FileInfo(executablePath.GetComponents(UriComponents.Path, UriFormat.SafeUnescaped))
			Dim path As String = fileName.DirectoryName
			If doiPOS.iPOS_Init(path & "\iPOS", portNbr, iPOS.comTypes.iPOS_COM, False, "") < 0 Then
				Return -20
			End If
		Catch ex As System.Exception
			If doiPOS.iPOS_Init(System.AppDomain.CurrentDomain.BaseDirectory & "\iPOS", portNbr, iPOS.comTypes.iPOS_COM, False, "") < 0 Then
				Return -20
			End If
		End Try
		If doiPOS.iPOS_Connect(GetTerminalID, PPL_FTP_IP) < 0 Then
			Return -30
		End If
		If doiPOS.iPOS_Open() < 0 Then
			Return -40
		Else
			Return OK
		End If
	End Function

	Public Function Connect() As Integer Implements _P2100_EMV.Connect
		Return FindTerminal(True)
	End Function

	Public Function FindTerminal(ByVal stayConnected As Boolean) As Integer Implements _P2100_EMV.FindTerminal
		Dim ret As Integer = -1
		Dim terminalComPort As String = -1
		Dim terminalComPorts As String() = GetPortsAsArray()
		For Each singlePort As String In terminalComPorts
			terminalComPort = Val(System.Text.RegularExpressions.Regex.Match(singlePort, "\d+$").Value)
			ret = Connect(terminalComPort)
			If ret = OK Then
				If Not stayConnected Then
					Disconnect()
				End If
				Return terminalComPort
			End If
		Next
		Return -1
	End Function

	''' <summary>The [amount], [vat] and [cashbackamount] parameters should be inputted without a comma, but with two decimals.</summary>
	''' <remarks>Apparently the terminal shows what credit card company it is. Currently its calling it VISA, and MasterCard. The two letters code it sends is called type, For VISA the returnvalue is NY instead of V0.</remarks>
	Public Function EnterAmount(ByVal amount As String, ByVal vat As String, Optional ByVal currency As String = "") As Integer Implements _P2100_EMV.EnterAmount

		If Not ManagedTransaction And CurrentTransactionType <> TransactionType.Refund Then
			Return -4
		End If

		If Len(amount) > 0 Then
			amount = Replace(amount, ",", "")
			amount = Replace(amount, ".", "")
			If CInt(amount) < 0 Then
				Return -1
			End If

			If Len(vat) > 0 Then
				vat = Replace(vat, ",", "")
				vat = Replace(vat, ".", "")
				If CInt(vat) < 0 Then
					Return -1
				End If
			Else
				vat = "0"
			End If
		Else
			Return -1
		End If

		If Len(currency) < 2 Then
			If Not Cont_Curr Is Nothing AndAlso Cont_Curr.Length = 3 Then
				currency = Cont_Curr
			Else
				currency = "752"
			End If
		End If

		Cont_Amount = amount
		Cont_Moms = vat
		Cont_Curr = currency

		TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_AMOUNT

		Return OK
	End Function

	Public Function EnterCashbackAmount(ByVal CashbackAmount As String) As Integer Implements _P2100_EMV.EnterCashbackAmount

		If Not ManagedTransaction AndAlso (infoFlag = Messages.Transaction_State Or infoFlag = Messages.Busy_State) Then
			Return -4
		End If

		Dim type As String = Left(PROCESS_CODE, 1)

		If type = "2" Then
			Return -1
		End If

		If IsNumeric(CashbackAmount) Then
			If Len(CashbackAmount) > 12 Then
				Return -3
			End If
			Cont_CashbackAmount = CashbackAmount

			PROCESS_CODE = Left(PROCESS_CODE, 1) & "9" & Right(PROCESS_CODE, 4)
			Return OK
		End If

		Return -2

	End Function

	''' <summary>Returning negative if called when not illiciated by the dll.</summary>
	Public Function EnterPersonnummer(ByVal personnummer As String) As Integer Implements _P2100_EMV.EnterPersonnummer
		Dim PAkeyword As String = "NO"
		Dim PAflag As Boolean
		If personnummer IsNot Nothing Then
			If personnummer.Length > 0 Then
				PAflag = True
				PAkeyword = "EB"
			Else
				PAflag = False
			End If
		Else
			PAflag = False
		End If
		If doiPOS.iPOS_Info_Response("", PAkeyword) > 0 Then
			Return OK
		End If

		Return -1
	End Function

	''' <summary>Used to answer the dll.</summary>
	''' <param name="ActionCommand">Two letters its responding to.</param>
	''' <param name="Response">Response.</param>
	Public Function InfoResponse(ByVal ActionCommand As String, Optional ByVal Response As String = "") As Integer Implements _P2100_EMV.InfoResponse
		If ActionCommand = "" Then
			Return -10
		ElseIf ActionCommand.Length <> 2 Then
			Return -10
		Else
			If doiPOS.iPOS_Info_Response(Response, ActionCommand) > 0 Then
				Return OK
			Else
				Return -1
			End If
		End If
	End Function

	''' <summary>Setting a ID that is returned with the result.</summary>
	Public Sub SetReceiptID(ByVal ID As String) Implements _P2100_EMV.SetReceiptID
		If Not ManagedTransaction AndAlso (infoFlag = Messages.Transaction_State Or infoFlag = Messages.Busy_State) Then
			Exit Sub
		End If
		If ID.Length < 101 Then
			Cont_ID = ID
		End If
	End Sub

	''' <summary>Getting the Transaction ID.</summary>
	Public Function GetReceiptID() As String Implements _P2100_EMV.GetReceiptID
		Return Cont_ID
	End Function

	Public Function RequestCard(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal readErrorRow0 As String, ByVal readErrorRow1 As String, ByVal readErrorRow2 As String, ByVal readErrorRow3 As String, ByVal readErrorX3Row0 As String, ByVal readErrorX3Row1 As String, ByVal readErrorX3Row2 As String, ByVal readErrorX3Row3 As String, ByVal readOKRow0 As String, ByVal readOKRow1 As String, ByVal readOKRow2 As String, ByVal readOKRow3 As String) As Integer Implements _P2100_EMV.RequestCard
		Return RequestCard()
	End Function

	''' <summary>Puts the terminal in the RequestCard state, and sends the request to the terminal..</summary>
	Public Function RequestCard() As Integer Implements _P2100_EMV.RequestCard
		Dim TransactionTypeForRequestCard As Char
		Select Case CurrentTransactionType
			Case TransactionType.Purchase
				TransactionTypeForRequestCard = "P"
			Case TransactionType.Refund
				TransactionTypeForRequestCard = "R"
			Case TransactionType.Deposit
				TransactionTypeForRequestCard = "D"
			Case TransactionType.Withdrawal
				TransactionTypeForRequestCard = "W"
			Case TransactionType.Transfer
				TransactionTypeForRequestCard = "T"
			Case TransactionType.Balance
				TransactionTypeForRequestCard = "B"
			Case TransactionType.ChangePIN
				TransactionTypeForRequestCard = "I"
			Case TransactionType.Loyalty
				TransactionTypeForRequestCard = "L"
			Case Else
				TransactionTypeForRequestCard = "P"
		End Select
		Return RequestCard(TransactionTypeForRequestCard)
	End Function

	Public Function ReadCardOnly(ByVal firstText As String, ByVal secondText As String) As Integer Implements _P2100_EMV.ReadCardOnly
		doiPOS.iPOS_Status()
		If infoFlag = Messages.Open_State Then
			ManagedTransaction = True
			If firstText.Length > 32 Then
				Return -1
			End If
			firstText = firstText.PadRight(32, CType(" ", Char))
			If secondText.Length > 32 Then
				Return -2
			End If
			secondText = secondText.PadRight(32, CType(" ", Char))
			TRACK2HASH = ""
			PAN = ""
			EXPDATE = ""
			CARDHOLDERNAME = ""

			EXPDATE = ""

			TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_CARD_READONLY
			Return doiPOS.iPOS_Read_Write_Card(firstText, secondText)
		Else
			Return -3
		End If
	End Function

	''' <summary>Puts the terminal in RequestCard state, and output's a code depending on what kind of card was swiped.</summary>
	''' <param name="TransactionType">R=retur, </param>
	Private Function RequestCard(ByVal TransactionType As Char) As Integer
		If doiPOS.iPOS_NewCustomer(TransactionType) = OK Then
			CurrentDLLEventState = DLL_Event_States.RequestCard

			TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_CARD

			Return OK
		Else
			CurrentDLLEventState = DLL_Event_States.No_Event

			Return -10
		End If

	End Function

	''' <summary>Moves the state forward from RequestCard and sends the request to the terminal</summary>
	Public Function RequestAuthorize(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String) As Integer Implements _P2100_EMV.RequestAuthorize
		Return RequestAuthorize()
	End Function

	''' <summary>Signals the dll that the transaction should begin and returns the state.</summary>
	Public Function RequestAuthorize() As Integer Implements _P2100_EMV.RequestAuthorize
		If (Cont_Amount <> "" And Cont_Moms <> "" And Cont_Curr <> "") And
				((TransactionStatus And TransactionStatusEnum.CARD_INSERTED) Or (TransactionStatus And TransactionStatusEnum.CARD_SWIPED)) Then

			TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_AUTHORIZE

			Select Case CurrentTransactionType

				Case TransactionType.Purchase

					If doiPOS.iPOS_Pay(Cont_Amount, Cont_Moms, Cont_Curr, Cont_CashbackAmount, "", Cont_ID, "") <> OK Then
						CurrentDLLEventState = DLL_Event_States.No_Event
						Return -20
					End If

				Case TransactionType.Refund

					If doiPOS.iPOS_Refund(Cont_Amount, Cont_Moms, Cont_Curr, "", Cont_ID) <> OK Then
						CurrentDLLEventState = DLL_Event_States.No_Event
						Return -20
					End If

			End Select

			CurrentDLLEventState = DLL_Event_States.RequestAuthorize

		Else

			If ((TransactionStatus And TransactionStatusEnum.CARD_INSERTED) Or (TransactionStatus And TransactionStatusEnum.CARD_SWIPED)) <> 0 Then
				FireEvent(FireEventETypes.AmountRequired, 0, Me)
				TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_AMOUNT
				CurrentDLLEventState = DLL_Event_States.No_Event
				Return -1
			Else
				TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_CARD
				Return -2
			End If

		End If

		Return OK
	End Function

	''' <summary>Sends a cancel message to the dll via a set of variabels set when this function is called.</summary>
	Public Function CancelRequestAuthorize() As Integer
		CurrentDLLEventState = DLL_Event_States.No_Event
		Return doiPOS.iPOS_Cancel
	End Function

	''' <summary>Cancels the request authroization and goes back to the idle state.</summary>
	Public Function CancelRequestCard() As Integer Implements _P2100_EMV.CancelRequestCard
		'Clear temp values that where set for the terminal.

		doiPOS.AuthCalled = False
		Dim Output As Integer = doiPOS.iPOS_End
		System.Threading.Thread.Sleep(500)
		'Set the transaction status
		Me.RemoveStatus(TransactionStatusEnum.WAITING_FOR_CARD)
		Return Output
	End Function

	''' <summary>Cancels the Read/Write Card function and sets the transaction status back to WatingForCardReadOnly = 0</summary>
	''' <returns>Returns 1 on success and negative otherwise.</returns>
	Public Function CancelReadCardOnly() As String Implements _P2100_EMV.CancelReadCardOnly
		If (TransactionStatus And TransactionStatusEnum.WAITING_FOR_CARD_READONLY) Then
			Dim ret As String = doiPOS.iPOS_Cancel
			System.Threading.Thread.Sleep(500)
			ret = doiPOS.iPOS_Open
			System.Threading.Thread.Sleep(500)
			Me.RemoveStatus(TransactionStatusEnum.WAITING_FOR_CARD_READONLY)
			Return ret
		End If
		Return -1
	End Function

	Public Function LoadKeys(Optional ByVal ForceLoad As Boolean = False) As Integer Implements _P2100_EMV.LoadKeys
		Return doiPOS.iPOS_New_Parameters()
	End Function

#End Region

#Region "EVENTS"

	''' <summary></summary>
	''' <param name="eType">Options are: [Info, [Authorize, [Card, CardChoice, Error, Confirm, PIN, PINKeys, PersonNoRequired, AmountRequired]]].
	''' Fire info on specific types. So FireInfo("Info",.....) will result in &amp;TY!INFO!! in the info field, ect.
	''' Variables that do not apply to a function might as well be left out.
	'''</param>
	''' <param name="delayMS">A delay if this event needs to fire after something else has happened.</param>
	''' <param name="val1">TY event: ResponseCard, AU event: Approved.</param>
	''' <param name="val2">TY event: ResponseType, AU/UF event: ResponseType.</param>
	''' <param name="val3">TY event: IsSwiped, </param>
	''' <param name="val4">TY event: IsInserted, AU event: ReponseError</param>
	''' <param name="val5">TY event: OnlineAuthNeeded, AU event: ResponseAuth</param>
	''' <param name="val6">TY event: ReaderDetectsCardholderPersNo.</param>
	''' <param name="val7">TY event: RequiresCardCodes. AU event: Network Error Code.</param>
	''' <param name="val8">AU event: Network Error Message.</param>
	<CodeAnalysis.SuppressMessage("Microsoft.Globalization", "CA1309:UseOrdinalStringComparison")> _
	Friend Sub FireEvent(ByVal eType As FireEventETypes, ByVal DelayMS As Integer, Optional ByVal val1 As Object = "", Optional ByVal val2 As Object = "", Optional ByVal val3 As Object = "", Optional ByVal val4 As Object = "", Optional ByVal val5 As Object = "", Optional ByVal val6 As Object = "", Optional ByVal val7 As Object = "", Optional ByVal val8 As Object = "", Optional ByVal val9 As Object = "", Optional ByVal val10 As Object = "")

		Dim parameters(2) As Object
		parameters(0) = DelayMS

		Select Case eType
			Case FireEventETypes.Info
				InfoEventData = Convert.ToString(val1) & GetReceiptDelimiterToken() & _
				Convert.ToString(val2) & GetReceiptDelimiterToken() & _
				Convert.ToString(val3) & GetReceiptDelimiterToken() & _
				Convert.ToString(val4) & GetReceiptDelimiterToken() & _
				Convert.ToInt32(val5) & GetReceiptDelimiterToken() & _
				Convert.ToString(val6) & GetReceiptDelimiterToken() & _
				Convert.ToString(val7) & GetReceiptDelimiterToken() & _
				Convert.ToInt32(val8)
				Dim args As New InfoEventArgs(Convert.ToString(val1), Convert.ToString(val2), Convert.ToString(val3), Convert.ToString(val4), Convert.ToInt32(val5), Convert.ToString(val6), Convert.ToString(val7), Convert.ToInt32(val8))
				Dim t As New System.Threading.Thread(AddressOf RaiseInfoEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.Authorize
				TransactionStatus = TransactionStatus And Not TransactionStatusEnum.TRANSACTION_ACTIVE

				' We always remove the waiting for authorize status
				TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_AUTHORIZE

				If Convert.ToBoolean(val1) Then
					' ok!

					TransactionStatus = TransactionStatus And Not TransactionStatusEnum.DECLINED

					' Set Success
					TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_OK

				Else

					If Convert.ToString(val2) = "T0" Then

						' Transaction Declined, but OK.
						TransactionStatus = TransactionStatus And Not TransactionStatusEnum.DECLINED

						'Transaction Test Ok
						TransactionStatus = TransactionStatus Or TransactionStatusEnum.TEST_TRANSACTION_OK

					Else

						TransactionStatus = TransactionStatus Or TransactionStatusEnum.DECLINED

					End If

				End If

				Dim netErrorCode As Integer = 0
				If IsNumeric(val7) Then
					netErrorCode = Convert.ToInt32(val7)
				End If
				If netErrorCode <> 0 Then
					NetError = netErrorCode
					TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
				End If

				Dim args As New AuthorizeEventArgs(Convert.ToBoolean(val1), Convert.ToString(val2), Convert.ToString(val3), Convert.ToString(val4), Convert.ToString(val5), Convert.ToString(val6), Convert.ToString(val9), Convert.ToString(val10), netErrorCode, Convert.ToString(val8))
				Dim t As New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.Card
				If Convert.ToBoolean(val3) Then
					'Tanken bak kortet.
					TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD
					'Set the CardOK status
					TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_OK
				Else
					'Set the No CreditCard status.
					TransactionStatus = TransactionStatus Or TransactionStatusEnum.NOT_CREDITCARD
				End If


				If Convert.ToBoolean(val5) Then
					'Set the Abort By Customer
					If infoFlag = Messages.New_Customer_State Then
						TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_CARD
					Else
						TransactionStatus = TransactionStatus Or TransactionStatusEnum.ABORT_BY_CUSTOMER
					End If
				End If


				'Here we get the card into the memory.
				If ManagedTransaction = False Then
					If RequestAuthorize() <> OK Then
						FireEvent(FireEventETypes.Err, 0)
					End If
				End If

				Dim args As New CardDrawnEventArgs(Convert.ToString(val1), Convert.ToString(val2), Convert.ToBoolean(val3), Convert.ToBoolean(val4), Convert.ToBoolean(val5), Convert.ToBoolean(val6))
				Dim t As New System.Threading.Thread(AddressOf RaiseCardDrawnEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.CardChoice
				Dim args As New CardChoiceEventArgs(Convert.ToInt32(val1), Convert.ToString(val2), Convert.ToInt32(val3), Convert.ToBoolean(val4))
				Dim t As New System.Threading.Thread(AddressOf RaiseCardChoiceEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.ConfirmAmount
				Dim args As New AmountConfirmedEventArgs(Convert.ToBoolean(val1), Convert.ToBoolean(val2), Convert.ToInt32(val3))
				Dim t As New System.Threading.Thread(AddressOf RaiseAmountConfirmedEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.Personnummer
				Dim args As New PersNoRequiredEventArgs
				Dim t As New System.Threading.Thread(AddressOf RaisePersonnummerRequiredEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.PIN
				Dim pinOk As Boolean
				If Not Boolean.TryParse(CStr(val1), pinOk) Then
					pinOk = False
				End If

				Dim noPin As Boolean
				If Not Boolean.TryParse(CStr(val2), noPin) Then
					noPin = False
				End If


				Dim abort As Boolean
				If Not Boolean.TryParse(CStr(val3), abort) Then
					abort = False
				End If
				Dim args As New PinEnteredEventArgs("", "", pinOk, noPin, abort)
				Dim t As New System.Threading.Thread(AddressOf RaisePinEnteredEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.PINKeyPressed
				Dim args As New PinKeyPressedEventArgs(Convert.ToString(val1))
				Dim t As New System.Threading.Thread(AddressOf RaisePinKeyPressedEvent)
				parameters(1) = args
				t.Start(parameters)

			Case FireEventETypes.Err
				Select Case CurrentDLLEventState
					Case DLL_Event_States.RequestAuthorize
						Dim args As New AuthorizeEventArgs(False, "TT", "", Convert.ToString(val1), "", "", "", "", Convert.ToInt32(val4), Convert.ToString(val5))
						Dim t As New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
						parameters(1) = args
						t.Start(parameters)
					Case DLL_Event_States.RequestCard
						Dim args As New CardDrawnEventArgs("", "", False, False, False, True)
						Dim t As New System.Threading.Thread(AddressOf RaiseCardDrawnEvent)
						parameters(1) = args
						t.Start(parameters)
					Case DLL_Event_States.RequestCardChoice
						Dim args As New CardChoiceEventArgs(0, "", 0, False)
						Dim t As New System.Threading.Thread(AddressOf RaiseCardChoiceEvent)
						parameters(1) = args
						t.Start(parameters)
					Case DLL_Event_States.RequestConfirmAmount
						Dim args As New AmountConfirmedEventArgs(False, False, 0)
						Dim t As New System.Threading.Thread(AddressOf RaiseAmountConfirmedEvent)
						parameters(1) = args
						t.Start(parameters)
					Case DLL_Event_States.RequestPersonnummer
						'Nothing atm.
					Case DLL_Event_States.RequestPIN
						Dim args As New PinEnteredEventArgs("", "", False, False, False)
						Dim t As New System.Threading.Thread(AddressOf RaisePinEnteredEvent)
						parameters(1) = args
						t.Start(parameters)
					Case DLL_Event_States.RequestConnect
						Dim args As New PinEnteredEventArgs("", "", False, False, False)
						Dim t As New System.Threading.Thread(AddressOf RaisePinEnteredEvent)
						parameters(1) = args
						t.Start(parameters)
				End Select

			Case FireEventETypes.AmountRequired
				TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_AMOUNT
				Dim args As New AmountRequiredEventArgs()
				Dim t As New System.Threading.Thread(AddressOf RaiseAmountRequiredEvent)
				parameters(1) = args
				t.Start(parameters)
		End Select
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaiseInfoEvent(ByVal data As Object)
		Dim myParameters() As Object = CType(data, Object())
		Dim delayMS = CInt(myParameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim myEArgs As InfoEventArgs = CType(myParameters(1), InfoEventArgs)
		RaiseEvent InfoEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaiseAuthorizeEvent(ByVal data As Object)
		Dim myParameters() As Object = CType(data, Object())
		Dim delayMS = CInt(myParameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim myEArgs As AuthorizeEventArgs = CType(myParameters(1), AuthorizeEventArgs)
		RaiseEvent AuthorizeEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaiseCardDrawnEvent(ByVal data As Object)
		Dim myParameters() As Object = CType(data, Object())
		Dim delayMS = CInt(myParameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim myEArgs As CardDrawnEventArgs = CType(myParameters(1), CardDrawnEventArgs)
		RaiseEvent CardDrawnEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaiseCardChoiceEvent(ByVal data As Object)
		Dim myParameters() As Object = CType(data, Object())
		Dim delayMS = CInt(myParameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim myEArgs As CardChoiceEventArgs = CType(myParameters(1), CardChoiceEventArgs)
		RaiseEvent CardChoiceEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaiseAmountConfirmedEvent(ByVal data As Object)
		Dim myParameters() As Object = CType(data, Object())
		Dim delayMS = CInt(myParameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim myEArgs As AmountConfirmedEventArgs = CType(myParameters(1), AmountConfirmedEventArgs)
		RaiseEvent AmountConfirmedEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaisePersonnummerRequiredEvent(ByVal data As Object)
		Thread.Sleep(10)
		Dim myParameters() As Object = CType(data, Object())
		Dim myEArgs As PersNoRequiredEventArgs = CType(myParameters(1), PersNoRequiredEventArgs)
		RaiseEvent PersonnummerRequiredEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaisePinEnteredEvent(ByVal data As Object)
		Dim myParameters() As Object = CType(data, Object())
		Dim delayMS = CInt(myParameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim myEArgs As PinEnteredEventArgs = CType(myParameters(1), PinEnteredEventArgs)
		RaiseEvent PinEnteredEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaisePinKeyPressedEvent(ByVal data As Object)
		Dim parameters() As Object = CType(data, Object())
		Dim delayMS = CInt(parameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim eventArg As PinKeyPressedEventArgs = CType(parameters(1), PinKeyPressedEventArgs)
		RaiseEvent PinKeyPressedEvent(eventArg)
		Thread.Sleep(10)
	End Sub

	''' <summary>Thread called when waiting to fire an event.</summary>
	''' <param name="data">Array of [Delaytime] and [EventArgs].</param>
	Protected Sub RaiseAmountRequiredEvent(ByVal data As Object)
		Dim myParameters() As Object = CType(data, Object())
		Dim delayMS = CInt(myParameters(0))
		If delayMS > 0 Then
			Thread.Sleep(delayMS)
		Else
			Thread.Sleep(10)
		End If
		Dim myEArgs As AmountRequiredEventArgs = CType(myParameters(1), AmountRequiredEventArgs)
		RaiseEvent AmountRequiredEvent(myEArgs)
		Thread.Sleep(10)
	End Sub

	Public Function CheckTalnedorMaintenance() As String Implements _P2100_EMV.CheckTalnedorMaintenance
		Dim responseOutput(6) As String
		Dim TalnedorID As String = String.Empty
		Dim TalnedorMessageCode As String = String.Empty
		Dim TalnedorMessage1 As String = String.Empty
		Dim TalnedorMessage2 As String = String.Empty


		Dim HTTP_TALNEDOR_Response As System.Net.HttpWebResponse = Nothing
		Dim strServerSecure As String = "secure.gateway.example"
		Dim HTTP_TELLUS_TALNEDOR_REQUEST = DirectCast(System.Net.WebRequest.Create("https://" & strServerSecure & "/POS/Maintenance"), System.Net.HttpWebRequest)
		HTTP_TELLUS_TALNEDOR_REQUEST.Timeout = 60000
		NetError = 0
		TransactionStatus = TransactionStatus And Not TransactionStatusEnum.AUTHORIZE_NET_FAILURE

		Try
			'Waits for the response and yells if a timeout has expired
			HTTP_TALNEDOR_Response = DirectCast(HTTP_TELLUS_TALNEDOR_REQUEST.GetResponse(), System.Net.HttpWebResponse)
		Catch ex As WebException
			HTTP_TALNEDOR_Response = TryCast(ex.Response, System.Net.HttpWebResponse)
			NetError = CType(ex.Status, Integer)
			TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
			If HTTP_TALNEDOR_Response IsNot Nothing Then
				Try
					HTTP_TALNEDOR_Response.Close()
				Catch ex2 As Exception
				End Try
			End If
			Return "0,,,"
		Catch ex As Exception
			NetError = -1
			TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
			If HTTP_TALNEDOR_Response IsNot Nothing Then
				Try
					HTTP_TALNEDOR_Response.Close()
				Catch ex2 As Exception
				End Try
			End If
			Return "0,,,"
		End Try

		'Get the stream object
		Dim resStream = HTTP_TALNEDOR_Response.GetResponseStream()
		responseOutput = Split(New StreamReader(resStream, System.Text.Encoding.ASCII).ReadToEnd(), ",")

		'Close the response.
		Try
			HTTP_TALNEDOR_Response.Close()
		Catch ex As Exception
		End Try


		If responseOutput.Length > 1 Then
			Try
				TalnedorID = responseOutput(0)
			Catch ex As Exception
				TalnedorID = "0"
			End Try
			Try
				TalnedorMessageCode = responseOutput(1)
			Catch ex As Exception
			End Try
			Try
				TalnedorMessage1 = responseOutput(2)
			Catch ex As Exception
			End Try
			Try
				TalnedorMessage2 = responseOutput(3)
			Catch ex As Exception
			End Try


		Else
			TalnedorID = "0"
		End If

		Return TalnedorID & "," & TalnedorMessageCode & "," & TalnedorMessage1 & "," & TalnedorMessage2

	End Function

#End Region

#Region "CARD DATA"

	Public Function GetCardData() As String Implements _P2100_EMV.GetCardData
		Dim data As String

		If PAN Is Nothing Then
			Return ""
		End If

		If PAN = "" Then
			Return ""
		Else
			data = PAN
		End If

		Dim PanStartPos As Integer
		PanStartPos = InStr(data, "=")
		If PanStartPos > 0 Then
			data = Left(PAN, PanStartPos + 4)
		End If

		If CheckSecurityLevel("FULL") Or IsLoyalty Then
			Return data
		ElseIf CheckSecurityLevel("UNMASKED") Then
			If PanStartPos > 0 Then
				data = StrDup(Len(data) - 11, "*") & Right(data, 11)
			Else
				Try
					data = StrDup(Len(data) - 6, "*") & Right(data, 6)
				Catch ex As Exception
					data = ""
				End Try
			End If
		Else
			If PanStartPos > 0 Then
				data = StrDup(Len(data) - 9, "*") & Right(data, 9)
			Else
				Try
					data = StrDup(Len(data) - 4, "*") & Right(data, 4)
				Catch ex As Exception
					data = ""
				End Try
			End If
		End If

		Return data
	End Function

	Public Function SetCardNumberManual(ByVal cardNumber As String, ByVal validMMYY As String) As Integer Implements _P2100_EMV.SetCardNumberManual
		Dim hasTrack2Data As Boolean
		Dim cardPan As String = ""
		Dim track2 As String = ""

		hasTrack2Data = cardNumber.Contains("=")

		If hasTrack2Data Then
			If cardNumber.Length > cardNumber.IndexOf("=") + 5 Then
				track2 = cardNumber
				PAN = cardNumber
			Else
				If CheckCardValidMMYY(Mid(cardNumber, cardNumber.IndexOf("=") + 2, 4)) = False Then
					Return -2
				End If
				cardPan = cardNumber.Substring(0, cardNumber.IndexOf("="))
				hasTrack2Data = False
				PAN = cardNumber.Substring(0, cardNumber.IndexOf("=") + 5)
			End If
		Else
			If validMMYY <> "" Then
				If CheckCardValidMMYY(validMMYY) = False Then
					Return -2
				End If
				cardPan = cardNumber
				PAN = cardNumber & "=" & validMMYY
			End If
		End If

		Return doiPOS.iPOS_Put_Card_Data(hasTrack2Data, cardPan, "", track2, "")
	End Function

	Private Function CheckCardValidMMYY(ByVal validMMYY As String) As Boolean
		Try
			If validMMYY.Length <> 4 Then
				Return False
			End If
			If Not IsNumeric(validMMYY) Then
				Return False
			End If
			If Left(validMMYY, 2) > 12 Then
				Return False
			End If
			If Right(validMMYY, 2) < Right(Now.Year, 2) Then
				Return False
			End If
			If Right(validMMYY, 2) = Right(Now.Year, 2) Then
				If Left(validMMYY, 2) < Now.Month Then
					Return False
				End If
			End If
		Catch ex As Exception
			Return False
		End Try
		Return True
	End Function

	Friend Function GetCurrentCardValidMMYY() As String
		If Not PAN Is Nothing AndAlso PAN.Length > 0 AndAlso PAN.Contains("=") AndAlso PAN.Length >= PAN.IndexOf("=") + 4 Then
			Return PAN.Substring(PAN.IndexOf("=") + 1, 4)
		End If
		Return ""
	End Function

#End Region

#Region "CONFIGURATION"
	Public Sub SetHost(ByVal Host As String) Implements _P2100_EMV.SetHost
		doiPOS.AuthHost = Host
		SaveSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "Host", doiPOS.AuthHost)
	End Sub

	Public Function GetHost() As String Implements _P2100_EMV.GetHost
		Return GetSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "Host", doiPOS.AuthHost)
	End Function

	Public Function GetLocationOnDisk() As String Implements _P2100_EMV.GetLocationOnDisk
		Try
			Return System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase
		Catch ex As Exception
			Return "ERROR: " & ex.Message()
		End Try
	End Function

	Public Sub SetLogFilePath(ByVal FileName As String) Implements _P2100_EMV.SetLogFilePath
		If FileName = String.Empty Then
			FileName = "C:\Talnedor.log"
		End If
		SaveSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "LogFile", FileName)
	End Sub

	Public Function GetLogFilePath() As String Implements _P2100_EMV.GetLogFilePath
		Return GetSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "LogFile", "C:\Talnedor.log")
	End Function

	Public Function GetNetworkError() As Integer Implements _P2100_EMV.GetNetworkError
		Return NetError
	End Function

	Public Function GetPorts() As String Implements _P2100_EMV.GetPorts
		Dim Ret As String = ""
		Dim allPorts As String() = System.IO.Ports.SerialPort.GetPortNames()
		For Each port As String In allPorts
			Ret &= "," & port
		Next
		If Len(Ret) > 0 Then
			Ret = Right(Ret, Len(Ret) - 1)
		End If
		Return Ret
	End Function

	Public Function GetPortsAsArray() As String() Implements _P2100_EMV.GetPortsAsArray
		Return System.IO.Ports.SerialPort.GetPortNames()
	End Function

	Public Function GetTellusPayID() As String Implements _P2100_EMV.GetTellusPayID
		Return GetSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "TellusPayID", "-1")
	End Function

	Public Sub SetTellusPayID(ByVal tellusPayID As String) Implements _P2100_EMV.SetTellusPayID
		SaveSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "TellusPayID", tellusPayID)
	End Sub

	Public Function GetTerminalID() As String Implements _P2100_EMV.GetTerminalID
		Return GetSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "TerminalID", "-1")
	End Function

	Public Sub SetTerminalID(ByVal terminalID As String) Implements _P2100_EMV.SetTerminalID
		If Left(terminalID, 2) <> "14" AndAlso terminalID.Length > 2 Then
			terminalID = "14" & Microsoft.VisualBasic.Left(terminalID, terminalID.Length - 1)
		End If
		SaveSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "TerminalID", terminalID)
	End Sub

	Public Function GetTransactionStatus() As Integer Implements _P2100_EMV.GetTransactionStatus
		Return TransactionStatus
	End Function

	Public Function GetTransactionStatusString() As String Implements _P2100_EMV.GetTransactionStatusString
		Return Convert.ToString(TransactionStatus, 2).PadLeft(22, "0"c)
	End Function

	''' <summary>Returns the version number, sub version and other informations about the class library and control.</summary>
	Public Function GetVersion() As String Implements _P2100_EMV.GetVersion
		Dim locale As String = "SWE"
		If Right(IPOS_DLL_FILENAME, 5) = "d.dll" Then
			locale = locale & ",iPOS-D"
		End If
		Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & "," & locale & ",EMV"
	End Function

	Public Function GetReceiptDelimiterToken() As String Implements _P2100_EMV.GetReceiptDelimiterToken
		Return doiPOS.ReceiptDelimiterToken
	End Function

	Public Sub SetReceiptDelimiterToken(ByVal NewToken As String) Implements _P2100_EMV.SetReceiptDelimiterToken
		If NewToken.Length > 0 And NewToken.Length < 256 Then
			doiPOS.ReceiptDelimiterToken = NewToken
		End If
	End Sub

#End Region

#Region "MISCELLANEOUS"
	Public Function SettleAll() As String Implements _P2100_EMV.SettleAll
		CancelManagedTransaction()

		Dim settleString As String = ""
		Dim settleStringReport As String = ""

		'First you send a "logon" command. This logs on the device to the server.
		'HOST SAYS : OPERATION SUCCESSFUL
		If doiPOS.iPOS_Maintenance("L", settleString, "", "") > 0 Then

			'Then send a "Settle". Should show total no of logons, total amount and sales, refunds, cash payouts ect.
			'HOST SAYS: WAIT A BIT MORE PLEASE WAIT
			settleString = ""
			If doiPOS.iPOS_Maintenance("C", settleString, "", "") > 0 Then

				If settleString.Length > 53 Then

					Dim settleParts As String() = settleString.Split(CChar("&"))
					If settleParts(0).Length > 53 Then
						settleStringReport = settleParts(0).Substring(6, 4) & ";" & settleParts(0).Substring(10, 19) & ";" & settleParts(0).Substring(29, 4) & ";" & settleParts(0).Substring(33, 19)
					End If
					'settlement result report / Totalrapport
					If settleParts.Length > 2 Then
						If settleParts(2).Length > 53 Then
							settleStringReport = settleStringReport & ";" & settleParts(2).Substring(6, 4) & ";" & settleParts(2).Substring(10, 19) & ";" & settleParts(2).Substring(29, 4) & ";" & settleParts(2).Substring(33, 19)
						Else
							settleStringReport = settleStringReport & ";9999;9999999999999999999;9999;9999999999999999999"
						End If
					Else
						settleStringReport = settleStringReport & ";9999;9999999999999999999;9999;9999999999999999999"
					End If

				Else
					Log("ERROR Settle return message was to short, it should be above 53 and it was: " & settleString.Length.ToString())
				End If

			Else
				Log("ERROR Could not send a settle command to the host")
			End If

		Else
			Log("ERROR Could not send a logon command to the host")

		End If

		If settleStringReport.Length < 2 Then
			'Retur if something goes wrong 
			settleStringReport = "-1;-1;-1;-1;-1;-1;-1;-1"
		End If

		Return settleStringReport
	End Function

	Public Function VoidTransaction(ByVal AuthNo As String, Optional ByVal startRow0 As String = "", Optional ByVal startRow1 As String = "", Optional ByVal startRow2 As String = "", Optional ByVal startRow3 As String = "") As String Implements _P2100_EMV.VoidTransaction
		Return doiPOS.iPOS_Corr(AuthNo)
	End Function

	Public Function GetReceiptData() As String Implements _P2100_EMV.GetReceiptData
		Return LatestReceiptData
	End Function

	Public Function GetInfoEvent() As String Implements _P2100_EMV.GetInfoEvent
		Return InfoEventData
	End Function
#End Region

#Region "PIN ENTRY"
	''' <summary>We do not get PIN events on the 2100 terminals.</summary>
	Public Function RequestPin() As Integer Implements _P2100_EMV.RequestPin
		Return FUNCTION_UNAVAILABLE
	End Function

	''' <summary>We do not get PIN events on the 2100 terminals.</summary>
	Public Function RequestPin(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal pinOutputPosition As Integer, ByVal OkRow0 As String, ByVal OkRow1 As String, ByVal OkRow2 As String, ByVal OkRow3 As String) As Integer Implements _P2100_EMV.RequestPin
		Return FUNCTION_UNAVAILABLE
	End Function

	''' <summary>We do not get PIN events on the 2100 terminals.</summary>
	Public Sub CancelRequestPin() Implements _P2100_EMV.CancelRequestPin
		'No.
	End Sub
#End Region

#Region "BANK CHOICE"
	''' <summary>Currently unavailable.</summary>
	Public Function RequestCardChoice(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal OkRow0 As String, ByVal OkRow1 As String, ByVal OkRow2 As String, ByVal OkRow3 As String) As Integer Implements _P2100_EMV.RequestCardChoice
		Return FUNCTION_UNAVAILABLE 'not needed.
	End Function

	Public Function RequestCardChoice() As Integer Implements _P2100_EMV.RequestCardChoice
		Return FUNCTION_UNAVAILABLE 'not needed.	
	End Function

	Public Sub CancelRequestCardChoice() Implements _P2100_EMV.CancelRequestCardChoice
		'Not supported by the PHX 2100.
	End Sub
#End Region

#Region "COLD CONFIRM"
	Public Function RequestConfirmAmount(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal keyPressedRow0 As String, ByVal keyPressedRow1 As String, ByVal keyPressedRow2 As String, ByVal keyPressedRow3 As String) As Integer Implements _P2100_EMV.RequestConfirmAmount
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Function RequestConfirmAmount() As Integer Implements _P2100_EMV.RequestConfirmAmount
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Sub CancelRequestConfirmAmount() Implements _P2100_EMV.CancelRequestConfirmAmount
	End Sub
#End Region

#Region "PERSONNUMMER"
	Public Function RequestPersonnummer(ByVal row0 As String, ByVal row1 As String, ByVal row2 As String, ByVal row3 As String) As Integer Implements _P2100_EMV.RequestPersonnummer
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Function RequestPersonnummer() As Integer Implements _P2100_EMV.RequestPersonnummer
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Sub CancelRequestPersonnummer() Implements _P2100_EMV.CancelRequestPersonnummer
	End Sub
#End Region

#Region "SWEDBANK CHOICE"
	''' <summary>Swedbank choice not available on 2100.</summary>
	''' <remarks>DEPRECATED WILL BE REMOVED</remarks>
	Public Sub SetFSBChoice(ByVal debit As Boolean) Implements _P2100_EMV.SetFSBChoice
	End Sub

	''' <summary>Swedbank choice not available on 2100.</summary>
	Public Sub SetSwedbankChoice(ByVal debit As Boolean) Implements _P2100_EMV.SetSwedbankChoice
		SetFSBChoice(debit)
	End Sub
#End Region

#Region "BEEP, CAPTURE, MANUAL TRANSACTION AND CONNECTION STATE"
	Public Function BeginManualTransaction(ByVal amount As String, ByVal vat As String, ByVal personnummer As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As String Implements _P2100_EMV.BeginManualTransaction
		Return String.Empty
	End Function

	Public Function Beep(ByVal time100ms As Integer) As Integer Implements _P2100_EMV.Beep
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Function Capture(ByVal AuthNo As String, Optional ByVal NewAmount As String = "", Optional ByVal EmployeeNo As String = "", Optional ByVal BankRefNbr As String = "") As String Implements _P2100_EMV.Capture
		Return String.Empty
	End Function

	Public Function IsConnected() As Boolean Implements _P2100_EMV.IsConnected
		If infoFlag = Messages.Transaction_State Then
			Return True
		Else
			If doiPOS.iPOS_Status = OK Then
				Select Case infoFlag
					Case Messages.Open_State, Messages.New_Customer_State, Messages.Card_Inserted_State, Messages.Transaction_State, Messages.Busy_State
						Return True
					Case Else
						Return False
				End Select
			Else ' Close_State 
				Return False
			End If
		End If
	End Function

#End Region

#Region "DAR AND KEYS"
	''' <summary>Does nothing atm.</summary>
	''' <remarks>See GetCardData.</remarks>
	Public Function DAR() As String Implements _P2100_EMV.DAR
		Return String.Empty
	End Function

	''' <summary>Does nothing atm.</summary>
	Public Function CheckKeys() As String Implements _P2100_EMV.CheckKeys
		Return String.Empty
	End Function

	''' <summary>Does nothing atm.</summary>
	Public Function DelKey(ByVal password As String) As Integer Implements _P2100_EMV.DelKey
		Return FUNCTION_UNAVAILABLE
	End Function

#End Region

#Region "WEB TIMEOUT"

	Public Sub SetWebTimeout(ByVal timeoutMS As Integer) Implements _P2100_EMV.SetWebTimeout
	End Sub

	Public Function GetWebTimeout() As Integer Implements _P2100_EMV.GetWebTimeout
		Return FUNCTION_UNAVAILABLE
	End Function
#End Region

#Region "OFFLINE TRANSACTION AND OFFLINE UNIT"
	Public Function SetOfflinePath(ByVal Path As String) As Boolean Implements _P2100_EMV.SetOfflinePath
		Return False
	End Function

	Public Function GetOfflinePath() As String Implements _P2100_EMV.GetOfflinePath
		Return String.Empty
	End Function
#End Region

#Region "INQUIRY AND LOYALTY ACCOUNTS"
	Public Function GetPinData() As String Implements _P2100_EMV.GetPinData
		Return String.Empty
	End Function

	Public Function GetPinMac() As String Implements _P2100_EMV.GetPinMac
		Return String.Empty
	End Function

	Public Sub SetPinData(ByVal pinData As String, ByVal pinMAC As String) Implements _P2100_EMV.SetPinData
	End Sub

	Public Function GetProcessCode() As String Implements _P2100_EMV.GetProcessCode
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Function GetSecurityLevelKey() As String Implements _P2100_EMV.GetSecurityLevelKey
		Return GetSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "SecurityLevelKey", "")
	End Function

	Public Sub SetSecurityLevelKey(ByVal SecurityLevelKey As String) Implements _P2100_EMV.SetSecurityLevelKey
		SaveSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "SecurityLevelKey", SecurityLevelKey)
	End Sub

	Public Function GetTerminalLanguage() As String Implements _P2100_EMV.GetTerminalLanguage
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Sub SetTerminalLanguage(ByVal index As Integer) Implements _P2100_EMV.SetTerminalLanguage
	End Sub

	Public Function GetTerminalSerial() As String Implements _P2100_EMV.GetTerminalSerial
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Function GetTransactionAuthorizationNumber() As String Implements _P2100_EMV.GetTransactionAuthorizationNumber
		Return LatestAuthNumber
	End Function

	Public Function GetTransactionResponseCode() As String Implements _P2100_EMV.GetTransactionResponseCode
		Return LatestResponseCode
	End Function

	Public Function OfflineTransaction(ByVal Amount As String, ByVal Vat As String, ByVal PAN As String, ByVal ReceiptID As String, ByVal BankAuthorizationCode As String, Optional ByVal CurrencyCode As String = "", Optional ByVal Refund As Boolean = False, Optional ByVal DirectCapture As Boolean = True, Optional ByVal SwedbankCredit As Boolean = False) As String Implements _P2100_EMV.OfflineTransaction
		Return String.Empty
	End Function

	Public Function ProcessOfflineTransaction(ByVal OfflineTransactionID As String) As String Implements _P2100_EMV.ProcessOfflineTransaction
		Return String.Empty
	End Function

	Public Sub SetCardData(ByVal cardData As String) Implements _P2100_EMV.SetCardData
		'No.
	End Sub

	Public Sub SetProcessCode(ByVal processCode As String) Implements _P2100_EMV.SetProcessCode
		'No.
	End Sub

#End Region

#Region "BIT OTHER STUFF"
	Public Function GetTerminalComPort() As Integer Implements _P2100_EMV.GetTerminalComPort
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Sub SetTerminalComPort(ByVal newPort As Integer) Implements _P2100_EMV.SetTerminalComPort
	End Sub

	Public Function SetText(ByVal text As String, ByVal row As Integer, Optional ByVal inverted As Boolean = False) As Integer Implements _P2100_EMV.SetText
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Function SetText(ByVal row0 As String, ByVal row1 As String, ByVal row2 As String, ByVal row3 As String, Optional ByVal inverted As Boolean = False) As Integer Implements _P2100_EMV.SetText
		Return FUNCTION_UNAVAILABLE
	End Function

	Public Function UnlockPED() As Boolean Implements _P2100_EMV.UnlockPED
		Return False
	End Function

	Public Function GetLockStatus() As Boolean Implements _P2100_EMV.GetLockStatus
		Return False
	End Function
#End Region

	''' <summary>
	''' Returns data collected from the [VT] response.
	''' </summary>
	''' <returns>The track 2 hash collected during [RequestCard] if successfull, otherwise null.</returns>
	''' <remarks>This data is only collected if [RequestCard] is invoked first.</remarks>
	Public Function GetTrack2Hash() As String Implements _P2100_EMV.GetTrack2Hash
		Return TRACK2HASH
	End Function

	''' <summary>
	''' Returns data collected from the [VT] response.
	''' </summary>
	''' <returns>The Cardholder name, collected during [RequestCard] if successfull, otherwise null.</returns>
	Public Function GetCardholderName() As String Implements _P2100_EMV.GetCardholderName
		Return CARDHOLDERNAME?.Replace("/", " ") 'remove slash
	End Function

	''' <summary>
	''' Returns data collected from the [VT] response.
	''' </summary>
	''' <returns>The expirydate for the card, collected during [RequestCard] if successfull, otherwise null.</returns>
	Public Function GetExpireDate() As String Implements _P2100_EMV.GetExpireDate
		Return EXPDATE
	End Function

	''' <summary>Returns the 6 first digits of the cardnumber.</summary>
	Public Function GetCardBin() As String Implements _P2100_EMV.GetCardBin
		Return Left(PAN, 6)
	End Function

#Region "SECURE"
	Private Function CheckSecurityLevel(ByVal Level As String) As Boolean
		'Get the key.
		Dim Key As String = Me.GetSecurityLevelKey()
		If Key = String.Empty Then
			Return False
		End If

		'Get the tellus pay id.
		Dim ID = Me.GetTellusPayID()
		If ID = String.Empty Then
			Return False
		End If

		'Calculate and code to base64.
		Dim s As SHA1 = SHA1.Create()
		Dim Text As String = ID & Level & ID & "TALNEDOR"
		Dim bytes() As Byte = s.ComputeHash(System.Text.Encoding.Default.GetBytes(Text), 0, Text.Length)
		Dim ret As String = ""
		For Each b As Byte In bytes
			If b < 16 Then
				ret &= CInt(0)
			End If
			ret &= Convert.ToString(b, 16).ToUpper
		Next
		ret = Convert.ToBase64String(bytes)
		ret = Left(ret, ret.Length - 1)

		'Return the true statment if the key generated matches the key stated.
		If ret = Key Then
			Return True
		Else
			Return False
		End If
	End Function

#End Region

	''' <summary>Writes a message in the log file set in the registry.</summary>
	''' <param name="Text">The message to be written in the log.</param>
	Friend Sub Log(ByVal Text As String)

		Dim FilePath As String = GetSetting(REGISTRY_SETTINGS_KEY_NAME, "Settings", "LogFile", "C:\Talnedor.log")

		Try
			File.AppendAllText(FilePath, Format(Now, DATE_TIME_FORMAT_STRING & ":ss") & " " & Text & vbCrLf)
		Catch ex As Exception
		End Try

	End Sub

	''' <summary>Adds or removes the status of card inserted or not.</summary>
	''' <param name="Inserted">True if the card is inserted in the reader.</param>
	Friend Sub CardInserted(ByVal Inserted As Boolean)

		If Inserted Then
			TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_INSERTED
		Else
			TransactionStatus = TransactionStatus And Not TransactionStatusEnum.CARD_INSERTED
		End If

	End Sub

	''' <summary>Adds or removes the status of card swiped or not.</summary>
	''' <param name="Swiped">True if the card is swiped in the reader.</param>
	Friend Sub CardSwiped(ByVal Swiped As Boolean)

		If Swiped Then
			TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_SWIPED
		Else
			TransactionStatus = TransactionStatus And Not TransactionStatusEnum.CARD_SWIPED
		End If

	End Sub

#Region "STATUS COMMANDS"

	''' <summary>
	''' Sets the particular status.
	''' </summary>
	''' <param name="status">The status will be added.</param>
	''' <remarks>When a particular status become not true, it will have a logic OR with the TransactionStatus constant.</remarks>
	Friend Sub AddStatus(ByVal status As TransactionStatusEnum)
		TransactionStatus = TransactionStatus Or status
	End Sub


	''' <summary>
	''' Removes the particular status.
	''' </summary>
	''' <param name="status">The status will be removed.</param>
	''' <remarks>When a particular status become true, it will logic OR with NOT TransactionStatus constant.</remarks>
	Friend Sub RemoveStatus(ByVal status As TransactionStatusEnum)
		TransactionStatus = TransactionStatus And Not status
	End Sub

	''' <summary>
	''' Give a check on particular status if it remains or not.
	''' </summary>
	''' <returns>True if the card is inserted in the reader.</returns>
	''' <remarks>After the CARD_INSERTED status is true, it will logic AND with TransactionStatus constant by using CARD_INSERTED.</remarks>
	Friend Function IsCardInserted() As Boolean
		If TransactionStatus And TransactionStatusEnum.CARD_INSERTED Then
			Return True
		End If

		Return False
	End Function

#End Region

#Region "ENUM FOR TRANSACTION STATUS"
	''' <summary>
	''' Status code for transaction.
	''' </summary>
	Public Enum TransactionStatusEnum As Integer
		''' <summary>A transaction was started.</summary>
		TRANSACTION_ACTIVE = 1

		''' <summary>The transaction is ok. Only seen in EZRealTime atm.</summary>
		TRANSACTION_OK = 2

		''' <summary>The card is correctly read.</summary>
		CARD_OK = 4

		''' <summary>The Card is not a card of the standard size.</summary>
		NOT_CREDITCARD = 8

		''' <summary>Transaction must go online.</summary>
		ONLINE_AUTHORIZATION = 16

		''' <summary>This is false in some cases.</summary>
		REQUIRE_PIN = 32

		''' <summary>A card was swiped and the cashwithdrawal option is not allowed.</summary>
		CASH_WITHDRAWAL_NOT_ALLOWED = 64

		''' <summary>No pin entered.</summary>
		NO_PIN = 128

		''' <summary>Enter pin on keypad.</summary>
		PIN_ENTERED = 256

		''' <summary>Waiting for amount confirmation.</summary>
		WAITING_FOR_AMMOUNT_CONFIRM = 512

		''' <summary>Amount was confirmed.</summary>
		AMOUNT_CONFIRMED = 1024

		''' <summary>Authorization Failure.</summary>
		AUTHORIZE_NET_FAILURE = 2048

		''' <summary>False when transaction declined.</summary>
		DECLINED = 4096

		''' <summary>Set when TEST_OK</summary>
		TEST_TRANSACTION_OK = 8192

		''' <summary>Waiting for a Credit Card.</summary>
		WAITING_FOR_CARD = 16384

		''' <summary>Waiting for a Pin.</summary>
		WAITING_FOR_PIN = 32768

		''' <summary>Swedens Credit choice.</summary>
		WAITING_FOR_FSB = 65536

		''' <summary>Alias of WaitingForFSB.</summary>
		WAITING_FOR_SWEDBANK = 65536

		''' <summary>Setup Transaction sent, waiting for authorization.</summary>
		WAITING_FOR_AUTHORIZE = 131072

		''' <summary>Abort by customer.</summary>
		ABORT_BY_CUSTOMER = 262144

		''' <summary>Waiting for a Personnummer.</summary>
		WAITING_FOR_PERSNO = 524288

		''' <summary>Waiting for amount.</summary>
		WAITING_FOR_AMOUNT = 1048576

		''' <summary>Card is inserted.</summary>
		CARD_INSERTED = 2097152

		''' <summary>Card is swiped.</summary>
		CARD_SWIPED = 4194304

		''' <summary>Application selection.</summary>
		WAITING_FOR_APPSEL = 8388608

		''' <summary>Waiting for a card in ReadCardOnly function.</summary>
		WAITING_FOR_CARD_READONLY = 16777216
	End Enum

#End Region

End Class
