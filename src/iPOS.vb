' Drives a card payment terminal over a tag-length-value message protocol. Each command method
' builds nested TLVs in hex, getHeader wraps them in an envelope, and send_iPOS writes the bytes.
' Most commands then block on a shared event until a reply handler signals it. Replies enter
' through Callback, which splits the bytes into a TLV list and starts a new thread for the handler
' that matches the last tag. Handlers store the result in the shared syncObj, update the state in
' P2100_EMV.infoFlag and raise events through the shared myP2100. Because all of this state is
' shared, only one waiting command can be outstanding at a time, and response_Init saves the PIN
' pad type and id that iPOS_Connect later sends.
Option Explicit On

Imports System.Net
Imports System.Runtime.InteropServices

<Guid("248CF49C-4C94-49d8-9EFF-4CC928462DD6"), ComVisible(False), ClassInterface(ClassInterfaceType.None)> _
Partial Friend Class iPOS
    ''' <summary>
    ''' Timeouts are in milliseconds: 30 s for a normal transaction and 2 s for a connection. The
    ''' shared fields transactionTimeout and connectionTimeout start from these values.
    ''' </summary>
    Protected Const TRANSACTION_TIMEOUT_MS As Integer = 30000
    Protected Const TRANSACTION_CONNECTION_TIMEOUT_MS As Integer = 2000
    ''' <summary>
    ''' 305 s. iPOS_Maintenance switches transactionTimeout to this value for the length of its call
    ''' and puts the 30 s value back on each of its exit paths.
    ''' </summary>
    Protected Const MAINTENANCE_TRANSACTION_TIMEOUT_MS As Integer = 305000
    Protected Const FTP_USER_PREFIX As String = "777777"
    Protected Const FTP_TIMEOUT As Integer = 60000

    ''' <summary>
    ''' Default primary and secondary authorization hosts. AuthHost and SecAuthHost join an address
    ''' and its port as "address:port" whenever no valid value has been stored yet.
    ''' </summary>
    Protected Const AUTH_HOST_IP As String = "203.0.113.20"
    Protected Const SEC_AUTH_HOST_IP As String = "203.0.113.132"
    Protected Const AUTH_HOST_PORT As Integer = 975
    Protected Const SEC_AUTH_HOST_PORT As Integer = 975

    ''' <summary>
    ''' Shared target of every status change and FireEvent call in the reply handlers. The handlers
    ''' call it directly, so it must be assigned before the terminal starts sending replies.
    ''' </summary>
    Friend Shared myP2100 As P2100_EMV

    ''' <summary>
    ''' The backing fields are shared, so a host set through one instance is seen by every instance
    ''' of the class.
    ''' </summary>
    Private Shared _myAuthHost As String
    Private Shared _mySecAuthHost As String

    ''' <summary>
    ''' The host is kept as "address:port". The getter treats any stored value of ten or more
    ''' characters as set. Otherwise it builds the default from AUTH_HOST_IP and AUTH_HOST_PORT,
    ''' stores it and returns it.
    ''' </summary>
    Friend Property AuthHost() As String
        Get
            If Not _myAuthHost Is Nothing AndAlso _myAuthHost.Length > 9 Then Return _myAuthHost
            _myAuthHost = iPOS.AUTH_HOST_IP & ":" & CStr(AUTH_HOST_PORT)
            Return _myAuthHost
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing AndAlso Value.Length > 9 AndAlso Value.Contains(":") Then
                Dim hostParts() As String = Value.Split(CChar(":"))

                If hostParts.Length = 2 Then
                    If IPAddress.TryParse(hostParts(0), Nothing) Then
                        If IsNumeric(hostParts(1)) Then
                            _myAuthHost = Value
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as AuthHost, applied to the secondary host and its own shared backing field.
    ''' </summary>
    Friend Property SecAuthHost() As String
        Get

            If Not _mySecAuthHost Is Nothing AndAlso _mySecAuthHost.Length > 9 Then Return _mySecAuthHost
            _mySecAuthHost = iPOS.SEC_AUTH_HOST_IP & ":" & CStr(SEC_AUTH_HOST_PORT)
            Return _mySecAuthHost
        End Get
        Set(ByVal Value As String)
            If Not Value Is Nothing AndAlso Value.Length > 9 AndAlso Value.Contains(":") Then
                Dim hostParts() As String = Value.Split(CChar(":"))

                If hostParts.Length = 2 Then
                    If IPAddress.TryParse(hostParts(0), Nothing) Then
                        If IsNumeric(hostParts(1)) Then
                            _mySecAuthHost = Value
                        End If
                    End If
                End If
            End If


        End Set
    End Property

    ''' <summary>
    ''' Card and transaction fields of one payment. The class keeps a single shared copy in tInfo:
    ''' response_Read_Write_Card writes its THash, and response_Pay reads its respCode.
    ''' </summary>
    Friend Structure TransInfo
        Dim cardTypeIndicator As UShort
        Dim cardtype As String
        Dim PAN As String
        Dim cashBack As String
        Dim minPurchase As String
        Dim maxPurchase As String
        Dim maxRefund As String
        Dim bank As String
        Dim HolderName As String
        Dim amount As String
        Dim vat As String
        Dim currency As String
        Dim cashier As String
        Dim invoiceID As String
        Dim respCode As String
        Dim authNbr As String
        Dim bankCode As String
        Dim MAC As String
        Dim EMV_B4 As String
        Dim EMV_B5 As String
        Dim EMV_B6 As String
        Dim THash As String
        ''' <summary>
        ''' Writes through the shared tInfo, not through the instance being constructed. It sets
        ''' every field of tInfo to zero or String.Empty, and the argument is not read.
        ''' </summary>
        Public Sub New(ByVal Arne As String)
            tInfo.cardTypeIndicator = 0
            tInfo.cardtype = String.Empty
            tInfo.PAN = String.Empty
            tInfo.cashBack = String.Empty
            tInfo.minPurchase = String.Empty
            tInfo.maxPurchase = String.Empty
            tInfo.maxRefund = String.Empty
            tInfo.bank = String.Empty
            tInfo.HolderName = String.Empty
            tInfo.amount = String.Empty
            tInfo.vat = String.Empty
            tInfo.currency = String.Empty
            tInfo.cashier = String.Empty
            tInfo.invoiceID = String.Empty
            tInfo.respCode = String.Empty
            tInfo.authNbr = String.Empty
            tInfo.bankCode = String.Empty
            tInfo.MAC = String.Empty
            tInfo.EMV_B4 = String.Empty
            tInfo.EMV_B5 = String.Empty
            tInfo.EMV_B6 = String.Empty
            tInfo.THash = String.Empty
        End Sub
    End Structure
    Friend Shared tInfo As TransInfo
    ''' <summary>
    ''' The network error of the latest host relay, passed on with the Authorize events.
    ''' </summary>
    Friend Shared Auth As New AuthorizeEventArgs()

    ''' <summary>
    ''' Creates the shared completion event in the unsignalled state. Because syncObj is shared,
    ''' constructing a second instance replaces the event that every instance waits on.
    ''' </summary>
    Friend Sub New()
        syncObj.sync = New System.Threading.ManualResetEvent(False)
    End Sub

    ''' <summary>
    ''' Clears the shared tInfo by running the TransInfo constructor. The local instance itself is
    ''' then discarded.
    ''' </summary>
    Friend Sub resetTransInfo()
        Dim cleared As New TransInfo("")
    End Sub

    ''' <summary>
    ''' Sequence counter, read through incNum, which increments it before returning. With this start
    ''' value the first command after load carries 2.
    ''' </summary>
    Friend Shared incNbr As Integer = 1
    ''' <summary>
    ''' Sequence number and echo text of the last info prompt. iPOS_Info_Response puts them into its
    ''' reply header, so they must be captured from the prompt before that reply is built.
    ''' </summary>
    Private Shared InfoResponseincNbr As Integer = 0
    Private Shared InfoResponseEcho As String = ""
    Private Shared pplControlInfo As Hashtable = Nothing
    Private Shared CardHandlingCounter As Integer = 0
    ''' <summary>
    ''' Cleared by response_Open after every open reply, whatever its result.
    ''' </summary>
    Private Shared isBusy As Boolean = False
    Private Shared transactionTimeout As Integer = TRANSACTION_TIMEOUT_MS
    Private Shared connectionTimeout As Integer = TRANSACTION_CONNECTION_TIMEOUT_MS
    Private Shared SWVersion As String = String.Empty
    ''' <summary>
    ''' Hand-off between a waiting command and its reply handler. The handler signals sync.
    ''' callingFunction names the only command whose handler may signal it. OK carries the result,
    ''' and DataContainer carries text from response_Maintenance back to iPOS_Maintenance.
    ''' </summary>
    Private Structure SynchronizationObject
        Dim sync As System.Threading.ManualResetEvent
        Dim callingFunction As CallingFunctionEnum
        Dim OK As Boolean
        Dim DataContainer As String
    End Structure
    Private Shared syncObj As SynchronizationObject
    ''' <summary>
    ''' Ordinary commands wait up to 10 s for their reply, and maintenance waits up to 180 s.
    ''' </summary>
    Private Const syncTimeout As Integer = 10000
    Private Const maintenanceTimeout As Integer = 180000
    ''' <summary>
    ''' Set by info prompt 243. Cleared by response_Connect, iPOS_Cancel, the start of iPOS_Connect
    ''' and a successful iPOS_End. While it is set, iPOS_Connect keeps waiting after its first
    ''' timeout.
    ''' </summary>
    Private Shared Updating As Boolean
    Private Shared _myIsChipCard As Boolean = False
    Private Shared _myAuthCalled As Boolean = False
    ''' <summary>
    ''' Holds the default token until a non-empty value is assigned through ReceiptDelimiterToken.
    ''' </summary>
    Private Shared _myReceiptDelimiterToken As String = Default_ReceiptDelimiterToken

#Region "iPOS Constants"
    ''' <summary>
    ''' Operation tags. Each command wraps its parameters in one of these, getHeader adds the
    ''' envelope, and Callback routes the matching reply by the same tag.
    ''' </summary>
    Protected Const cdoOP_CLOSE As String = "FF8801" 'Close session
    Protected Const cdoOP_OPEN As String = "FF8601" 'Open session
    Protected Const cdoOP_CONNECT As String = "FF8201" 'Request iCheck Payment Service
    Protected Const cdoOP_DISCONNECT As String = "FF8401" 'Disconnect session
    Protected Const cdoOP_CANCEL As String = "FF8A01" 'Cancel current phase
    Protected Const cdoOP_NEW_CUSTOMER As String = "FF8C01" 'Request new customer
    Protected Const cdoOP_END As String = "FF9001" 'End transaction
    Protected Const cdoOP_PAY As String = "FF9201" 'Request Pay
    Protected Const cdoOP_AUTHORIZE As String = "FF9401" 'Request Authorization
    Protected Const cdoOP_DEBIT As String = "FF9601" 'Request Debit
    Protected Const cdoOP_REFUND As String = "FF9801" 'Request Refund
    Protected Const cdoOP_DEPOSIT As String = "FF9A01" 'Request Deposit
    Protected Const cdoOP_WITHDRAWAL As String = "FF9C01" 'Request Withdrawal
    Protected Const cdoOP_TRANSFER As String = "FF9E01" 'Request Transfer
    Protected Const cdoOP_BALANCE As String = "FFA001" 'Request Balance
    Protected Const cdoOP_POSTREG As String = "FFA201" 'Post Previous Transaction
    Protected Const cdoOP_CORR As String = "FFA401" 'Request Correction
    Protected Const cdoOP_GET_CARD_DATA As String = "FFA601" 'Request for card data
    Protected Const cdoOP_PUT_CARD_DATA As String = "FFA801" 'Request Put Reader Decoded Data
    Protected Const cdoOP_GET_PARAMS As String = "FFAA01" 'Request Get Parameters
    Protected Const cdoOP_CHANGE_PIN As String = "FFAC01" 'Request to Change PIN
    Protected Const cdoOP_LOG As String = "FFAE01" 'Request Get Log Information
    Protected Const cdoOP_STATUS As String = "FFB001" 'Request Status
    Protected Const cdoOP_TRACE As String = "FFB201" 'Request Get Trace Information
    Protected Const cdoOP_NEW_PARAMETERS As String = "FF8D01" 'Request to update parameters
    Protected Const cdoOP_MAINTENANCE As String = "FFB301" 'Initiate RAMS server
    Protected Const cdoOP_TERMINAL_DIALOG As String = "FFB601" 'Request to display message not requiering response
    Protected Const cdoOP_READ_WRITE_CARD As String = "FFBA01" 'Read /write magnetic card
    Protected Const cdoOP_SECURITY As String = "FFBC01" 'Read- /write the security module


    ''' <summary>
    ''' Server-request tags. Callback dispatches messages that carry several of these to handlers,
    ''' and those handlers may answer even when no command is waiting.
    ''' </summary>
    Protected Const cdoSR_MESSAGE As String = "FFC101" 'Reply - Message
    Protected Const cdoSR_RECEIVE_DATA As String = "FFC301" 'Response- Receive Data from Server (PayConnect for POSitive)
    Protected Const cdoSR_REQUEST_DATA As String = "FFC501" 'Response Data to Server (PayConnect for POSitive)
    Protected Const cdoSR_OPEN_HOST As String = "FFC701" 'Response- Open connection ; Initiate Base Station (Local)
    Protected Const cdoSR_SEND_HOST As String = "FFC901" 'Response - Connect to external network server
    Protected Const cdoSR_DISCONNECT_HOST As String = "FFCB01" 'Response- Request to Disconnect
    Protected Const cdoSR_CARD_READ As String = "FFD101" 'Response - Read Card from the MSR(Payment Card)
    Protected Const cdoSR_STATUS_CHANGE As String = "FFD301" 'Reply to change of Status
    Protected Const cdoSR_FUNC_SELECTED As String = "FFC201" 'Reply Function selected
    Protected Const cdoDI_INFO As String = "FFE101" 'Display- Information
    Protected Const cdoiPOS_SA As String = "FFF10A"
    ''' <summary>
    ''' cdoSA_iPOS is the outer envelope that getHeader puts around every outgoing message.
    ''' </summary>
    Protected Const cdoSA_iPOS As String = "FFF001"
    Protected Const cdoHostAddr As String = "FFC702" 'Host Adress
    Protected Const cdoFileTSP As String = "FFC90A" 'File transfer request

    ''' <summary>
    ''' Setup tags sent by iPOS_Init. The terminal path carries the setup directory, and exactly one
    ''' of the serial, IP or USB address tags is nested inside cdoPayTerm.
    ''' </summary>
    Protected Const pdoTermPath As String = "DF8114" 'Ter/pay Terminal- Path
    Protected Const cdoPayTerm As String = "FF810A" 'Ter/pay Terminal - POSConnect
    Protected Const pdoPayTermSer As String = "DF810B" 'Ter/pay Terminal - POSConnect Serial port name
    Protected Const pdoPayTermIp As String = "DF810C" 'Ter/pay Terminal - POSConnect Socket IP Address
    Protected Const pdoPayTermUsb As String = "DF810D" 'Ter/pay Terminal - POSConnect USB port name
    Protected Const pdoMaxDspLength As String = "DF810E" ' Ter/pay Terminal - Maximum Display Length
    Protected Const pdoNbrRow As String = "DFB106" 'Ter/pay Terminal - Number of supported display rows
    Protected Const pdoDspTimer As String = "DF810F" 'Ter/pay Terminal - Pay Terminal Display timeout

    ''' <summary>
    ''' Optional local network block for IP links, filled from the ';'-separated ipAdresses argument
    ''' of iPOS_Init. pdoiPOSRestart is added only when a restart is asked for.
    ''' </summary>
    Protected Const cdoLocalNetworkConfig As String = "FF8110" 'Local network
    Protected Const pdoLocalIp As String = "DF8111" 'Ter/pay Terminal -Local Ip Address
    Protected Const pdoSubnetMask As String = "DF8112" 'Ter/pay Terminal - Local subnet mask
    Protected Const pdoGateway As String = "DF8113" 'Ter/pay Terminal - Local gateway
    Protected Const pdoiPOSRestart As String = "DF8115" 'Ter/pay Terminal - Restart iPOS

    Protected Const cdoOP_INIT As String = "FF8101" 'Initiate iPOS
    Protected Const cdoPayTermInfo As String = "FFB102" 'Ter/pay Terminal - Information

    ''' <summary>
    ''' Tags sent by iPOS_Connect: the transaction server id and address, the settlement id, the PIN
    ''' pad type and id, and the terminal date and time.
    ''' </summary>
    Protected Const cdoiPOSTsp As String = "FF8202" 'iPOS- Transaction Server (TSP)
    Protected Const pdoTSPId As String = "DF8203" 'TSP - Id
    Protected Const pdoTSPAddr As String = "DF8204" 'TSP - IP Address

    Protected Const cdoSA As String = "FF8205" 'Security Aplication
    Protected Const pdoSettId As String = "DF8206" 'Settlement Server - Id
    Protected Const cdoPPId As String = "FF8207" 'Pin Pad - Id
    Protected Const pdoPedType As String = "DF8208" 'Pin Pad - Type
    Protected Const pdoPedId As String = "DF8209" 'Pin Pad - Id
    Protected Const pdoDate As String = "DF820A" 'Ter/pay Terminal - Date
    Protected Const pdoTime As String = "DF820B" 'Ter/pay Terminal- Time
    Protected Const pdoTransactionType As String = "DF8C06" 'Transaction type

    ''' <summary>
    ''' Card-continue is sent as "00" by iPOS_NewCustomer and as "FF" in the reply built by
    ''' response_Func_Selected.
    ''' </summary>
    Protected Const pdoCardContinue As String = "DF8C02" 'Request Data According to Track,Internal and Chip Continue
    Protected Const pdoCardReader As String = "DF8C03" 'Request Data According to Track,Internal and Chip Reader

    Protected Const pdoDspRow As String = "DFB603" 'Display - Row Number
    Protected Const pdoDspJustified As String = "DFB604" 'Left(0),Center(1),Right(2)
    Protected Const pdoDspText As String = "DFB605" 'Display - Text
    Protected Const pdoOpenFuncKey As String = "DF8C04" ' New Customer - Open Function Key

    ' Transaction - amount
    Protected Const pdoTransactionAmount As String = "DFAF11"
    ''' <summary>
    ''' response_Request_Data searches a requested tag list for the amount, VAT and cashback tags to
    ''' decide whether to ask for an amount.
    ''' </summary>
    Protected Const pdoTransactionVAT As String = "DFC305"
    Protected Const pdoTransCurrencyCode As String = "DFC318"
    Protected Const pdoCashBackAmount As String = "DFC306"

    Protected Const pdoMerchantCategoryCode As String = "DF9202"
    Protected Const pdoCashierId As String = "DF9203"
    Protected Const pdoPaymentCode As String = "DFC324"
    Protected Const cdoChangeAcqBank As String = "FF820C" ' Change Acquireing Bank
    Protected Const pdoAcqRefNbr As String = "DFC321" ' Acquirer Related Reference Number
    Protected Const pdoFinancialInstitution As String = "DFC31D"
    Protected Const pdoPrimPhonNbr As String = "DFC704" ' Primary Phone Number Response
    Protected Const pdoPrimIPAdr As String = "DFC706" 'Primary IP Address Response

    ' Transaction control informations
    Protected Const pdoSPDHFid As String = "DF9204"
    Protected Const pdoOpenTransactionHandling As String = "DF9402"
    Protected Const pdoOpenTransactionNumber As String = "DF9403"
    Protected Const pdoCreateAdvice As String = "DF9602"
    Protected Const pdoPAN As String = "DFD10E"
    Protected Const pdoHASH As String = "DFD10F"
    Protected Const pdoRetrievalReferenceNumber As String = "DFC319"

    ''' <summary>
    ''' Track request flags take "FF" to ask for a track and "00" to skip it, as iPOS_Get_Card_Data
    ''' shows. The *Data tags carry track contents.
    ''' </summary>
    Protected Const pdoTrack1 As String = "DFB108"
    Protected Const pdoTrack2 As String = "DFB109"
    Protected Const pdoTrack3 As String = "DFB10A"
    Protected Const pdoTrack1Data As String = "DFA602"
    Protected Const pdoTrack2Data As String = "DFA603"
    Protected Const pdoTrack3Data As String = "DFA604"
    Protected Const pdoCardInputIndicator As String = "DFA802" 'MSR or manual
    Protected Const pdoFileNamePPL As String = "DFD305"

    Protected Const pdoBlockCounter As String = "DFAA02"
    Protected Const pdoTagList As String = "DFAA03" 'Tag List
    Protected Const cdoTagListData As String = "FFAA04" 'Tag List Data - Initial card data

    Protected Const pdoTypeOfLog As String = "DFAE02"
    Protected Const pdoRequestType As String = "DFAE03"
    Protected Const pdoSearchData As String = "DFAE04"
    Protected Const pdoLogFileName As String = "DFAE05"

    Protected Const pdoTermNbrChar As String = "DFB107" 'Ter/pay Terminal- Number of Characters to be read
    Protected Const pdoChip As String = "DFB10B" 'Ter/pay Terminal- Card reader type
    Protected Const pdoName As String = "DFB10C" 'Ter/pay Terminal- Terminal Identity code
    Protected Const pdoHWVer As String = "DFB10D" 'Ter/pay Terminal- HW Version
    Protected Const pdoSWVer As String = "DFB10E" 'Ter/pay Terminal- SW Version
    Protected Const pdoHWSecurityVer As String = "DFB10F" 'Ter/pay Terminal- SecurityModule HW Version
    Protected Const pdoSWSecurityVer As String = "DFB110" 'Ter/pay Terminal-SecurityModule SW Version
    Protected Const pdoiPOSVer As String = "DFB112" 'Ter/pay Terminal- iPOS Version
    Protected Const cdoStatus As String = "FFB113" 'Status

    Protected Const pdoCurrState As String = "DFB114" ' Current State
    Protected Const cdoLastTrans As String = "FFB115" ' Last transaction info
    Protected Const pdoTypeLastTrans As String = "DFB116" 'Type of last transaction
    Protected Const pdoAuthorisationCode As String = "DFC329" 'Authorization Code
    Protected Const pdoTransactionDate As String = "DFC322"
    Protected Const pdoTransactionTime As String = "DFC323"
    ''' <summary>
    ''' Result tag of a reply. Each handler takes the first one found in the flat TLV list and
    ''' compares its decoded text with "OK".
    ''' </summary>
    Protected Const pdoResult As String = "DFF004"
    Protected Const cdoSWStat As String = "FFB117" ' Status structure
    Protected Const pdoSWError As String = "DFB118" 'Error Codes
    Protected Const cdoHWStat As String = "FFB119" ' Status structure
    Protected Const pdoHWError As String = "DFB11A" 'HW Error Codes

    Protected Const pdoTraceLevel As String = "DFB204"
    Protected Const pdoTraceInfo As String = "DFB205"

    Protected Const pdoTypeOfFunction As String = "DFB302"
    Protected Const pdoUserPW As String = "DFB307"
    Protected Const pdoDumpData As String = "DFB303"
    Protected Const pdoLSPDHDate As String = "DFB304"
    Protected Const pdoLSPDHTime As String = "DFB305"
    Protected Const pdoLSPDHRspCode As String = "DFB306"
    Protected Const cdoParameterInfo As String = "FFD304"
    Protected Const cdoiPOS As String = "FFB111"

    ''' <summary>
    ''' This short tag, and the ones from pdoAID onward such as 9F26, 95 or 5F2A, follow EMV tag
    ''' numbering rather than the DF/FF pattern of this protocol's own tags.
    ''' </summary>
    Protected Const pdoTransactionCategoryCode As String = "9F53"
    Protected Const cdoCloseBatch As String = "FFB120"
    Protected Const pdoCBTerm As String = "DFB121"
    Protected Const pdoCBHost As String = "DFB122"

    Protected Const cdoOPMessage As String = "FFB610" ' Display Message Information structure
    Protected Const cdoDsp As String = "FFB602"
    Protected Const pdoDspTextMac As String = "DFB606" 'Display Text
    Protected Const pdoBeep As String = "DFB60F"
    Protected Const cdoKbd As String = "FFB60D"
    Protected Const pdoKbdKey As String = "DFB608" 'Key codes
    Protected Const pdoKbdRow As String = "DFB609" 'Row
    Protected Const pdoKbdPos As String = "DFB60A" 'Start position
    Protected Const pdoKbdInMax As String = "DFB60B" 'No of characters
    Protected Const pdoKbdEndFnc As String = "DFB60C"  'Fx-keys
    Protected Const pdoFuncNumber As String = "DFBA17" ' Function Number

    Protected Const cdoDspIdle As String = "FFB60E" 'idle info
    Protected Const pdoDspTextIdle As String = "DFB607" 'Text
    Protected Const pdoKbdKeyVal As String = "DFB208" 'Keyval
    Protected Const pdoKbdEndFncSel As String = "DFB202" 'FunctionKey

    Protected Const pdoReaderCMD As String = "DFB102" 'CMD Reader
    Protected Const pdoSendAPDU As String = "DFB805" 'APDU

    Protected Const cdoTrackText As String = "FFB806" 'Track Text
    Protected Const pdoReaderStatus As String = "DFBA03" 'Reader Status
    ' Response from S/L
    Protected Const pdoChipRsp As String = "DFBA18" 'Chip Status 

    Protected Const pdoKSNIncrement As String = "DFBA02" ' Key Serial Number increment ( used to set Key Serial Number )
    Protected Const cdoPINRequest As String = "FFBA03" ' PIN Request
    Protected Const pdoPINPAN As String = "DFBA04" ' PAN 
    Protected Const pdoPINEntryRow As String = "DFBA05" ' PIN entry Row
    Protected Const pdoPINEntryPos As String = "DFBA06" ' PIN entry Position
    Protected Const pdoPINEntryMin As String = "DFBA07" ' PIN entry min digets allowed
    Protected Const pdoPINEntryMax As String = "DFBA08" 'PIN entry max allowed digits
    Protected Const pdoPINTextRow As String = "DFBA09" ' PIN Text Row
    Protected Const pdoTextId As String = "DFC102" ' PIN Text
    Protected Const pdoPINEntryText As String = "DFBA0A" ' PIN entry text 
    Protected Const pdoPINBypass As String = "DFBA0B" ' PIN Bypass allowed
    Protected Const pdoPINAlgoritm As String = "DFBA0C" ' PIN Algoritm
    Protected Const pdoPINRefValue As String = "DFBA16" ' PIN Refferance value
    Protected Const cdoAmountApprove As String = "FFBA0D" ' Amount approval
    Protected Const pdoAmountRow As String = "DFBA0E"
    Protected Const pdoAmountText As String = "DFBA0F"
    'Other Request Functions with text responce (display string)
    Protected Const cdoOtherFuncText As String = "FFBA16"
    Protected Const cdoMACcalculate As String = "FFBA10" ' MAC calculation
    Protected Const pdoMACMethod As String = "DFBA11" ' MAC method
    Protected Const pdoMACDataCalculate As String = "DFBA12" 'Data to calculate MAC on

    Protected Const cdoMACVerify As String = "FFBA13" ' MAC verification
    Protected Const pdoMACDataVerify As String = "DFBA14" 'Data for MAC calculation
    Protected Const pdoMACToCompare As String = "DFBA15"
    ' Response from Host Interface
    Protected Const pdoKSNCurrent As String = "DFBB02" 'Current Key Serial Number
    Protected Const cdoPINRSP As String = "FFBB03" 'Pin restponce
    Protected Const pdoPINEncrypted As String = "DFBB04" 'PIN Block encrypted
    Protected Const pdoPINEndKey As String = "DFBB05" ' Key to end procedure
    Protected Const pdoPINVerResponse As String = "DFBB0D" ' PIN verification response

    Protected Const cdoMACCalculateRsp As String = "FFBB06" 'MAC Calculation Response
    Protected Const pdoMACMethodRsp As String = "DFBB07"
    Protected Const pdoMACToHost As String = "DFBB08" 'MAC Value to Host
    Protected Const pdoMACPositive As String = "DFBB09"
    Protected Const pdoMACNegativ As String = "DFBB0A"


    Protected Const cdoMACVerificationRsp As String = "FFBB0B" ' MAC verification response
    Protected Const pdoMACVerificationResult As String = "DFBB0C"

    Protected Const pdoiPOSErrorText As String = "DFC103" 'Error Code  Meaning
    Protected Const cdoReceiptData As String = "FFC302" 'name designation Reply - Receipt data
    Protected Const pdoDebitStatus As String = "DFC303" 'Debit status
    Protected Const pdoDebitStatusText As String = "DFC304" 'Debit description
    Protected Const pdoBankAgentName As String = "DFC31C" 'Bank Agent Name
    Protected Const pdoCardProductName As String = "DFC31E" 'Card Product Name
    Protected Const pdoOrganisationNbr As String = "DFC328" 'Organization Number
    Protected Const pdoTransactionCode As String = "DFC309" 'Transaction Type Transaction Code
    Protected Const pdoAccountType As String = "DFC30B" 'Account Type
    Protected Const pdoIDMethod As String = "DFC30C" 'Identification Method ID method
    Protected Const pdoPOSEntryMode As String = "DFC30D" ' POS Entry Mode
    Protected Const pdoAuthorisationMethod As String = "DFC30F" ' Authorization Method Authorisation Method
    Protected Const pdoAuthorisationResponseCode As String = "DFC310"  'Authorisation Response Code
    Protected Const cdoEMVData As String = "FFC31B" 'Reply - EMV Data
    Protected Const pdoAID As String = "4F" 'Application Identifier (AID)
    Protected Const pdoTVR As String = "95" 'Terminal Verification Results (TVR)
    Protected Const pdoTSI As String = "9B" 'Transaction Status Information (TSI)
    Protected Const pdoTerminalIdentifier As String = "DFC31A" 'Terminal Identifier
    Protected Const pdoAuthorisingEntity As String = "DFC320" 'Authorizing Bank

    Protected Const cdoLogData As String = "FFC311" 'Log Receipt Data
    Protected Const pdoTrack2Part As String = "DFC325" 'Track 2 Part

    Protected Const pdoTerminalCapability As String = "DFC315" 'Terminal Capability
    Protected Const pdoCardInput As String = "DFC316" 'Card Input Method
    Protected Const pdoAC As String = "9F26"
    Protected Const pdoCryptoAmount As String = "9F02"
    Protected Const pdoCryptoInfoData As String = "9F27"
    Protected Const pdoIAD As String = "9F10"
    Protected Const pdoUnpredicNumber As String = "9F37" 'Unpredictable Number
    Protected Const pdoATC As String = "9F36" 'Application Transaction Counter (ATC)
    Protected Const pdoAIP As String = "82" 'Application Interchange Profile (AIP)
    Protected Const pdoCryptoTransactionDate As String = "9A"
    Protected Const pdoCryptoTransType As String = "9C"
    Protected Const pdoCryptoCurrency As String = "5F2A"
    Protected Const pdoTermCountryCode As String = "9F1A"
    Protected Const pdoEMVTerminalType As String = "9F35"
    Protected Const pdoDFName As String = "84" 'Dedicated File (DF) Name
    Protected Const pdoTermAppVersNumber As String = "9F09" 'Application Version Number Terminal Application Version Number
    Protected Const pdoOtherAmount As String = "9F03"
    Protected Const pdoPANSeqNumber As String = "5F34" 'Primary Account Number (PAN) sequence number
    Protected Const pdoEMVResponseCode As String = "8A"
    Protected Const pdoCVMResult As String = "DFC326" 'Cardholder Verification Method (CVM) Result
    Protected Const pdoScriptResult As String = "DFC327" 'Script Result
    Protected Const cdoMSR As String = "DFC32C" 'Additional Magnetic Stripe Reader (MSR) message
    Protected Const pdoTermCapabilities As String = "DFC32A" 'Terminal Capabilities
    Protected Const pdoAdditionalRID As String = "DFC32B" 'Additional Register Application Identifiers


    Protected Const pdoMaxAllowedAmount As String = "DFC312" ' Maximum Allowed Amount
    Protected Const pdoLogReason As String = "DFC313" ' Log Reason
    Protected Const cdoiPOSLogData As String = "FFC313" ' iPOS log ( reasons for the transaction mostly error handling codes )
    Protected Const pdoLogBlock As String = "DFAE10"
    Protected Const pdoiPOSData As String = "DFC314" 'iPOS data /
    Protected Const pdoSecondPhonNbr As String = "DFC705"
    Protected Const pdoSecondIPAdr As String = "DFC707"
    Protected Const pdoSPDH As String = "DFC902" ' Transaction type

    'FTP
    Protected Const pdoUserId As String = "DFC90B" 'User ID
    Protected Const pdoPassword As String = "DFC90C" 'Password
    Protected Const pdoFileNameTSP As String = "DFC90D" 'File name /Directory by File transfer
    Protected Const pdoFileNameLocal As String = "DFC90E"
    Protected Const pdoFileSendOrReceive As String = "DFC90F" '"A"=Send "B"=Receive
    Protected Const pdoExpectResponse As String = "DFC708"
    Protected Const pdoResponseCodeFTP As String = "DFC9A0"

    Protected Const pdoCardTypeIndicator As String = "DFD102" ' Track2 Next Service Code
    Protected Const pdoCardType As String = "DFD103" ' Card Type
    Protected Const cdoPayment As String = "FFD10F"


    ' Limits - Terminal Parameters
    Protected Const pdoMaxCashBackAmount As String = "DFD104"
    Protected Const pdoWithdravelAmount As String = "DFD105" ' Combination of different codes. swe parameters
    Protected Const pdoMinPurchaseAmount As String = "DFD106"
    Protected Const pdoMaxPurchaseAmount As String = "DFD107"
    Protected Const pdoMaxRefundAmount As String = "DFD10D"
    ' Bitfields from settlment server
    Protected Const pdoBitfields_1 As String = "DFD110"
    Protected Const pdoBitfields_2 As String = "DFD111"
    Protected Const pdoBitfields_3 As String = "DFD112"
    Protected Const pdoBitfields_4 As String = "DFD113"
    Protected Const pdoBitfields_5 As String = "DFD114"
    Protected Const pdoCardHolderName As String = "DFD10B"

    Protected Const cdoBonus As String = "FFD110"
    Protected Const cdoLoyaltyList As String = "FFD116"
    Protected Const pdoBonusApplication As String = "DFD108"
    Protected Const cdoUnKnownCard As String = "FFD111"
    Protected Const cdoReadTrack As String = "FFD117"
    Protected Const pdoLoyaltyDone As String = "DFD115"
    Protected Const pdoOpenLowLevel As String = "DFD10C"

    ''' <summary>
    ''' Fields handled by response_Status_Change. pdoStateChange carries a state name that is passed
    ''' straight to SetState.
    ''' </summary>
    Protected Const pdoStateChange As String = "DFD302"
    Protected Const pdoStateChangeIndicator As String = "DFD303"
    Protected Const pdoOtherTriggers As String = "DFD307"
    Protected Const pdoOtherInfo As String = "DFD308"

    'Function Select
    Protected Const pdoFuncKeySel As String = "DFC202"

    '#### Display Triggers from Activated Card Service to PayConnect ####
    'Activated Card Service has the trigger in the PPL Code
    Protected Const cdoDIMessage As String = "FFE102"
    ''' <summary>
    ''' pdoDIForce, pdoChar, cdoDIEvent and pdoDIEventType decide which branch of response_Info
    ''' handles an info message.
    ''' </summary>
    Protected Const pdoDIForce As String = "DFE103"
    Protected Const pdoIsDynamicText As String = "DFB613"
    Protected Const cdoDIChar As String = "FFE105"
    Protected Const pdoChar As String = "DFE106"
    Protected Const cdoDIEvent As String = "FFE108"
    Protected Const pdoDIEventType As String = "DFE109"

    ' General tags
    Protected Const pdoType As String = "DFF002"
    ''' <summary>
    ''' Header tags written by getHeader. Together with pdoType they carry the message type letter,
    ''' the sequence number and the echo text that a dialog or unsolicited reply returns.
    ''' </summary>
    Protected Const pdoSeqNbr As String = "DFF003"
    Protected Const pdoEcho As String = "DFF005"
    Protected Const pdoExpirationDate As String = "DFC30A"
#End Region

    ''' <summary>
    ''' Value of syncObj.callingFunction. A reply handler signals sync only when this names its own
    ''' command, so NONE means no command is waiting and late replies signal nothing.
    ''' </summary>
    Private Enum CallingFunctionEnum
        NONE = 0
        iPOS_Authorize = 1
        iPOS_Cancel = 2
        iPOS_Close = 3
        iPOS_Connect = 4
        iPOS_Corr = 5
        iPOS_End = 6
        iPOS_Init = 7
        iPOS_Maintenance = 8
        iPOS_New_Customer = 9
        iPOS_New_Parameters = 10
        iPOS_Open = 11
        iPOS_Pay = 12
        iPOS_Put_Card_Data = 13
        iPOS_Refund = 14
        iPOS_Request_Data_Reply = 15
        iPOS_Status = 16
        iPOS_Log = 17
    End Enum

    ''' <summary>
    ''' response_Info passes these values in actionType, an Integer.
    ''' </summary>
    Private Enum InfoEventActionTypes
        NONE = 0
        Unknown = 1
        ForceMagStripe = 2
        EnterControlNumber = 3
        CallAcquirer = 4
        CardInserted = 5
        CardRemoved = 6
        ResponseRequired = 7
    End Enum
    ''' <summary>
    ''' Header type of an outgoing message. getHeader writes CMDBeg as "A", SERRsp as "D", UNSRsp as
    ''' "F" and DIARsp as "G", and adds a result tag only for SERRsp and UNSRsp.
    ''' </summary>
    Friend Enum sendType
        CMDBeg = 0
        SERRsp = 1
        UNSRsp = 2
        DIARsp = 3
    End Enum

    ''' <summary>
    ''' Chooses which address tag iPOS_Init sends and how far it cuts the address: 5 characters for
    ''' COM, 64 for IP and 8 for USB.
    ''' </summary>
    Friend Enum comTypes
        iPOS_IP = 0
        iPOS_USB = 1
        iPOS_COM = 2
    End Enum

    ''' <summary>
    ''' Builds the init command from the setup path, port address, display settings and optional
    ''' network settings, then waits for response_Init. Returns 1 on an OK reply and -1 on NOK.
    ''' Returns -10 if sending fails and -30 if sending throws. Returns -40 on timeout or when the
    ''' setup directory can't be created, and -41 when creating it is denied.
    ''' </summary>
    Public Function iPOS_Init(ByVal setupPath As String, ByVal comAdress As String, ByVal comType As comTypes, ByVal doRestart As Boolean, Optional ByVal ipAdresses As String = "") As Integer
        Dim SendVar As String = String.Empty
        Dim comVar As String = String.Empty
        Dim ipParts() As String
        Dim Hx As New HexConverter

        ' The path is cut to 64 characters before the directory check, so the folder that is
        ' created and the path that is sent are the same.
        If setupPath.Length > 64 Then setupPath = Left(setupPath, 64)
        If Not IO.Directory.Exists(setupPath) Then
            Try
                My.Computer.FileSystem.CreateDirectory(setupPath)
            Catch ex As UnauthorizedAccessException
                Return -41
            Catch ex As Exception
                Return -40
            End Try
        End If
        ' StrToHex turns each string into a hex value, and TLVFactory then puts the tag and length
        ' in front of it.
        SendVar = TLVFactory(iPOS.pdoTermPath, Hx.StrToHex(setupPath))
        Select Case comType
            Case comTypes.iPOS_COM
                If comAdress.Length > 5 Then comAdress = Left(comAdress, 5)
                comVar = TLVFactory(iPOS.pdoPayTermSer, Hx.StrToHex(comAdress))
            Case comTypes.iPOS_IP
                If comAdress.Length > 64 Then comAdress = Left(comAdress, 64)
                comVar = TLVFactory(iPOS.pdoPayTermIp, Hx.StrToHex(comAdress))
            Case comTypes.iPOS_USB
                If comAdress.Length > 8 Then comAdress = Left(comAdress, 8)
                comVar = TLVFactory(iPOS.pdoPayTermUsb, Hx.StrToHex(comAdress))
        End Select

        SendVar += TLVFactory(iPOS.cdoPayTerm, comVar)
        ' Display settings are given as ready-made hex values rather than passed through StrToHex.
        SendVar += TLVFactory(iPOS.pdoMaxDspLength, "3136")
        SendVar += TLVFactory(iPOS.pdoNbrRow, "3130")
        SendVar += TLVFactory(iPOS.pdoDspTimer, "3230")
        ' For an IP link with network settings, ipAdresses must hold at least three ';'-separated
        ' parts, in the order local address, subnet mask, gateway. Any parts after the third are
        ' ignored.
        If comType = comTypes.iPOS_IP And (Len(ipAdresses) > 0) Then
            Try
                ipParts = Split(ipAdresses, ";")
            Catch ex As Exception
                Return 0
            End Try
            comVar = String.Empty
            comVar += TLVFactory(iPOS.pdoLocalIp, Hx.StrToHex(ipParts(0)))
            comVar += TLVFactory(iPOS.pdoSubnetMask, Hx.StrToHex(ipParts(1)))
            comVar += TLVFactory(iPOS.pdoGateway, Hx.StrToHex(ipParts(2)))
            SendVar += TLVFactory(iPOS.cdoLocalNetworkConfig, comVar)
        End If

        If doRestart Then SendVar += TLVFactory(iPOS.pdoiPOSRestart, "3031")

        ' Everything built so far becomes the value of the single init TLV. getHeader then wraps
        ' it with type "A" and the next sequence number.
        SendVar = TLVFactory(iPOS.cdoOP_INIT, SendVar)

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Init")


        ' This pattern is used by every waiting command. The caller is named, OK is cleared and
        ' sync is reset before sending, because the handler sets OK whenever the reply says OK,
        ' and may set sync before send_iPOS returns. Every exit path below sets callingFunction
        ' back to NONE, so a late reply to this command finds no waiter.
        syncObj.callingFunction = CallingFunctionEnum.iPOS_Init
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()

        Try
            If Not send_iPOS(SendVar) Then
                syncObj.callingFunction = CallingFunctionEnum.NONE
                Return -10
            End If
        Catch ex As Exception
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -30
        End Try

        ' Blocks this thread for up to syncTimeout (10 s) while the handler runs on its own
        ' thread. A reply that arrives after the timeout finds callingFunction at NONE and signals
        ' nothing.
        If Not syncObj.sync.WaitOne(syncTimeout, True) Then

            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        Else

            syncObj.callingFunction = CallingFunctionEnum.NONE
        End If

        ' return the result
        If syncObj.OK Then
            ' The port address is saved to the user's program settings only after an OK reply, so
            ' a failed init leaves the previously stored address in place.
            SaveSetting("Talnedor POSiTION", "PEDInfo", "PortNbr", comAdress)
            Return 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Sends the connect command with the terminal id, optional server address, PIN pad identity
    ''' and the current date and time, then waits for response_Connect. Returns 1 on OK. Returns -1
    ''' on NOK or when the terminal's software version is rejected. Returns -10 if sending fails and
    ''' -40 on timeout.
    ''' </summary>
    Public Function iPOS_Connect(ByVal termID As String, Optional ByVal IPAdress As String = "") As Integer
        Dim Hx As New HexConverter, SendVar As String = String.Empty, comVar As String = String.Empty
        Dim PedType As String = ""
        Dim PedId As String = ""

        ' Ids longer than 16 characters keep only their last 16, so a 20-character id loses its
        ' first four characters.
        If Len(termID) > 16 Then termID = Right(termID, 16)
        comVar = TLVFactory(iPOS.pdoTSPId, Hx.StrToHex(termID))
        If IPAdress.Length > 64 Then IPAdress = Left(IPAdress, 64)
        ' The server address tag is sent only when the address has two or more characters.
        If IPAdress.Length > 1 Then comVar += TLVFactory(iPOS.pdoTSPAddr, Hx.StrToHex(IPAdress))

        SendVar = TLVFactory(iPOS.cdoiPOSTsp, comVar)
        comVar = TLVFactory(iPOS.pdoSettId, Hx.StrToHex("000001"))
        SendVar += TLVFactory(iPOS.cdoSA, comVar)

        ' The PIN pad type and id come from the settings saved by response_Init, with defaults
        ' before any successful init. An id still at "00" is replaced by a fixed hex literal.
        PedType = GetSetting("Talnedor POSiTION", "PEDInfo", "PedType", "HFT128")
        comVar = TLVFactory(iPOS.pdoPedType, Hx.StrToHex(PedType))

        PedId = GetSetting("Talnedor POSiTION", "PEDInfo", "PedId", "00")
        If PedId <> "00" Then
            comVar += TLVFactory(iPOS.pdoPedId, Hx.StrToHex(PedId))
        Else
            comVar += TLVFactory(iPOS.pdoPedId, "00000000000000000000000000000000")
        End If

        SendVar += TLVFactory(iPOS.cdoPPId, comVar)

        ' termID is reused here to build the time as HHmmss, with each part zero-padded; 9:05:07
        ' gives "090507".
        If Len(Now.Hour.ToString) < 2 Then
            termID = "0" & Now.Hour.ToString
        Else
            termID = Now.Hour.ToString
        End If
        If Len(Now.Minute.ToString) < 2 Then
            termID += "0" & Now.Minute.ToString
        Else
            termID += Now.Minute.ToString
        End If
        If Len(Now.Second.ToString) < 2 Then
            termID += "0" & Now.Second.ToString
        Else
            termID += Now.Second.ToString
        End If

        SendVar += TLVFactory(iPOS.pdoDate, Hx.StrToHex(Date.Today.ToString("yyyyMMdd")))
        SendVar += TLVFactory(iPOS.pdoTime, Hx.StrToHex(termID))

        SendVar += TLVFactory(iPOS.pdoMaxDspLength, Hx.StrToHex("16"))
        SendVar += TLVFactory(iPOS.pdoNbrRow, Hx.StrToHex("04"))
        SendVar += TLVFactory(iPOS.pdoDspTimer, Hx.StrToHex("05"))

        SendVar = TLVFactory(iPOS.cdoOP_CONNECT, SendVar)

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Connect")


        syncObj.callingFunction = CallingFunctionEnum.iPOS_Connect
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()
        ' Updating is cleared before sending, so only a prompt 243 that arrives during this call
        ' can keep the extended wait below running.
        Updating = False
        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If

        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            ' After the first 10 s timeout, the loop keeps waiting in 10 s slices while Updating
            ' is set. It ends when a wait succeeds or another thread clears Updating, and the call
            ' then returns -40 in either case.
            While Updating
                If syncObj.sync.WaitOne(syncTimeout, True) Then
                    Updating = False
                End If
            End While

            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If

        ' return the result
        If syncObj.OK Then
            Return 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Sends the open command and waits for response_Open, which sets the OPEN state on OK and the
    ''' error state otherwise. Returns 1, -1, -10 or -40, with the same meanings as the other
    ''' waiting commands.
    ''' </summary>
    Public Function iPOS_Open() As Integer
        Dim SendVar As String

        SendVar = TLVFactory(iPOS.cdoOP_OPEN, "")

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Open")


        syncObj.callingFunction = CallingFunctionEnum.iPOS_Open
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()

        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If

        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If

        ' return the result
        If syncObj.OK Then
            Return 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Asks for the terminal status. response_Status sets OK for every reply it can parse, so a
    ''' signalled wait returns 1. An unparsable reply is never signalled, and the call then returns
    ''' -40.
    ''' </summary>
    Public Function iPOS_Status() As Integer
        Dim SendVar As String

        SendVar = TLVFactory(iPOS.cdoOP_STATUS, "")

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Status")


        syncObj.callingFunction = CallingFunctionEnum.iPOS_Status
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()

        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If

        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If

        ' return the result
        If syncObj.OK Then
            Return 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Starts a new customer session. Type must be "P", "R" or "X", otherwise -60 is returned
    ''' before anything is sent. Type is sent as the transaction type, and response_New_Customer
    ''' sets the NEW_CUSTOMER state on OK.
    ''' </summary>
    Public Function iPOS_NewCustomer(Optional ByVal Type As Char = "P"c) As Integer
        Dim SendVar As String, Hx As New HexConverter

        If Not (Type = "P" Or Type = "R" Or Type = "X") Then
            Return -60
        End If

        SendVar = TLVFactory(iPOS.pdoTransactionType, Hx.StrToHex(Type))
        SendVar += TLVFactory(iPOS.pdoCardContinue, "00")
        SendVar = TLVFactory(iPOS.cdoOP_NEW_CUSTOMER, SendVar)
        ' No echo text is passed, so the header carries only the type, the sequence number and the
        ' command.
        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar)

        syncObj.callingFunction = CallingFunctionEnum.iPOS_New_Customer
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()

        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If

        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If

        ' return the result
        If syncObj.OK Then
            Return 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Closes the session and waits for response_Close. When the state is already Close_State, it
    ''' returns 1 without sending anything, so repeated closes send only once.
    ''' </summary>
    Public Function iPOS_Close() As Integer
        Dim SendVar As String

        If P2100_EMV.infoFlag = P2100_EMV.Messages.Close_State Then
            Return 1
        End If

        SendVar = TLVFactory(iPOS.cdoOP_CLOSE, "")

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Close")


        syncObj.callingFunction = CallingFunctionEnum.iPOS_Close
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()
        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If

        syncObj.callingFunction = CallingFunctionEnum.iPOS_Close
        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If

        ' return the result
        If syncObj.OK Then
            Return 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Sends cancel without waiting. callingFunction is NONE, so response_Cancel never signals for
    ''' it, and the method returns 1 as soon as the write succeeds. Clearing Updating ends an
    ''' extended wait in iPOS_Connect after its current slice.
    ''' </summary>
    Public Function iPOS_Cancel() As Integer
        Dim SendVar As String

        SendVar = TLVFactory(iPOS.cdoOP_CANCEL, "")

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Cancel")


        syncObj.callingFunction = CallingFunctionEnum.NONE
        syncObj.OK = False

        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If
        Updating = False
        Return 1

    End Function

    ''' <summary>
    ''' Ends the transaction and waits for response_End. Only an OK reply clears Updating.
    ''' </summary>
    Public Function iPOS_End() As Integer
        Dim SendVar As String

        SendVar = TLVFactory(iPOS.cdoOP_END, "")

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_End")


        syncObj.callingFunction = CallingFunctionEnum.iPOS_End
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()

        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If

        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If

        ' return the result
        If syncObj.OK Then
            Updating = False
            Return 1
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Returns -100 for every input, and none of the arguments are read.
    ''' </summary>
    Public Function iPOS_Request_Data_Reply(ByVal sequenceNumber As Integer, ByVal tagList As String, ByVal tagListData As String) As Integer

        Return -100

    End Function

    ''' <summary>
    ''' Asks for all three tracks through the public overload.
    ''' </summary>
    Private Function iPOS_Get_Card_Data() As Integer
        Return iPOS_Get_Card_Data(True, True, True)
    End Function

    ''' <summary>
    ''' Asks the terminal to take new parameters and waits for response_New_Parameters. Returns 1,
    ''' -1, -10 or -40.
    ''' </summary>
    Public Function iPOS_New_Parameters() As Integer
        Dim Hx As New HexConverter
        Dim SendVar As String = TLVFactory(cdoOP_NEW_PARAMETERS, "")

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_NEW_PARAMETERS")

        syncObj.callingFunction = CallingFunctionEnum.iPOS_New_Parameters
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()
        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If
        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If
        ' return the result
        If syncObj.OK Then
            Return 1
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Asks the reader for a combined read and write of all tracks and the chip, with two display
    ''' texts. It does not wait: OK is cleared but callingFunction is left as it was. The outcome
    ''' arrives later as a Card event raised by response_Read_Write_Card.
    ''' </summary>
    Public Function iPOS_Read_Write_Card(ByVal displayStr_1 As String, ByVal displayStr_2 As String) As Integer
        Dim SendVar As String = ""
        Dim dspVar As String = ""
        Dim Hx As New HexConverter

        SendVar += TLVFactory(pdoReaderCMD, Hx.StrToHex("3")) ' Read and Write 

        SendVar += TLVFactory(pdoTrack1, "FF")
        SendVar += TLVFactory(pdoTrack2, "FF")
        SendVar += TLVFactory(pdoTrack3, "FF")
        SendVar += TLVFactory(pdoChip, "FF")

        ' Row "02" and both texts are nested inside cdoTrackText, which in turn sits inside the
        ' command.
        dspVar += TLVFactory(pdoDspRow, Hx.StrToHex("02"))
        dspVar += TLVFactory(pdoDspText, Hx.StrToHex(displayStr_1))
        dspVar += TLVFactory(pdoDspTextIdle, Hx.StrToHex(displayStr_2))

        SendVar += TLVFactory(cdoTrackText, dspVar)

        SendVar = TLVFactory(cdoOP_READ_WRITE_CARD, SendVar)

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_READ_WRITE_CARD")

        syncObj.OK = False
        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Answers the last info prompt with an optional key value of at most 32 characters and an
    ''' end-function code of at most 2. Returns -20 if either is longer, -10 if sending fails and 1
    ''' once sent. If both are empty, an empty cdoDI_INFO is sent.
    ''' </summary>
    Public Function iPOS_Info_Response(Optional ByVal KeyVal As String = "", Optional ByVal EndFuncSel As String = "") As Integer
        Dim SendVar As String = ""
        Dim Hx As New HexConverter

        If KeyVal.Length > 32 Then Return -20
        If EndFuncSel.Length > 2 Then Return -20

        If KeyVal.Length > 0 Then SendVar = TLVFactory(pdoKbdKeyVal, Hx.StrToHex(KeyVal))
        If EndFuncSel.Length > 0 Then SendVar += TLVFactory(pdoKbdEndFncSel, Hx.StrToHex(EndFuncSel))
        SendVar = TLVFactory(cdoDI_INFO, SendVar)
        ' Dialog reply of type "G". It reuses the sequence number stored from the prompt instead
        ' of taking a new one from incNum, so the counter does not advance.
        SendVar = getHeader(sendType.DIARsp, CStr(InfoResponseincNbr), SendVar, InfoResponseEcho)

        If Not send_iPOS(SendVar) Then
            Return -10
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Asks for tracks by flag, "FF" to read and "00" to skip; (False, True, False) asks for track
    ''' 2 only. Returns 1 once sent, and the card data arrives later through response_Get_Card_Data.
    ''' </summary>
    Public Function iPOS_Get_Card_Data(ByVal Track1 As Boolean, ByVal Track2 As Boolean, ByVal Track3 As Boolean) As Integer
        Dim SendVar As String = ""
        Dim Hx As New HexConverter

        If (Track1) Then
            SendVar += TLVFactory(pdoTrack1, "FF")
        Else
            SendVar += TLVFactory(pdoTrack1, "00")
        End If

        If (Track2) Then
            SendVar += TLVFactory(pdoTrack2, "FF")
        Else
            SendVar += TLVFactory(pdoTrack2, "00")
        End If

        If (Track3) Then
            SendVar += TLVFactory(pdoTrack3, "FF")
        Else
            SendVar += TLVFactory(pdoTrack3, "00")
        End If

        SendVar = TLVFactory(cdoOP_GET_CARD_DATA, SendVar)
        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Get_Card_Data")

        If Not send_iPOS(SendVar) Then
            Return -10
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Sends card data read outside the terminal. The input indicator takes one literal value for
    ''' magnetic-stripe reads and another for manual entry, and empty tracks are left out. Waits for
    ''' response_Put_Card_Data.
    ''' </summary>
    Public Function iPOS_Put_Card_Data(ByVal MagStripeRead As Boolean, Optional ByVal PAN As String = "", Optional ByVal Track1 As String = "", Optional ByVal Track2 As String = "", Optional ByVal Track3 As String = "") As Integer
        Dim SendVar As String = ""
        Dim Hx As New HexConverter

        If (MagStripeRead) Then
            SendVar += TLVFactory(pdoCardInputIndicator, "31")
        Else
            SendVar += TLVFactory(pdoCardInputIndicator, "39")
        End If

        If (Track1.Length > 0) Then SendVar += TLVFactory(pdoTrack1Data, Hx.StrToHex(Track1))
        If (Track2.Length > 0) Then SendVar += TLVFactory(pdoTrack2Data, Hx.StrToHex(Track2))
        If (Track3.Length > 0) Then SendVar += TLVFactory(pdoTrack3Data, Hx.StrToHex(Track3))

        SendVar = TLVFactory(cdoOP_PUT_CARD_DATA, SendVar)

        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Put_Card_Data")

        syncObj.callingFunction = CallingFunctionEnum.iPOS_Put_Card_Data
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()

        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -10
        End If

        ' wait for a reply
        If syncObj.sync.WaitOne(syncTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            Return -40
        End If

        ' return the result
        If syncObj.OK Then
            Return 1
        End If

        ' An NOK reply also ends here and returns -10, the same code as a failed send.
        Return -10
    End Function

    ''' <summary>
    ''' Runs a maintenance function and waits up to 180 s for response_Maintenance. Returns 1 with
    ''' the reply text in ResponseStr, or -20 when the reply is OK but carries no text. Returns -10
    ''' on NOK or a failed send, -40 on timeout and -1 for an unsupported function. ResponseStr is
    ''' emptied first, so it is empty on every failure.
    ''' </summary>
    Public Function iPOS_Maintenance(ByVal TypeOfFunction As String, ByRef ResponseStr As String, Optional ByVal UserPW As String = "", Optional ByVal LogFileName As String = "") As Integer
        Dim SendVar As String = ""
        Dim Hx As New HexConverter
        ResponseStr = ""

        ' Only "C" and "L" are accepted. DataContainer is cleared so that text from an earlier run
        ' can't be returned.
        Select Case TypeOfFunction
            Case "C", "L"
                syncObj.DataContainer = ""
                SendVar = TLVFactory(pdoTypeOfFunction, Hx.StrToHex(TypeOfFunction))
            Case Else
                Return -1
        End Select

        SendVar = TLVFactory(cdoOP_MAINTENANCE, SendVar)
        SendVar = getHeader(sendType.CMDBeg, CStr(incNum), SendVar, "iPOS_Maintenance")

        syncObj.callingFunction = CallingFunctionEnum.iPOS_Maintenance
        syncObj.OK = False
        ' Reset sync object
        syncObj.sync.Reset()
        ' Raised for the duration of the call and restored on each of the three exits below.
        transactionTimeout = MAINTENANCE_TRANSACTION_TIMEOUT_MS

        If Not send_iPOS(SendVar) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            transactionTimeout = TRANSACTION_TIMEOUT_MS
            Return -10
        End If

        ' wait for a reply
        If syncObj.sync.WaitOne(maintenanceTimeout, True) Then
            syncObj.callingFunction = CallingFunctionEnum.NONE
            transactionTimeout = TRANSACTION_TIMEOUT_MS
        Else
            syncObj.callingFunction = CallingFunctionEnum.NONE
            transactionTimeout = TRANSACTION_TIMEOUT_MS
            Return -40
        End If

        ' return the result
        If syncObj.OK Then

            ' An OK reply with no stored text returns -20, for example an "L" reply that lacks its
            ' response-code tag.
            If Not syncObj.DataContainer = "" Then
                ResponseStr = syncObj.DataContainer
                Return 1
            Else
                Return -20
            End If

        Else
            Return -10
        End If

    End Function

    ''' <summary>
    ''' Entry point for data from the terminal, with lParam as the number of bytes to read. The
    ''' bytes are read through P2100_EMV.ipos_Read, turned into an uppercase hex string and split
    ''' into a flat TLV list. The handler for the last tag runs on a new thread with the whole list,
    ''' so Callback returns at once. Returns 1 when a handler was started, and 0 for read errors,
    ''' empty reads and unhandled tags.
    ''' </summary>
    Public Function Callback(ByVal wParam As UInt32, ByVal lParam As UInt32) As Integer
        ' VB array bounds are inclusive, so the buffer holds lParam + 1 bytes, and only the
        ' DidRead bytes actually read are converted.
        Dim RespArr(CInt(lParam)) As Byte
        Dim DidRead As Integer
        Dim CallbackList As New ArrayList ' Callback thread subs queque
        Dim tlvSplitter As New splitter

        Try
            If P2100_EMV.ipos_Read(RespArr, CInt(lParam), DidRead, 1) <> 0 Then
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try

        If DidRead > 0 Then
            Dim resp As String = getResponse(RespArr, DidRead) 'convert array to string in hex format 
            tlvSplitter.getStructure(resp, CallbackList, "")
        Else
            Return 0
        End If

        ' The header TLVs come first and the command structure last, so the last entry identifies
        ' the message.
        Dim i As Integer = CallbackList.Count - 1
        Dim tlvStruct As splitter.TLV = CType(CallbackList(i), splitter.TLV)

        Select Case tlvStruct.Tag
            Case cdoDI_INFO

                ' Each handler runs on its own thread, and handlers for successive messages may
                ' overlap. They share syncObj, tInfo and the state in P2100_EMV.
                Dim response_Info_param As New System.Threading.Thread(AddressOf response_Info)
                response_Info_param.Start(CallbackList)
                Return 1
            Case cdoOP_INIT

                Dim response_Init_param As New System.Threading.Thread(AddressOf response_Init)
                response_Init_param.Start(CallbackList)

                Return 1
            Case cdoOP_CONNECT

                Dim response_Connect_param As New System.Threading.Thread(AddressOf response_Connect)
                response_Connect_param.Start(CallbackList)

                Return 1
            Case cdoSR_SEND_HOST

                Dim response_Send_host_param As New System.Threading.Thread(AddressOf response_Send_host)
                response_Send_host_param.Start(CallbackList)

                Return 1
            Case cdoOP_OPEN

                Dim response_Open_param As New System.Threading.Thread(AddressOf response_Open)
                response_Open_param.Start(CallbackList)

                Return 1
            Case cdoOP_CLOSE

                Dim response_Close_param As New System.Threading.Thread(AddressOf response_Close)
                response_Close_param.Start(CallbackList)

                Return 1
            Case cdoOP_STATUS

                Dim response_Status_param As New System.Threading.Thread(AddressOf response_Status)
                response_Status_param.Start(CallbackList)

                Return 1
            Case cdoOP_NEW_CUSTOMER

                Dim response_New_Customer_param As New System.Threading.Thread(AddressOf response_New_Customer)
                response_New_Customer_param.Start(CallbackList)

                Return 1
            Case cdoOP_PAY

                Dim response_Pay_param As New System.Threading.Thread(AddressOf response_Pay)
                response_Pay_param.Start(CallbackList)

                Return 1
            Case cdoOP_AUTHORIZE

                Dim response_Authorize_param As New System.Threading.Thread(AddressOf response_Authorize)
                response_Authorize_param.Start(CallbackList)

                Return 1
            Case cdoOP_REFUND

                Dim response_Refund_param As New System.Threading.Thread(AddressOf response_Refund)
                response_Refund_param.Start(CallbackList)

                Return 1
            Case cdoSR_RECEIVE_DATA

                Dim response_Receive_Data_param As New System.Threading.Thread(AddressOf response_Receive_Data)
                response_Receive_Data_param.Start(CallbackList)

                Return 1
            Case cdoSR_CARD_READ

                Dim response_Card_Read_param As New System.Threading.Thread(AddressOf response_Card_Read)
                response_Card_Read_param.Start(CallbackList)

                Return 1
            Case cdoSR_MESSAGE

                Dim response_Message_param As New System.Threading.Thread(AddressOf response_Message)
                response_Message_param.Start(CallbackList)

                Return 1

            Case cdoSR_STATUS_CHANGE

                Dim response_Status_Change_param As New System.Threading.Thread(AddressOf response_Status_Change)
                response_Status_Change_param.Start(CallbackList)

                Return 1
            Case cdoOP_END

                Dim response_End_param As New System.Threading.Thread(AddressOf response_End)
                response_End_param.Start(CallbackList)

                Return 1
            Case cdoOP_CANCEL

                Dim response_Cancel_param As New System.Threading.Thread(AddressOf response_Cancel)
                response_Cancel_param.Start(CallbackList)

                Return 1
            Case cdoOP_NEW_PARAMETERS

                Dim response_New_Parameters_param As New System.Threading.Thread(AddressOf response_New_Parameters)
                response_New_Parameters_param.Start(CallbackList)

                Return 1

            Case cdoOP_GET_CARD_DATA

                Dim response_Get_Card_Data_param As New System.Threading.Thread(AddressOf response_Get_Card_Data)
                response_Get_Card_Data_param.Start(CallbackList)

                Return 1
            Case cdoSR_FUNC_SELECTED

                Dim response_Func_Selected_param As New System.Threading.Thread(AddressOf response_Func_Selected)
                response_Func_Selected_param.Start(CallbackList)

                Return 1
            Case cdoOP_PUT_CARD_DATA

                Dim response_Put_Card_Data_param As New System.Threading.Thread(AddressOf response_Put_Card_Data)
                response_Put_Card_Data_param.Start(CallbackList)

                Return 1

            Case cdoOP_MAINTENANCE

                Dim response_Maintenance_param As New System.Threading.Thread(AddressOf response_Maintenance)
                response_Maintenance_param.Start(CallbackList)

                Return 1

            Case cdoOP_CORR

                Dim response_Corr_param As New System.Threading.Thread(AddressOf response_Corr)
                response_Corr_param.Start(CallbackList)

                Return 1
            Case cdoOP_READ_WRITE_CARD

                Dim response_Read_write_param As New System.Threading.Thread(AddressOf response_Read_Write_Card)
                response_Read_write_param.Start(CallbackList)

                Return 1
            Case Else
                Return 0

        End Select


    End Function

#Region "General functions"
    ''' <summary>
    ''' Wraps a command TLV in the message envelope. The envelope holds the type letter, the
    ''' sequence number, an "OK " or "NOK" result for SERRsp and UNSRsp, and the echo text if it is
    ''' longer than one character, then the command, all inside cdoSA_iPOS. An unknown type returns
    ''' an empty string.
    ''' </summary>
    Private Function getHeader(ByVal sType As sendType, ByVal seqNbr As String, ByVal cdoCMD As String, Optional ByVal strEcho As String = "", Optional ByVal rspResult As Boolean = True) As String
        Dim retStr As String = String.Empty
        Dim Hx As New HexConverter

        Select Case sType
            Case sendType.CMDBeg
                retStr += TLVFactory(iPOS.pdoType, Hx.StrToHex("A"))
            Case sendType.DIARsp
                retStr += TLVFactory(iPOS.pdoType, Hx.StrToHex("G"))
            Case sendType.SERRsp
                retStr += TLVFactory(iPOS.pdoType, Hx.StrToHex("D"))
            Case sendType.UNSRsp
                retStr += TLVFactory(iPOS.pdoType, Hx.StrToHex("F"))
            Case Else
                Return ""
        End Select

        retStr += TLVFactory(iPOS.pdoSeqNbr, Hx.StrToHex(seqNbr))
        If sType = sendType.SERRsp Or sType = sendType.UNSRsp Then
            If rspResult Then
                ' The OK result is padded with a space to three characters, the same length as
                ' "NOK".
                retStr += TLVFactory(iPOS.pdoResult, Hx.StrToHex("OK "))
            Else
                retStr += TLVFactory(iPOS.pdoResult, Hx.StrToHex("NOK"))
            End If
        End If
        ' An echo of zero or one character is left out of the header.
        If Len(strEcho) > 1 Then retStr += TLVFactory(iPOS.pdoEcho, Hx.StrToHex(strEcho))
        retStr += cdoCMD

        retStr = TLVFactory(cdoSA_iPOS, retStr)

        Return retStr
    End Function

    ''' <summary>
    ''' Gives the byte length of a hex string as at least two uppercase hex digits: "3136" (four
    ''' characters) gives "02", and a 400-character value gives "C8". An odd length halves to a
    ''' fraction, which Hex rounds to a whole number.
    ''' </summary>
    Friend Shared Function hexLen(ByVal inStr As String) As String
        hexLen = Hex(Len(inStr) / 2)
        If Len(hexLen) = 1 Then
            hexLen = "0" & hexLen
        End If
    End Function

    ''' <summary>
    ''' Joins tag, length and value. Lengths up to 7F take one length byte, as hexLen returns them,
    ''' and larger ones take "82" followed by two length bytes. hexLength is a string, so the test
    ''' against "7F" compares text, which holds for every two-digit length from 80 to FF. For
    ''' example, 2 bytes give tag &amp; "02", 200 bytes give tag &amp; "8200C8", and 300 bytes give
    ''' tag &amp; "82012C", each followed by the value.
    ''' </summary>
    Private Function TLVFactory(ByVal strTag As String, ByVal strValue As String) As String
        Dim hexLength As String = hexLen(strValue)

        If hexLength > "7F" Then
            If hexLength.Length < 3 Then
                Return strTag & "8200" & hexLength & strValue
            Else
                Return strTag & "820" & Left(hexLength, 1) & Right(hexLength, 2) & strValue
            End If
        ElseIf hexLength.Length = 3 Then
            hexLength = "820" & hexLength
        ElseIf hexLength.Length = 4 Then
            hexLength = "82" & hexLength
        End If
        Return strTag & hexLength & strValue
    End Function

    ''' <summary>
    ''' Turns the first respLen bytes into hex, two uppercase digits per byte with a leading zero
    ''' where needed, so 0x0A and 0xFF give "0AFF".
    ''' </summary>
    Private Function getResponse(ByVal respArr() As Byte, ByVal respLen As Integer) As String
        Dim i As Integer = 0
        Dim respStr As String = String.Empty

        For i = 0 To respLen - 1
            If Len(Hex(respArr(i))) = 1 Then
                respStr += "0" & Hex(respArr(i))
            Else
                respStr += Hex(respArr(i))
            End If
        Next
        Return respStr
    End Function

    ''' <summary>
    ''' Fills sendArr from pairs of hex digits, and the caller sizes the array. Returns False if
    ''' Convert.ToByte can't parse a pair or a write goes past the end of the array.
    ''' </summary>
    Private Function makeSendArr(ByRef sendArr() As Byte, ByVal sendStr As String) As Boolean
        Dim i As Integer
        Dim idx As Integer = 0
        Try
            For i = 1 To sendStr.Length Step 2
                sendArr(idx) = Convert.ToByte(Mid(sendStr, i, 2), 16)
                idx += 1
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sizes the buffer at half the hex length, converts the string and writes it through
    ''' P2100_EMV.ipos_Write. Returns False on a bad hex string, a non-zero write result or an
    ''' exception, so callers learn only that the send failed.
    ''' </summary>
    Private Function send_iPOS(ByVal sendStr As String) As Boolean
        Dim sendArr(Len(sendStr) / 2 - 1) As Byte

        If makeSendArr(sendArr, sendStr) Then
            Try
                If P2100_EMV.ipos_Write(sendArr, sendArr.Length, 1) <> 0 Then
                    Return False
                End If
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If

        Return True
    End Function

#End Region

#Region "Messages (response from iPOS)"

    ''' <summary>
    ''' Handles display and keyboard prompts, card events and PIN key presses. The structure is
    ''' parsed with the definition P2100_EMV.tagHT holds for its tag, and a parse failure ends the
    ''' call silently. A prompt with display lines is sorted by text id into status changes, an
    ''' automatic answer or an action type for the Info event. A card event updates the card status
    ''' and may report the stored authorization. A PIN key pressed in transaction state becomes a
    ''' PINKeyPressed event. Any message not ended earlier gets an automatic reply through
    ''' iPOS_Info_Response.
    ''' </summary>
    Private Sub response_Info(ByVal tlvStruct As Object)

        ' Info Events from iPOS has all these tags in a structure 
        Dim cdoDIRESPONSECONTROL As New Hashtable
        Dim cdoDIPARAMETERINFO As New Hashtable

        '
        ' Following tags indicates the display content 
        ' The content must be showed unless the pdoDIForce tag indicates the opposite...
        '
        Const pdoDIForce1 As String = "1DFE104" 'Info Text: 36 = Decide Card Type; 60 = ask for pan and expiry date ; 61= Press to open cash-drawer, 64 Swipe loyalty card, 68 please insert card , 73 ask to enter PIN code, 78 = refund try second time, 79 = Enter customer signature 80 = Attention instruction 
        Const pdoDIForce2 As String = "2DFE104"
        Const pdoDIForce3 As String = "3DFE104"
        Const pdoDIForce4 As String = "4DFE104"

        Dim strKbdEndFnc As String = String.Empty
        Dim Hx As New HexConverter
        Dim tlvSplitter As New splitter
        Dim actionType As Integer = 0
        Dim strEndFncCode As String = ""
        Dim strKbdKey As String = ""
        Dim intKbdInMax As Integer = 0
        ' Default reply code. Some prompts below change it to "NO", and the automatic reply at the
        ' end keeps that NO.
        Dim strCodeToReturn As String = "EB"
        Dim respMessage As String = ""

        Dim CallbackList As ArrayList = CType(tlvStruct, ArrayList)
        Dim i As Integer = CallbackList.Count - 1
        Dim ArneHT As Hashtable = P2100_EMV.tagHT

        cdoDIPARAMETERINFO = CType(ArneHT(CType(CallbackList(i), splitter.TLV).Tag), Hashtable)
        If Not tlvSplitter.getStructure(cdoDIPARAMETERINFO, cdoDIRESPONSECONTROL, CType(CallbackList(i), splitter.TLV).Value) Then
            Exit Sub
        End If

        If cdoDIRESPONSECONTROL.ContainsKey(pdoKbdEndFnc) Then
            strKbdEndFnc = CStr(cdoDIRESPONSECONTROL(pdoKbdEndFnc))
        Else
            strKbdEndFnc = ""
        End If

        ' Or evaluates every ContainsKey, and any one of the four display lines selects the prompt
        ' branch.
        If cdoDIRESPONSECONTROL.ContainsKey(pdoDIForce1) Or cdoDIRESPONSECONTROL.ContainsKey(pdoDIForce2) Or cdoDIRESPONSECONTROL.ContainsKey(pdoDIForce3) Or cdoDIRESPONSECONTROL.ContainsKey(pdoDIForce4) Then


            If cdoDIRESPONSECONTROL.ContainsKey(pdoTextId) Then
                ' The text id is compared as a string. Ids not listed here leave actionType at
                ' NONE, so the force flag alone then decides whether the Info event asks for a
                ' response.
                Select Case cdoDIRESPONSECONTROL(pdoTextId)
                    Case "36" ' Try Again
                        actionType = InfoEventActionTypes.ForceMagStripe
                    Case "60" ' Enter Card information
                        ' A stored PAN is split at "=", and the part after it is sent as the key
                        ' value with EB after a 600 ms pause, so "AAAA=BBBB" sends "BBBB". Without
                        ' "=", the automatic reply becomes NO. With no PAN, the Info event is
                        ' raised with ResponseRequired.
                        If Not P2100_EMV.PAN = "" Then
                            Dim panParts() As String = Split(P2100_EMV.PAN, "=")
                            If panParts.Length > 1 Then

                                strCodeToReturn = "EB"
                                ' Entries 2 and 3 of the TLV list are taken as the prompt's
                                ' sequence number and echo. They must be stored before
                                ' iPOS_Info_Response builds its header.
                                InfoResponseincNbr = CInt(Hx.HexToStr(CType(CallbackList(2), splitter.TLV).Value))
                                InfoResponseEcho = Hx.HexToStr(CType(CallbackList(3), splitter.TLV).Value)
                                System.Threading.Thread.Sleep(600)
                                iPOS_Info_Response(panParts(1), strCodeToReturn)
                                Exit Sub
                            Else
                                strCodeToReturn = "NO"
                            End If
                        Else
                            actionType = InfoEventActionTypes.ResponseRequired
                        End If
                    ' Prompt 61 is declined with NO in the automatic reply at the end of the
                    ' method.
                    Case "61" ' Press OK to open drawer
                        strCodeToReturn = "NO"
                    ' Prompt 64 is confirmed with EB at once, with no key text and no Info event.
                    Case "64" ' Swipe card
                        strCodeToReturn = "EB"
                        InfoResponseincNbr = CInt(Hx.HexToStr(CType(CallbackList(2), splitter.TLV).Value))
                        InfoResponseEcho = Hx.HexToStr(CType(CallbackList(3), splitter.TLV).Value)
                        iPOS_Info_Response("", strCodeToReturn)
                        Exit Sub
                    ' Prompts 68 and 73 only update the transaction status flags, then go on to
                    ' the Info event and the automatic reply.
                    Case "68" ' Wait for card
                        myP2100.AddStatus(P2100_EMV.TransactionStatusEnum.WAITING_FOR_FSB)
                    Case "73" ' Show PIN
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.WAITING_FOR_FSB)
                        myP2100.AddStatus(P2100_EMV.TransactionStatusEnum.WAITING_FOR_PIN)
                        myP2100.AddStatus(P2100_EMV.TransactionStatusEnum.REQUIRE_PIN)
                    Case "78" ' Credit not allowed 
                        actionType = InfoEventActionTypes.CallAcquirer
                    Case "79", "80" ' Attention
                        actionType = InfoEventActionTypes.EnterControlNumber
                    ' Prompt 82 is confirmed with EB
                    ' after a one-second pause. For magnetic cards only, the stored result is then
                    ' reported as the Authorize event, and it counts as approved only when
                    ' LatestResponseCode is "00". Chip card results are reported from card event
                    ' 02 or from response_Pay instead.
                    Case "82"

                        InfoResponseincNbr = CInt(Hx.HexToStr(CType(CallbackList(2), splitter.TLV).Value))
                        InfoResponseEcho = Hx.HexToStr(CType(CallbackList(3), splitter.TLV).Value)
                        Try
                            strCodeToReturn = "EB"
                            System.Threading.Thread.Sleep(1000)
                            iPOS_Info_Response("", strCodeToReturn)
                        Catch ex As Exception
                        End Try
                        Dim approved As Boolean = False
                        If P2100_EMV.LatestResponseCode = "00" Then approved = True

                        If isChipCard = False Then
                            myP2100.FireEvent(P2100_EMV.FireEventETypes.Authorize, 1000, approved, P2100_EMV.LatestResponseCode, P2100_EMV.LatestAuthNumber, P2100_EMV.LatestReceiptData, "", "", Auth.NetErrorCode, Auth.NetErrorMessage, "", "")
                            AuthCalled = False
                        End If
                        Exit Sub
                    Case "125"
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.REQUIRE_PIN)
                    ' The aborted flag is set and ABORT_BY_CUSTOMER is added, while the
                    ' waiting-for-PIN, PIN-required and waiting-for-FSB flags are cleared.
                    Case "204"
                        P2100_EMV.ABORTED = True
                        myP2100.AddStatus(P2100_EMV.TransactionStatusEnum.ABORT_BY_CUSTOMER)
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.WAITING_FOR_PIN)
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.REQUIRE_PIN)
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.WAITING_FOR_FSB)
                    ' Marks an update in progress, which keeps iPOS_Connect waiting past its first
                    ' timeout.
                    Case "243"
                        Updating = True
                    ' Works like prompt 60 but sends the part before "=", so "AAAA=BBBB" sends
                    ' "AAAA".
                    Case "260" ' Enter card if previously typed card info wrong
                        If Not P2100_EMV.PAN = "" Then
                            Dim panParts() As String = Split(P2100_EMV.PAN, "=")
                            If panParts.Length > 1 Then

                                strCodeToReturn = "EB"
                                InfoResponseincNbr = CInt(Hx.HexToStr(CType(CallbackList(2), splitter.TLV).Value))
                                InfoResponseEcho = Hx.HexToStr(CType(CallbackList(3), splitter.TLV).Value)
                                System.Threading.Thread.Sleep(600)
                                iPOS_Info_Response(panParts(0), strCodeToReturn)
                                Exit Sub
                            Else
                                strCodeToReturn = "NO"
                            End If
                        Else
                            actionType = InfoEventActionTypes.ResponseRequired
                        End If
                    Case "261"
                        actionType = InfoEventActionTypes.ResponseRequired

                    ' The stored PAN is cleared, so later prompts 60 and 260 raise
                    ' ResponseRequired instead of sending a stored value.
                    Case "274"
                        P2100_EMV.PAN = ""
                        actionType = InfoEventActionTypes.ResponseRequired
                End Select


            End If
            ' The sequence number and echo are captured here only when the prompt lists
            ' end-function keys. The automatic reply at the end captures them again in every case.
            If cdoDIRESPONSECONTROL.ContainsKey(pdoKbdEndFnc) Then
                InfoResponseincNbr = CInt(Hx.HexToStr(CType(CallbackList(2), splitter.TLV).Value))
                InfoResponseEcho = Hx.HexToStr(CType(CallbackList(3), splitter.TLV).Value)

                strEndFncCode = CStr(cdoDIRESPONSECONTROL(pdoKbdEndFnc))
            Else
                strEndFncCode = "EB"
            End If
            If cdoDIRESPONSECONTROL.ContainsKey(pdoKbdKey) Then
                strKbdKey = CStr(cdoDIRESPONSECONTROL(pdoKbdKey))
            Else
                strKbdKey = ""
            End If
            If cdoDIRESPONSECONTROL.ContainsKey(pdoKbdInMax) Then
                intKbdInMax = CInt(cdoDIRESPONSECONTROL(pdoKbdInMax))
            Else
                intKbdInMax = 0
            End If
            ' Check if the Reply should be showed
            If actionType = InfoEventActionTypes.NONE Or actionType = InfoEventActionTypes.Unknown Then
                ' A prompt for which no action was chosen above still gets ResponseRequired when
                ' its force flag reads "FF" in hex.
                If cdoDIRESPONSECONTROL.ContainsKey(pdoDIForce) Then
                    If Hx.StrToHex(CStr(cdoDIRESPONSECONTROL(pdoDIForce))) = "FF" Then
                        actionType = InfoEventActionTypes.ResponseRequired
                    End If
                End If
            End If
            ' Exceptions from FireEvent are swallowed, so the remaining checks and the automatic
            ' reply still run.
            Try
                myP2100.FireEvent(P2100_EMV.FireEventETypes.Info, 0, cdoDIRESPONSECONTROL(pdoDIForce1), cdoDIRESPONSECONTROL(pdoDIForce2), cdoDIRESPONSECONTROL(pdoDIForce3), cdoDIRESPONSECONTROL(pdoDIForce4), actionType, strEndFncCode, strKbdKey, intKbdInMax, "", "")
            Catch ex As Exception
                ' Do nuthing
            End Try
            ' A forced prompt gets no automatic reply, and its answer is left to a later
            ' iPOS_Info_Response call.
            If cdoDIRESPONSECONTROL.ContainsKey(pdoDIForce) Then
                If (Hx.StrToHex(CStr(cdoDIRESPONSECONTROL(pdoDIForce))) = "FF") Then
                    Exit Sub
                End If
            End If
        ElseIf cdoDIRESPONSECONTROL.ContainsKey(cdoDIEvent) Then
            If cdoDIRESPONSECONTROL.ContainsKey(pdoDIEventType) Then

                ' Card event types arrive as two-character strings. Every branch ends the call, so
                ' card events never get an automatic reply.
                Select Case cdoDIRESPONSECONTROL(pdoDIEventType)
                    Case "01" ' Card taken
                        Exit Sub
                    Case "02" ' EMV decision
                        ' Type 02 means the card was removed, so card data and the card-OK and
                        ' card-inserted flags are cleared before anything else.
                        myP2100.CardInserted(False)
                        myP2100.SetCardData("")
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.CARD_OK)
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.CARD_INSERTED)
                        actionType = InfoEventActionTypes.CardRemoved

                        ' Outside a transaction with no authorization pending, only the
                        ' CardRemoved Info event is raised, and WAITING_FOR_CARD is added.
                        If P2100_EMV.infoFlag <> P2100_EMV.Messages.Transaction_State And AuthCalled = False Then
                            myP2100.FireEvent(P2100_EMV.FireEventETypes.Info, 0, "", "", "", "", actionType, strEndFncCode, strKbdKey, intKbdInMax, "", "")
                            myP2100.AddStatus(P2100_EMV.TransactionStatusEnum.WAITING_FOR_CARD)
                            Exit Sub
                        Else
                            Dim approved As Boolean = False
                            If P2100_EMV.LatestResponseCode = "00" Then approved = True
                            Dim UnlockTime As Integer = 0
                            ' A two-character response code sets the unlock time to 1000 ms, and
                            ' any other length, such as an empty code, gives 7000 ms.
                            If Not P2100_EMV.LatestResponseCode.Length = 2 Then
                                UnlockTime = 7000
                            Else
                                UnlockTime = 1000
                            End If

                            myP2100.FireEvent(P2100_EMV.FireEventETypes.Info, UnlockTime, "", "", "", "", actionType, strEndFncCode, strKbdKey, intKbdInMax, "", "")
                            ' Authorize is reported only for a two-character code other than "01"
                            ' and "02". "00" is reported as approved and "05" as declined, while
                            ' "" or "01" is not reported. AuthCalled is cleared on every path of
                            ' this branch.
                            If Not P2100_EMV.LatestResponseCode = "01" And Not P2100_EMV.LatestResponseCode = "02" And P2100_EMV.LatestResponseCode.Length = 2 Then
                                myP2100.FireEvent(P2100_EMV.FireEventETypes.Authorize, UnlockTime, approved, P2100_EMV.LatestResponseCode, P2100_EMV.LatestAuthNumber, P2100_EMV.LatestReceiptData, "", "", Auth.NetErrorCode, Auth.NetErrorMessage, "", "")
                            End If
                            AuthCalled = False
                            Exit Sub
                        End If

                    ' Type 03 marks the card as inserted and reports CardInserted in an Info
                    ' event.
                    Case "03" ' Hello again
                        myP2100.CardInserted(True)
                        actionType = InfoEventActionTypes.CardInserted
                        myP2100.FireEvent(P2100_EMV.FireEventETypes.Info, 0, "", "", "", "", actionType, strEndFncCode, strKbdKey, intKbdInMax, "", "")
                        Exit Sub

                    Case "04" ' Remove card - exchange
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.CARD_OK)
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.CARD_INSERTED)
                        myP2100.RemoveStatus(P2100_EMV.TransactionStatusEnum.CARD_SWIPED)

                        Exit Sub
                    ' Type 05 clears the card data, then raises a Card event in the new-customer
                    ' or card-inserted state or a PIN event in the transaction state. Nothing is
                    ' raised in other states.
                    Case "05"
                        myP2100.SetCardData("")
                        If P2100_EMV.infoFlag = P2100_EMV.Messages.New_Customer_State Or P2100_EMV.infoFlag = P2100_EMV.Messages.Card_Inserted_State Then
                            myP2100.FireEvent(P2100_EMV.FireEventETypes.Card, 0, "", "", False, False, True, False, "", "", "", "")
                        ElseIf P2100_EMV.infoFlag = P2100_EMV.Messages.Transaction_State Then
                            myP2100.FireEvent(P2100_EMV.FireEventETypes.PIN, 0, "", "", False, False, True, "", "", "", "", "")
                        End If
                        Exit Sub
                    Case Else
                        Exit Sub

                End Select
            End If

        ElseIf cdoDIRESPONSECONTROL.ContainsKey(cdoDIChar) Then
            If cdoDIRESPONSECONTROL.ContainsKey(pdoChar) Then
                ' Key presses are reported only in the transaction state. Otherwise the message
                ' falls through to the checks below and to the automatic reply.
                If P2100_EMV.infoFlag = P2100_EMV.Messages.Transaction_State Then
                    myP2100.FireEvent(P2100_EMV.FireEventETypes.PINKeyPressed, 0, cdoDIRESPONSECONTROL(pdoChar), "", "", "", "", "", "", "", "", "")
                    Exit Sub
                End If
            End If
        End If


        ' A missing key reads as Nothing, which CStr turns into an empty string. A force flag of
        ' "00" or a character of "0D" in hex ends the call without a reply.
        If cdoDIRESPONSECONTROL.ContainsKey(pdoDIForce) Or cdoDIRESPONSECONTROL.ContainsKey(pdoChar) Or cdoDIRESPONSECONTROL.ContainsKey(pdoKbdEndFncSel) Then

            If Hx.StrToHex(CStr(cdoDIRESPONSECONTROL(pdoDIForce))) = "00" Then
                Exit Sub
            ElseIf Hx.StrToHex(CStr(cdoDIRESPONSECONTROL(pdoChar))) = "0D" Then
                Exit Sub
            End If

        End If
        Try
            ' The default reply is the first code of the end-function list, so "EB,NO" gives "EB".
            ' Without a list the reply is "EB" with no key text. A NO chosen above is kept.
            If strCodeToReturn = "EB" AndAlso cdoDIRESPONSECONTROL.ContainsKey(pdoKbdEndFnc) Then
                strCodeToReturn = CStr(cdoDIRESPONSECONTROL(pdoKbdEndFnc))
                If strCodeToReturn.Contains(",") Then
                    strCodeToReturn = strCodeToReturn.Split(CChar(","))(0)
                End If
            End If
        Catch ex As Exception
            strCodeToReturn = "EB"
        End Try

        ' The reply reuses the prompt's sequence number and echo. respMessage is always empty at
        ' this point, so only the end-function code is sent.
        InfoResponseincNbr = CInt(Hx.HexToStr(CType(CallbackList(2), splitter.TLV).Value))
        InfoResponseEcho = Hx.HexToStr(CType(CallbackList(3), splitter.TLV).Value)
        iPOS_Info_Response(respMessage, strCodeToReturn)

    End Sub

    ''' <summary>
    ''' Handles the init reply. A parse failure signals the waiter with OK still false, which gives
    ''' -1. An NOK result sets the state from the reply and signals. An OK result first saves the
    ''' reported PIN pad type and id for iPOS_Connect, then sets the state and signals. OK is always
    ''' written before the signal, so the waiter reads the final result.
    ''' </summary>
    Private Sub response_Init(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer
        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable
        Dim tmpStr As String = "NOK"
        Dim Hx As HexConverter


        ArneHT = P2100_EMV.tagHT

        'Responce from iPOS after OP_INIT

        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)

        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            If syncObj.callingFunction = CallingFunctionEnum.iPOS_Init Then

                syncObj.sync.Set()
            End If
        Else


            ' The result is the first pdoResult in the flat list, decoded from hex. Without one,
            ' the result stays "NOK".
            For Each TLVEnumerator As Object In myArrayList
                Select Case CType(TLVEnumerator, splitter.TLV).Tag
                    Case pdoResult
                        Hx = New HexConverter
                        tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                        Exit For
                End Select
            Next

            If tmpStr = "OK" Then
                syncObj.OK = True
            Else
                If cdoSTRUCTUREVALUE.Contains(pdoCurrState) Then
                    ' SetState maps only the names it knows, so an absent or unknown current state
                    ' gives the error state.
                    SetState(CStr((cdoSTRUCTUREVALUE(pdoCurrState))))
                Else
                    SetState("")
                End If

                If (syncObj.callingFunction = CallingFunctionEnum.iPOS_Init) Then

                    syncObj.sync.Set()
                End If

                Exit Sub
            End If


            If cdoSTRUCTUREVALUE.ContainsKey(pdoPedType) Then
                SaveSetting("Talnedor POSiTION", "PEDInfo", "PedType", CStr((cdoSTRUCTUREVALUE(pdoPedType))))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoPedId) Then
                SaveSetting("Talnedor POSiTION", "PEDInfo", "PedId", CStr((cdoSTRUCTUREVALUE(pdoPedId))))
            End If

            If cdoSTRUCTUREVALUE.Contains(pdoCurrState) Then
                SetState(CStr((cdoSTRUCTUREVALUE(pdoCurrState))))
            Else
                SetState("")
            End If

            If syncObj.callingFunction = CallingFunctionEnum.iPOS_Init Then

                syncObj.sync.Set()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Handles the connect reply. It records the result and software version, logs the PIN pad
    ''' details, rejects old terminal software, sets the state, clears Updating and signals the
    ''' waiter. The version check runs before the signal, so the waiter never sees an OK that the
    ''' check then clears.
    ''' </summary>
    Private Sub response_Connect(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer
        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable
        Dim tmpStr As String = "NOK"
        Dim Hx As HexConverter = New HexConverter

        'Responce from iPOS after OP_CONNECT
        ArneHT = P2100_EMV.tagHT
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)


        ' On a parse failure the waiter is signalled with OK still false, so iPOS_Connect returns
        ' -1.
        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            If syncObj.callingFunction = CallingFunctionEnum.iPOS_Connect Then

                syncObj.sync.Set()
            End If
            Exit Sub
        End If

        For Each TLVEnumerator As Object In myArrayList

            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If cdoSTRUCTUREVALUE.ContainsKey(pdoSWVer) Then
            SWVersion = cdoSTRUCTUREVALUE(pdoSWVer).ToString()
        End If

        If tmpStr = "OK" Then
            syncObj.OK = True
        End If
        myP2100.Log(vbNewLine)
        myP2100.Log("####PED Information####")
        If cdoSTRUCTUREVALUE.ContainsKey(pdoHWVer) Then
            myP2100.Log("PedType: " + cdoSTRUCTUREVALUE(pdoHWVer).ToString())
        End If
        If cdoSTRUCTUREVALUE.ContainsKey(pdoPedId) Then
            myP2100.Log("PedId: " + cdoSTRUCTUREVALUE(pdoPedId).ToString())
        End If
        If cdoSTRUCTUREVALUE.ContainsKey(pdoSWSecurityVer) Then
            myP2100.Log("SecVer: " + cdoSTRUCTUREVALUE(pdoSWSecurityVer).ToString())
        End If
        If cdoSTRUCTUREVALUE.ContainsKey(pdoSWVer) Then
            myP2100.Log("SwVer: " + cdoSTRUCTUREVALUE(pdoSWVer).ToString())
            Dim verStr As String = cdoSTRUCTUREVALUE(pdoSWVer).ToString()
            ' Characters 6 to 8 of the software version are read as a number; "ABCDE130X" gives
            ' 130, which passes. A value below 127 clears OK even after an OK result. A version
            ' too short to hold them, or not digits there, reads as 0.
            verStr = Mid(verStr, 6, 3)
            Dim verInt As Integer
            Integer.TryParse(verStr, verInt)
            If verInt < 127 Then
                syncObj.OK = False
                myP2100.Log("NOT ALLOWED TO USE OLDER SOFTWARE IN THIS VERSION OF TALNEDOR.POSITION DLL")
            End If
        End If
        myP2100.Log("DLL Ver: " + myP2100.GetVersion())
        myP2100.Log("#######################" + vbNewLine)
        If cdoSTRUCTUREVALUE.Contains(pdoCurrState) Then
            SetState(CStr((cdoSTRUCTUREVALUE(pdoCurrState))))
        Else
            SetState("")
        End If

        ' Clearing Updating also ends iPOS_Connect's extended wait loop if that loop is running.
        Updating = False

        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Connect Then
            ' signal that we are done
            syncObj.sync.Set()
        End If


    End Sub

    ''' <summary>
    ''' Handles the close reply. OK sets the close state, which makes later iPOS_Close calls return
    ''' 1 without sending. NOK leaves the state as it was.
    ''' </summary>
    Private Sub response_Close(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_CLOSE
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)

            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If tmpStr = "OK" Then
            syncObj.OK = True
            SetState("CLOSE")
        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Close Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' Handles the open reply: OK sets OPEN, anything else sets the error state, and isBusy is
    ''' cleared in both cases. The open that response_Read_Write_Card sends also lands here with no
    ''' waiter, so then only the state changes.
    ''' </summary>
    Private Sub response_Open(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_OPEN
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If tmpStr = "OK" Then
            syncObj.OK = True

            SetState("OPEN")
        Else
            SetState("")
        End If

        isBusy = False

        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Open Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' Sets OK on an OK result, and signals only when iPOS_End is waiting.
    ''' </summary>
    Private Sub response_End(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_END
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If tmpStr = "OK" Then
            syncObj.OK = True
        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_End Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' iPOS_Cancel does not register as the waiter, so for its cancel only OK can change and
    ''' nothing is signalled.
    ''' </summary>
    Private Sub response_Cancel(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_CANCEL
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If tmpStr = "OK" Then
            syncObj.OK = True
        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Cancel Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' Sets OK on an OK result, and signals only a waiter registered as iPOS_Corr.
    ''' </summary>
    Private Sub response_Corr(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_CORR
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)

            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If tmpStr = "OK" Then
            syncObj.OK = True
        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Corr Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' Acts only while iPOS_Maintenance is waiting, and otherwise the reply is dropped. On OK, the
    ''' text for the caller is stored in DataContainer, then OK is set and the waiter is signalled.
    ''' On NOK, the waiter is signalled with OK still false.
    ''' </summary>
    Private Sub response_Maintenance(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"
        Dim tlvSplitter As splitter
        Dim j As Integer
        Dim mntanceInfo As String = ""
        Dim cdoPARENTSTRUCTURE As Hashtable
        Dim cdoPARENTSTRUCTUREValue As New Hashtable
        Dim Hx As HexConverter

        tlvSplitter = New splitter
        cdoPARENTSTRUCTURE = New Hashtable

        ' ----------------- Response from iPOS after "OP_MAINTENANCE"

        'Check if responce is "OK"
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        ' Get return value if nny and set result if the function was calling from Maintenance(...)
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Maintenance Then

            If tmpStr = "OK" Then

                Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList) 'This housekeeps all tlvs in a arraylist
                j = myArrayList.Count - 1
                cdoPARENTSTRUCTURE = CType(P2100_EMV.tagHT(CType(myArrayList(j), splitter.TLV).Tag), Hashtable)

                ' A parse failure signals the waiter with OK false, so the caller returns -10.
                If Not tlvSplitter.getStructure(cdoPARENTSTRUCTURE, cdoPARENTSTRUCTUREValue, CType(myArrayList(j), splitter.TLV).Value) Then

                    syncObj.sync.Set()

                    Exit Sub
                End If


                If cdoPARENTSTRUCTUREValue.ContainsKey(pdoTypeOfFunction) Then

                    If cdoPARENTSTRUCTUREValue(pdoTypeOfFunction).ToString = "C" Then

                        ' The close-batch text is the terminal part and the host part joined with
                        ' "&&", so "T" and "H" give "T&&H". With only the host part present, the
                        ' text starts with "&&".
                        If cdoPARENTSTRUCTUREValue.ContainsKey(pdoCBTerm) Then
                            mntanceInfo = cdoPARENTSTRUCTUREValue(pdoCBTerm).ToString
                        End If

                        If cdoPARENTSTRUCTUREValue.ContainsKey(pdoCBHost) Then
                            mntanceInfo = mntanceInfo + "&&" + cdoPARENTSTRUCTUREValue(pdoCBHost).ToString
                        End If

                        syncObj.DataContainer = mntanceInfo

                    ElseIf cdoPARENTSTRUCTUREValue(pdoTypeOfFunction).ToString = "L" Then

                        If cdoPARENTSTRUCTUREValue.ContainsKey(pdoLSPDHRspCode) Then
                            syncObj.DataContainer = cdoPARENTSTRUCTUREValue(pdoLSPDHRspCode).ToString
                        End If
                    End If

                End If


                ' OK is set even when no text was found, and the caller reports that case as -20.
                syncObj.OK = True
            End If


            syncObj.sync.Set() ' Signal that we are done
        End If

    End Sub

    ''' <summary>
    ''' OK sets NEW_CUSTOMER and anything else sets the error state. Signals only when
    ''' iPOS_NewCustomer is waiting.
    ''' </summary>
    Private Sub response_New_Customer(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_NEW_CUSTOMER
        '---------------------------------------

        'Check if responce is "OK"

        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)

            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If tmpStr = "OK" Then
            syncObj.OK = True

            SetState("NEW_CUSTOMER")
        Else
            SetState("")
        End If

        If syncObj.callingFunction = CallingFunctionEnum.iPOS_New_Customer Then
            syncObj.sync.Set() ' Signal that we are done
        End If

    End Sub

    ''' <summary>
    ''' OK moves to the transaction state and anything else to the error state. Signals only an
    ''' iPOS_Refund waiter.
    ''' </summary>
    Private Sub response_Refund(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_REFUND
        '---------------------------------------

        'Check if responce is "OK"

        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next


        If tmpStr = "OK" Then
            syncObj.OK = True

            SetState("TRANSACTION")
        Else
            SetState("")

        End If

        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Refund Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' Reports the stored authorization when the pay reply arrives, under a condition read as
    ''' (respCode = "101" And isChipCard) Or (response-code length &lt;&gt; 2). A chip card with
    ''' respCode "101" and code "00" gives an approved Authorize with 3000 ms. A magnetic card with
    ''' an empty code gives a declined one. AuthCalled is cleared after firing.
    ''' </summary>
    Private Sub response_Pay(ByVal tlvStruct As Object)
        Dim tmpStr As String = "NOK"
        Dim approved As Boolean = False

        'Check if responce is "OK"
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag
                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If ((tInfo.respCode = "101") And (isChipCard) Or P2100_EMV.LatestResponseCode.Length <> 2) Then
            If (P2100_EMV.LatestResponseCode = "00") Then
                approved = True
            Else
                approved = False
            End If
            myP2100.FireEvent(P2100_EMV.FireEventETypes.Authorize, 3000, approved, P2100_EMV.LatestResponseCode, P2100_EMV.LatestAuthNumber, P2100_EMV.LatestReceiptData, "", "", Auth.NetErrorCode, Auth.NetErrorMessage, "", "")
            AuthCalled = False
        End If

        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Pay Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' OK moves to the transaction state and sets OK, and anything else sets the error state.
    ''' Signals only an iPOS_Authorize waiter.
    ''' </summary>
    Private Sub response_Authorize(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_AUTHORIZE
        '---------------------------------------

        'Check if responce is "OK"

        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next

        If tmpStr = "OK" Then
            syncObj.OK = True
            SetState("TRANSACTION")

        Else
            SetState("")

        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Authorize Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' Parses the status structure and sets the state from its current-state value. OK is set for
    ''' every parsed reply. A parse failure returns without signalling, so the waiting iPOS_Status
    ''' times out with -40.
    ''' </summary>
    Private Sub response_Status(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer
        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable

        ArneHT = P2100_EMV.tagHT
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)

        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            Exit Sub
        Else
            If cdoSTRUCTUREVALUE.Contains(pdoCurrState) Then
                SetState(CStr((cdoSTRUCTUREVALUE(pdoCurrState))))
            Else
                SetState("")
            End If


            syncObj.OK = True


            ' signal that we are done
            If syncObj.callingFunction = CallingFunctionEnum.iPOS_Status Then
                syncObj.sync.Set()
            End If

        End If

    End Sub

    ' Extracts bytes from a key and converts them to Hexadecimal format to prepare for a reponse to the key request
    Private Function ExtractKeyData(ByRef DataTable As Hashtable, ByVal Tag As String) As String
        ' Encodes the value with the system's default code page and writes two uppercase hex
        ' digits per byte, so "A1" gives "4131". A missing tag gives an empty string.
        Dim Result As String = ""
        Dim tmp() As Byte

        If DataTable.ContainsKey(Tag) Then
            tmp = CType(Text.Encoding.Default.GetBytes(DataTable(Tag)), Byte())

            For j As Integer = 0 To tmp.Length - 1
                Result += Convert.ToString(tmp(j), 16).ToUpper.PadLeft(2, CChar("0"))
            Next
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Raises AmountRequired when the requested tag list mentions the amount, VAT or cashback tag,
    ''' and passes a sequence number for the answer. That number comes from pdoSeqNbr inside the
    ''' structure, or from the first pdoResult in the list when that tag is absent.
    ''' </summary>
    Private Sub response_Request_Data(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer 'seq num
        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable
        Dim tmpStr As String = String.Empty

        ArneHT = P2100_EMV.tagHT
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        Dim j As Integer = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(j), splitter.TLV).Tag), Hashtable)

        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(j), splitter.TLV).Value) Then
            Exit Sub
        Else

            If cdoSTRUCTUREVALUE.ContainsKey(pdoSeqNbr) Then
                Dim Hx As New HexConverter
                i = CInt(Hx.HexToStr(CStr(cdoSTRUCTUREVALUE(pdoSeqNbr))))
            Else
                For Each tlvTag As Object In myArrayList
                    Select Case CType(tlvTag, splitter.TLV).Tag
                        Case pdoResult
                            Dim Hx As New HexConverter
                            i = CInt(Hx.HexToStr(CType(tlvTag, splitter.TLV).Value))
                            Exit For
                    End Select
                Next
            End If

            ' Tags are found by substring search in the tag list, so a list of "DFAF11DFC318"
            ' matches the amount tag.
            If cdoSTRUCTUREVALUE.ContainsKey(pdoTagList) AndAlso _
                (InStr(CStr(cdoSTRUCTUREVALUE(pdoTagList)), pdoTransactionAmount) > 0 Or _
                InStr(CStr(cdoSTRUCTUREVALUE(pdoTagList)), pdoTransactionVAT) > 0 Or InStr(CStr(cdoSTRUCTUREVALUE(pdoTagList)), pdoCashBackAmount) > 0) Then
                myP2100.FireEvent(P2100_EMV.FireEventETypes.AmountRequired, 0, i, "", "", "", "", "", "", "", "", "")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the text id and the error text to the console, and also passes any error text to
    ''' myP2100.Log. No state changes and nothing is signalled.
    ''' </summary>
    Private Sub response_Message(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer
        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable

        ArneHT = P2100_EMV.tagHT
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)

        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            Exit Sub
        Else
            If cdoSTRUCTUREVALUE.ContainsKey(pdoTextId) Then
                Console.WriteLine("pdoTextId: " & cdoSTRUCTUREVALUE(pdoTextId))
            End If
            If cdoSTRUCTUREVALUE.ContainsKey(pdoiPOSErrorText) Then
                Console.WriteLine("pdoiPOSErrorText: " & cdoSTRUCTUREVALUE(pdoiPOSErrorText))
                myP2100.Log("ERROR: iPOS - " & cdoSTRUCTUREVALUE(pdoiPOSErrorText))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets OK on an OK result, and signals only an iPOS_New_Parameters waiter.
    ''' </summary>
    Private Sub response_New_Parameters(ByVal tlvStruct As Object)
        Dim tmpStr As String = "NOK"

        'Responce from iPOS after OP_NEW_PARAMETERS
        '---------------------------------------

        'Check if responce is "OK"

        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next


        If tmpStr = "OK" Then
            syncObj.OK = True
        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_New_Parameters Then
            syncObj.sync.Set()
        End If

    End Sub

    ''' <summary>
    ''' Same result handling as the other simple replies, for a waiter registered as iPOS_Log.
    ''' </summary>
    Private Sub response_Log(ByVal tlvStruct As Object)
        Dim tmpStr As String = "NOK"

        'Check if responce is "OK"
        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag
                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select

        Next


        If tmpStr = "OK" Then
            syncObj.OK = True

        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Log Then
            syncObj.sync.Set()
        End If
    End Sub


    ''' <summary>
    ''' Applies state changes the terminal pushes. A state name goes through SetState first, and a
    ''' parameter status of "2" then overrides it with Busy_State, so busy wins when both arrive
    ''' together. The other fields are only written to the console.
    ''' </summary>
    Private Sub response_Status_Change(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer
        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable
        Dim stringCtrl As String


        ArneHT = P2100_EMV.tagHT
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)

        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            Exit Sub
        Else
            If cdoSTRUCTUREVALUE.ContainsKey(pdoStateChange) Then
                stringCtrl = CStr(cdoSTRUCTUREVALUE(pdoStateChange))
                SetState(stringCtrl)

            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoStateChangeIndicator) Then
                Console.WriteLine("pdoStateChangeIndicator: " & cdoSTRUCTUREVALUE(pdoStateChangeIndicator))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(cdoParameterInfo) Then
                stringCtrl = CStr(cdoSTRUCTUREVALUE(cdoParameterInfo))
                ' 0 Ready for transactions
                ' 1 Dirty(overflow checklog)
                ' 2 Parameters not available, iPOS not ready
                ' 3 iPOS not connected
                Console.WriteLine("cdoParameterInfo: " + stringCtrl)
                If stringCtrl = "2" Then
                    P2100_EMV.infoFlag = P2100_EMV.Messages.Busy_State
                End If
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoFileNamePPL) Then
                Console.WriteLine("pdoFileNamePPL: " & cdoSTRUCTUREVALUE(pdoFileNamePPL))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoOtherTriggers) Then
                Console.WriteLine("pdoOtherTriggers: " & cdoSTRUCTUREVALUE(pdoOtherTriggers))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoOtherInfo) Then
                Console.WriteLine("pdoOtherInfo: " & cdoSTRUCTUREVALUE(pdoOtherInfo))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parses the card-data structure with the definition from P2100_EMV.tagHT, and a parse failure
    ''' ends the call.
    ''' </summary>
    Private Sub response_Get_Card_Data(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer

        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable
        Dim track1Data As String
        Dim track2Data As String
        Dim track3Data As String

        ArneHT = P2100_EMV.tagHT
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)

        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            Exit Sub
        Else

            If cdoSTRUCTUREVALUE.ContainsKey(pdoTrack1Data) Then
                track1Data = CStr(cdoSTRUCTUREVALUE(pdoTrack1Data))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoTrack2Data) Then
                track2Data = CStr(cdoSTRUCTUREVALUE(pdoTrack2Data))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoTrack3Data) Then
                track3Data = CStr(cdoSTRUCTUREVALUE(pdoTrack3Data))
            End If

        End If

    End Sub

    ''' <summary>
    ''' Handles the reply to iPOS_Read_Write_Card. Track 2 becomes the stored card data and
    ''' P2100_EMV.PAN, which prompts 60 and 260 later split at "=". The cardholder name, expiry date
    ''' and hash go to P2100_EMV. A Card event with track 2 and 700 ms follows, then an open command
    ''' is sent without waiting.
    ''' </summary>
    Private Sub response_Read_Write_Card(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer
        Dim tmpStr As String = ""
        Dim Hx As New HexConverter

        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable

        Dim readerStatus As String
        Dim Track1Data As String = ""
        Dim Track2Data As String = ""
        Dim Track3Data As String = ""

        Dim rspCode As String = ""

        ArneHT = P2100_EMV.tagHT
        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)

        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            Exit Sub
        Else

            If cdoSTRUCTUREVALUE.ContainsKey(pdoReaderStatus) Then
                readerStatus = CStr(cdoSTRUCTUREVALUE(pdoReaderStatus))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoTrack1Data) Then
                Track1Data = CStr(cdoSTRUCTUREVALUE(pdoTrack1Data))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoTrack2Data) Then
                Track2Data = CStr(cdoSTRUCTUREVALUE(pdoTrack2Data))
                myP2100.SetCardData(Track2Data)
                P2100_EMV.PAN = Track2Data

            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoTrack3Data) Then
                Track3Data = CStr(cdoSTRUCTUREVALUE(pdoTrack3Data))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoCardHolderName) Then
                P2100_EMV.CARDHOLDERNAME = CStr(cdoSTRUCTUREVALUE(pdoCardHolderName))
            End If

            If cdoSTRUCTUREVALUE.ContainsKey(pdoExpirationDate) Then
                P2100_EMV.EXPDATE = CStr(cdoSTRUCTUREVALUE(pdoExpirationDate))
            End If


            ' The hash is stored as lowercase hex of its characters. Without one, both copies are
            ' emptied so that the previous card's hash is not kept.
            If cdoSTRUCTUREVALUE.ContainsKey(pdoHASH) Then
                tInfo.THash = Me.ConvertFromIPosMessage(CStr(cdoSTRUCTUREVALUE(pdoHASH)))
                P2100_EMV.TRACK2HASH = tInfo.THash
            Else
                tInfo.THash = ""
                P2100_EMV.TRACK2HASH = tInfo.THash
            End If


            myP2100.FireEvent(P2100_EMV.FireEventETypes.Card, 700, Track2Data, "", False, False, False, False, "", "", "", "")

            'Re-read
            tmpStr = TLVFactory(cdoOP_OPEN, "")
            ' The open takes a new sequence number from incNum. Its reply goes to response_Open,
            ' which sets the OPEN state.
            tmpStr = getHeader(sendType.CMDBeg, CStr(incNum), tmpStr, "iPOS_Open")
            send_iPOS(tmpStr)

        End If


    End Sub

    ''' <summary>
    ''' Answers a function-select message at once with an unsolicited reply of type "F" with result
    ''' "OK ". The reply returns the sequence number and echo from list entries 2 and 3, and sets
    ''' low-level open and card continue to FF. The structure is then parsed, and nothing else
    ''' follows.
    ''' </summary>
    Private Sub response_Func_Selected(ByVal tlvStruct As Object)

        Dim tlvSplitter As New splitter
        Dim i As Integer
        Dim ArneHT As Hashtable
        Dim cdoSTRUCTURE As New Hashtable
        Dim cdoSTRUCTUREVALUE As New Hashtable
        Dim Hx As New HexConverter

        Dim respVar As String

        Dim myArrayList As ArrayList = CType(tlvStruct, ArrayList)
        i = myArrayList.Count - 1

        ' Reply
        respVar = TLVFactory(pdoOpenLowLevel, "FF")
        respVar += TLVFactory(pdoCardContinue, "FF")
        respVar = TLVFactory(cdoSR_FUNC_SELECTED, respVar)
        respVar = getHeader(sendType.UNSRsp, Hx.HexToStr(CType(myArrayList(2), splitter.TLV).Value), respVar, Hx.HexToStr(CType(myArrayList(3), splitter.TLV).Value))
        send_iPOS(respVar)

        ' new customer
        ArneHT = P2100_EMV.tagHT
        cdoSTRUCTURE = CType(ArneHT(CType(myArrayList(i), splitter.TLV).Tag), Hashtable)
        If Not tlvSplitter.getStructure(cdoSTRUCTURE, cdoSTRUCTUREVALUE, CType(myArrayList(i), splitter.TLV).Value) Then
            Exit Sub
        End If

        If cdoSTRUCTUREVALUE.ContainsKey(pdoFuncKeySel) Then
        End If
    End Sub

    ''' <summary>
    ''' OK moves to the transaction state and sets OK, and anything else sets the error state. The
    ''' waiter is iPOS_Put_Card_Data.
    ''' </summary>
    Private Sub response_Put_Card_Data(ByVal tlvStruct As Object)

        Dim tmpStr As String = "NOK"

        For Each TLVEnumerator As Object In CType(tlvStruct, ArrayList)
            Dim Hx As HexConverter
            Select Case CType(TLVEnumerator, splitter.TLV).Tag

                Case pdoResult
                    Hx = New HexConverter
                    tmpStr = Hx.HexToStr(CType(TLVEnumerator, splitter.TLV).Value)
                    Exit For
            End Select
        Next


        If tmpStr = "OK" Then
            syncObj.OK = True
            SetState("TRANSACTION")
        Else
            SetState("")
        End If


        ' signal that we are done
        If syncObj.callingFunction = CallingFunctionEnum.iPOS_Put_Card_Data Then
            syncObj.sync.Set()
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Maps a state name to P2100_EMV.infoFlag. Any other value, including an empty string, sets
    ''' Error_State, which is why handlers pass "" to mark a failed reply.
    ''' </summary>
    Private Sub SetState(ByVal NewState As String)

        Select Case NewState
            Case "OPEN"
                P2100_EMV.infoFlag = P2100_EMV.Messages.Open_State
            Case "CLOSE"
                P2100_EMV.infoFlag = P2100_EMV.Messages.Close_State
            Case "TRANSACTION"
                P2100_EMV.infoFlag = P2100_EMV.Messages.Transaction_State
            Case "INIT"
                P2100_EMV.infoFlag = P2100_EMV.Messages.Init_State
            Case "NEW_CUSTOMER"
                P2100_EMV.infoFlag = P2100_EMV.Messages.New_Customer_State
            Case Else
                P2100_EMV.infoFlag = P2100_EMV.Messages.Error_State
        End Select
    End Sub

    ' Used to convert message from iPOS to Emv in integration
    ' IPOS it is all in string, no beutifullity of EBCDIC can handle terminal id, so we need to correct this 
    Private Function ConvertFromIPosMessage(ByVal inData As String) As String
        ' Returns each byte of the default code-page encoding as two lowercase hex digits, so "Z"
        ' gives "5a".
        Dim result As String = ""
        Dim DT As Byte()
        DT = System.Text.Encoding.Default.GetBytes(inData)
        For Each B As Byte In DT
            result += Convert.ToString(B, 16).PadLeft(2, CChar("0"))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads the file once and passes the position of each of four section markers to
    ''' getCurrentPPLData, or -1 when a marker is absent. A read failure is swallowed and nothing is
    ''' recorded.
    ''' </summary>
    Private Sub getPPLData(ByVal fileName As String)
        Dim iWhere As Integer = -1
        Dim tmpStr As String

        Try
            tmpStr = IO.File.ReadAllText(fileName)

            iWhere = tmpStr.IndexOf("DCPAR")
            getCurrentPPLData(iWhere, tmpStr)
            iWhere = -1
            iWhere = tmpStr.IndexOf("CAPUB")
            getCurrentPPLData(iWhere, tmpStr)
            iWhere = -1
            iWhere = tmpStr.IndexOf("BINPAR")
            getCurrentPPLData(iWhere, tmpStr)
            iWhere = -1
            iWhere = tmpStr.IndexOf("IPOSCONF")
            getCurrentPPLData(iWhere, tmpStr)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Records one entry keyed by the 20 characters at the marker, holding 16 characters from
    ''' marker + 40 and 21 characters from marker + 58. For a marker at 100, these are 100–119,
    ''' 140–155 and 158–178. A marker at 0 or -1, or text of 79 characters or fewer, is skipped. Any
    ''' exception, such as a substring running past the end, is swallowed.
    ''' </summary>
    Private Sub getCurrentPPLData(ByVal iWhere As Integer, ByVal tmpStr As String)

        Try
            If (iWhere > 0) And tmpStr.Length > 79 Then
                Dim Row As New ArrayList
                Row.Add(tmpStr.Substring(iWhere + 40, 16))
                Row.Add(tmpStr.Substring(iWhere + 58, 21))

                pplControlInfo.Add(tmpStr.Substring(iWhere, 20), Row)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Maps a three-digit host response code to a two-character code. "003" gives "00", "101" gives
    ''' "02", "905" gives "41", "122" gives "S9", "105" gives "T3", and any unlisted code gives
    ''' "96". Matches are exact strings, so "3" without its leading zeros also gives "96".
    ''' </summary>
    Private Function getRespCode(ByVal spdhRespCode As String)

        Dim tmpRespCode As String = String.Empty
        Select Case spdhRespCode
            Case "000", "001", "002", "003", "004", "005", "006", "007", "008", "009", "952", "953", "954"
                'Godkänd - responskod 00 Aproved
                tmpRespCode = "00"
            Case "086", "088", "092", "100", "101", "102", "103", "104", "106", "110", "112", "113", "120", "130", "131", "132", "133", "134", "202", "204", "208", "212", "213", "230", "232", "330"
                'Kommer ej att godkännas - responskod 02 Not approved
                tmpRespCode = "02"
            Case "900", "901", "902", "903", "904", "905", "906", "907", "908", "909", "910", "911", "912", "930", "931", "932", "933", "934"
                ' Evig Loop, defekt programvara, defekt access nät felkonfig. eller effektiv CA timeout.
                tmpRespCode = "41"
            Case "052", "149", "236", "122"
                'Timeout eller cutoff, ett auth värde har ej returnerats på grund av timeout
                tmpRespCode = "S9"
            Case "105"
                'Internt bankfel ( Svarar ej /fel i nät
                tmpRespCode = "T3"
            Case "050", "051", "053", "056", "057", "058", "059", "060", "061", "064", "066", "072", "074", "076", "079", "080", "081", "082", "083", "084", "085", "087", "089", "093", "094", "095", "096", "097", "206", "331", "332", "333", "335", "337", "338", "403", "404", "405", "406", "407", "408"
                ' kort som ej accepteras av POSitive
                tmpRespCode = "05"
            Case "201"
                ' Appen finns ej
                tmpRespCode = "55"
            Case "970"
                ' ogiltigt kommando, SW ver mismatch med meddelande. Appen uppfattar ingen EMV
                tmpRespCode = "I2"
            Case "241"
                'visa inloggning
                tmpRespCode = "91"
            Case "240", "249"
                'maximum PIN försök överträffas
                tmpRespCode = "75"
            Case "078", "899"
                ' JIT0 Ingen Respons ( Access server eller Auth. centrals nät)
                tmpRespCode = "89"
            Case Else
                ' Nekas vid mask. Något gick fel
                tmpRespCode = "96"
        End Select
        Return tmpRespCode

    End Function

    ''' <summary>
    ''' Every read advances the counter first, so reading it for logging or display uses up a
    ''' sequence number. Assigning sets the counter directly, and the next read returns that value
    ''' plus one.
    ''' </summary>
    Friend Property incNum() As Integer
        Get
            incrementNbr()
            Return incNbr
        End Get
        Set(ByVal Value As Integer)
            incNbr = Value
        End Set
    End Property

    ''' <summary>
    ''' Wraps from 9999 back to 1: with the counter at 9999, the next read gives 1, never 0 or
    ''' 10000.
    ''' </summary>
    Private Sub incrementNbr()
        incNbr += 1
        If incNbr > 9999 Then
            incNbr = 1
        End If
    End Sub

    ''' <summary>
    ''' Token used until a non-empty value is assigned.
    ''' </summary>
    Private Const Default_ReceiptDelimiterToken As String = "¤"

    Friend Property ReceiptDelimiterToken() As String
        Get
            Return _myReceiptDelimiterToken
        End Get
        Set(ByVal Value As String)
            ' Empty assignments are ignored, so the token can be replaced but never cleared.
            If Value <> "" Then
                _myReceiptDelimiterToken = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Cleared each time this class fires an Authorize event. In card event 02 it decides, together
    ''' with the state, whether the stored result is reported or only a card removal.
    ''' </summary>
    Friend Property AuthCalled() As Boolean
        Get
            Return _myAuthCalled

        End Get
        Set(ByVal Value As Boolean)
            _myAuthCalled = Value
        End Set
    End Property

    ''' <summary>
    ''' Decides whether prompt 82 reports the stored result, which it does only for magnetic cards.
    ''' It is also part of response_Pay's reporting condition.
    ''' </summary>
    Friend Property isChipCard() As Boolean
        Get

            Return _myIsChipCard

        End Get
        Set(ByVal Value As Boolean)
            _myIsChipCard = Value
        End Set
    End Property

End Class
