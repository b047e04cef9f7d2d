' Declares the dual COM contract for a terminal: connecting, starting managed, manual, offline and
' card-only transactions, requesting card, PIN, amount confirmation, card choice and personnummer
' input with matching cancel calls, and reading or setting terminal, host, path, key and receipt
' settings. Because the interface is dual, early-bound clients call members by vtable slot in
' declaration order, while dispatch clients call them by the DispId on each member, so both the
' order and the ids must stay fixed. Most members return an Integer or String result;
' BeginTransaction returns an Object, and the Subs return nothing.
Imports System.Runtime.InteropServices
''' <summary>
''' Extention that handles events that comes with Position 2100 EMV
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(True), Guid("9E26624C-27E9-49d2-8D29-59AAE9A4BF96"), InterfaceType(ComInterfaceType.InterfaceIsDual)> Public Interface _P2100_EMV

    ''' <summary>
    ''' Early-bound callers reach each member through its vtable slot, so add new members at the end
    ''' with an unused DispId, such as 10099 after the last one, 10098.
    ''' </summary>
    <DispId(1001)> Function Beep(ByVal time100ms As Int32) As Integer

    ''' <summary>
    ''' Both flags are optional and default to True, so BeginManagedTransaction("A1") is the same
    ''' call as BeginManagedTransaction("A1", True, True).
    ''' </summary>
    <DispId(1002)> Function BeginManagedTransaction(ByVal ID As String, Optional ByVal usePin As Boolean = True, Optional ByVal DirectCapture As Boolean = True) As Integer

    ''' <summary>
    ''' Amount and VAT are passed as strings, not numbers. Unlike BeginManagedTransaction, this
    ''' variant returns a String, and currency may be omitted, in which case an empty string is
    ''' passed.
    ''' </summary>
    <DispId(1003)> Function BeginManualTransaction(ByVal amount As String, ByVal vat As String, ByVal personnummer As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As String

    ''' <summary>
    ''' Declared As Object, so COM clients receive a VARIANT and must check its runtime type. Here
    ''' currency is required and comes before ID, unlike BeginManualTransaction, where it is an
    ''' optional trailing parameter.
    ''' </summary>
    <DispId(1004)> Function BeginTransaction(ByVal amount As String, ByVal vat As String, ByVal currency As String, ByVal ID As String, Optional ByVal usePin As Boolean = True, Optional ByVal DirectCapture As Boolean = True) As Object

    <DispId(1005)> Function CancelManagedTransaction() As Integer

    ''' <summary>
    ''' Returns an Integer, whereas the cancel calls that follow for card choice, amount
    ''' confirmation, personnummer, PIN and transaction are Subs that give the caller no result
    ''' value.
    ''' </summary>
    <DispId(1006)> Function CancelRequestCard() As Integer

    <DispId(1007)> Sub CancelRequestCardChoice()

    <DispId(1008)> Sub CancelRequestConfirmAmount()

    <DispId(1009)> Sub CancelRequestPersonnummer()

    ''' <summary>
    ''' The ids jump from 1009 to 10010 here. The two ranges do not overlap, so every DispId in this
    ''' interface stays unique, and new ids continue upward from the 10010 range.
    ''' </summary>
    <DispId(10010)> Sub CancelRequestPin()

    <DispId(10011)> Sub CancelTransaction()

    ''' <summary>
    ''' Chargeback and Refund take the same eight parameters in the same order, password first, so
    ''' only the member called and its DispId tell them apart.
    ''' </summary>
    <DispId(10012)> Function Chargeback(ByVal password As String, ByVal amount As String, ByVal vat As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As Integer

    <DispId(10013)> Function CheckKeys() As String

    <DispId(10014)> Function Connect() As Integer

    ''' <summary>
    ''' COM has no overloading, so the type library exporter exports this second Connect under a
    ''' decorated name such as Connect_2. The separate DispIds 10014 and 10015 let dispatch callers
    ''' reach each overload, and the same holds for the other overloaded pairs below.
    ''' </summary>
    <DispId(10015)> Function Connect(ByVal portNbr As Integer) As Integer

    ''' <summary>
    ''' Only AuthNo is required. Capture(x) passes x with NewAmount, EmployeeNo and BankRefNbr all
    ''' left at their empty-string defaults.
    ''' </summary>
    <DispId(10016)> Function Capture(ByVal AuthNo As String, Optional ByVal NewAmount As String = "", Optional ByVal EmployeeNo As String = "", Optional ByVal BankRefNbr As String = "") As String

    <DispId(10017)> Function DAR() As String

    <DispId(10018)> Function DelKey(ByVal password As String) As Integer

    <DispId(10019)> Function Disconnect() As Integer

    <DispId(10020)> Function EnterAmount(ByVal amount As String, ByVal vat As String, Optional ByVal currency As String = "") As Integer

    <DispId(10021)> Function EnterPersonnummer(ByVal personnummer As String) As Integer

    <DispId(10022)> Function FindTerminal(ByVal stayConnected As Boolean) As Integer

    <DispId(10023)> Function GetCardData() As String

    <DispId(10024)> Function GetNetworkError() As Integer

    <DispId(10025)> Function GetOfflinePath() As String

    <DispId(10026)> Function GetPinData() As String

    <DispId(10027)> Function GetPinMac() As String

    <DispId(10028)> Function GetPorts() As String

    ''' <summary>
    ''' A String() array crosses COM as a SAFEARRAY of BSTR, whereas GetPorts returns a single
    ''' String.
    ''' </summary>
    <DispId(10029)> Function GetPortsAsArray() As String()

    <DispId(10030)> Function GetProcessCode() As String

    <DispId(10031)> Function GetTellusPayID() As String

    <DispId(10032)> Function GetTerminalComPort() As Integer

    <DispId(10033)> Function GetTerminalID() As String

    <DispId(10034)> Function GetTerminalLanguage() As String

    <DispId(10035)> Function GetTerminalSerial() As String

    <DispId(10036)> Function GetTransactionAuthorizationNumber() As String

    <DispId(10037)> Function GetTransactionResponseCode() As String

    <DispId(10038)> Function GetTransactionStatus() As Integer

    <DispId(10039)> Function GetTransactionStatusString() As String

    <DispId(10040)> Function IsConnected() As Boolean

    ''' <summary>
    ''' ForceLoad defaults to False, so LoadKeys() with no argument is the same call as
    ''' LoadKeys(False).
    ''' </summary>
    <DispId(10041)> Function LoadKeys(Optional ByVal ForceLoad As Boolean = False) As Integer

    ''' <summary>
    ''' The first five parameters are required and the last four are optional. A call that gives
    ''' only the five gets an empty currency code and the three trailing flags False, True and
    ''' False, in that order.
    ''' </summary>
    <DispId(10042)> Function OfflineTransaction(ByVal Amount As String, ByVal Vat As String, ByVal PAN As String, ByVal ReceiptID As String, ByVal BankAuthorizationCode As String, Optional ByVal CurrencyCode As String = "", Optional ByVal Refund As Boolean = False, Optional ByVal DirectCapture As Boolean = True, Optional ByVal SwedbankCredit As Boolean = False) As String

    <DispId(10043)> Function ProcessOfflineTransaction(ByVal OfflineTransactionID As String) As String

    <DispId(10044)> Function RequestAuthorize() As Integer

    ''' <summary>
    ''' The four startRow strings are numbered 0 to 3, like the row parameters of SetText. This
    ''' overload requires all four, while the parameterless RequestAuthorize above takes none.
    ''' </summary>
    <DispId(10045)> Function RequestAuthorize(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String) As Integer

    <DispId(10046)> Function RequestCard() As Integer

    ''' <summary>
    ''' All sixteen strings are required and come in four groups of four (start, readError,
    ''' readErrorX3 and readOK), each numbered row0 to row3. A caller must pass every group even to
    ''' change one row.
    ''' </summary>
    <DispId(10047)> Function RequestCard(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal readErrorRow0 As String, ByVal readErrorRow1 As String, ByVal readErrorRow2 As String, ByVal readErrorRow3 As String, ByVal readErrorX3Row0 As String, ByVal readErrorX3Row1 As String, ByVal readErrorX3Row2 As String, ByVal readErrorX3Row3 As String, ByVal readOKRow0 As String, ByVal readOKRow1 As String, ByVal readOKRow2 As String, ByVal readOKRow3 As String) As Integer

    <DispId(10048)> Function RequestCardChoice() As Integer

    <DispId(10049)> Function RequestCardChoice(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal OkRow0 As String, ByVal OkRow1 As String, ByVal OkRow2 As String, ByVal OkRow3 As String) As Integer

    <DispId(10050)> Function RequestConfirmAmount() As Integer

    ''' <summary>
    ''' Takes eight required strings in two groups of four, the start rows and then the keyPressed
    ''' rows, each numbered 0 to 3.
    ''' </summary>
    <DispId(10051)> Function RequestConfirmAmount(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal keyPressedRow0 As String, ByVal keyPressedRow1 As String, ByVal keyPressedRow2 As String, ByVal keyPressedRow3 As String) As Integer

    <DispId(10052)> Function RequestPersonnummer() As Integer

    <DispId(10053)> Function RequestPersonnummer(ByVal row0 As String, ByVal row1 As String, ByVal row2 As String, ByVal row3 As String) As Integer

    <DispId(10054)> Function RequestPin() As Integer

    ''' <summary>
    ''' The Int32 pinOutputPosition sits between the four start rows and the four Ok rows, so it is
    ''' the fifth of nine positional arguments.
    ''' </summary>
    <DispId(10055)> Function RequestPin(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal pinOutputPosition As Int32, ByVal OkRow0 As String, ByVal OkRow1 As String, ByVal OkRow2 As String, ByVal OkRow3 As String) As Integer

    <DispId(10056)> Sub SetCardData(ByVal cardData As String)

    <DispId(10057)> Function SetCardNumberManual(ByVal cardNumber As String, ByVal validMMYY As String) As Integer

    <DispId(10058)> Sub SetFSBChoice(ByVal debit As Boolean)

    <DispId(10059)> Sub SetSwedbankChoice(ByVal debit As Boolean)

    <DispId(10060)> Function SetOfflinePath(ByVal Path As String) As Boolean

    <DispId(10061)> Sub SetPinData(ByVal pinData As String, ByVal pinMAC As String)

    <DispId(10062)> Sub SetProcessCode(ByVal processCode As String)

    <DispId(10063)> Sub SetTellusPayID(ByVal tellusPayID As String)

    <DispId(10064)> Sub SetTerminalComPort(ByVal newPort As Integer)

    <DispId(10065)> Sub SetTerminalID(ByVal terminalID As String)

    <DispId(10066)> Sub SetTerminalLanguage(ByVal index As Integer)

    <DispId(10067)> Function SetText(ByVal text As String, ByVal row As Integer, Optional ByVal inverted As Boolean = False) As Int32

    ''' <summary>
    ''' Both SetText overloads end with an optional inverted flag that defaults to False. The
    ''' single-row form takes the row as an Integer index, while this form takes all four rows as
    ''' text.
    ''' </summary>
    <DispId(10068)> Function SetText(ByVal row0 As String, ByVal row1 As String, ByVal row2 As String, ByVal row3 As String, Optional ByVal inverted As Boolean = False) As Int32

    ''' <summary>
    ''' Only AuthNo is required, and the four start rows default to empty strings. The result is a
    ''' String, unlike the Integer returned by Chargeback and Refund.
    ''' </summary>
    <DispId(10069)> Function VoidTransaction(ByVal AuthNo As String, Optional ByVal startRow0 As String = "", Optional ByVal startRow1 As String = "", Optional ByVal startRow2 As String = "", Optional ByVal startRow3 As String = "") As String

    <DispId(10070)> Sub SetLogFilePath(ByVal FileName As String)

    <DispId(10071)> Function GetLogFilePath() As String

    <DispId(10072)> Sub SetHost(ByVal Host As String)

    <DispId(10073)> Function GetHost() As String

    ''' <summary>
    ''' The timeout is an Integer, so its largest value is 2,147,483,647, which is about 24.8 days
    ''' if it is in milliseconds as the parameter name says.
    ''' </summary>
    <DispId(10074)> Sub SetWebTimeout(ByVal timeoutMS As Integer)

    <DispId(10075)> Function GetWebTimeout() As Integer

    <DispId(10076)> Sub SetReceiptID(ByVal ID As String)

    <DispId(10077)> Function GetReceiptID() As String

    <DispId(10078)> Function CheckTalnedorMaintenance() As String

    <DispId(10079)> Function GetSecurityLevelKey() As String

    <DispId(10080)> Sub SetSecurityLevelKey(ByVal SecurityLevelKey As String)

    <DispId(10081)> Function GetVersion() As String

    <DispId(10082)> Function GetLocationOnDisk() As String

    <DispId(10083)> Function EnterCashbackAmount(ByVal CashbackAmount As String) As Integer

    <DispId(10084)> Function SettleAll() As String

    <DispId(10085)> Function Refund(ByVal password As String, ByVal amount As String, ByVal vat As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As Integer

    <DispId(10086)> Function GetReceiptData() As String

    <DispId(10087)> Function GetReceiptDelimiterToken() As String

    ''' <summary>
    ''' Response is optional, so InfoResponse(cmd) is the same call as InfoResponse(cmd, "").
    ''' </summary>
    <DispId(10088)> Function InfoResponse(ByVal ActionCommand As String, Optional ByVal Response As String = "") As Integer

    ''' <summary>
    ''' Declared as a Sub, so a COM caller gets no status back; GetReceiptDelimiterToken at DispId
    ''' 10087 is the matching getter.
    ''' </summary>
    <DispId(10089)> Sub SetReceiptDelimiterToken(ByVal NewToken As String)

    ''' <summary>
    ''' Returns the event string from terminal
    ''' </summary>
    ''' <remarks></remarks>
    <DispId(10090)> Function GetInfoEvent() As String

    ''' <summary>
    ''' Unlocks PED untill next transaction 
    ''' </summary>
    ''' <remarks>This method will most likely be removed </remarks>
    <DispId(10091)> Function UnlockPED() As Boolean

    ''' <summary>
    ''' Retunerar ett flag ifal låset är åpnat eller ej
    ''' </summary>
    ''' <remarks></remarks>
    <DispId(10092)> Function GetLockStatus() As Boolean

    ''' <summary>
    ''' Retunerar en hashkod av kortnumret som ett kredit 
    ''' kort används endast för att jämföra ifall samma kort används mer en en gång men i olika transaktioner.
    ''' </summary>
    ''' <returns></returns>
    <DispId(10093)> Function GetTrack2Hash() As String

    ''' <summary>
    ''' Startar upp en terminal och väntar på att ett kard ska dras igenom.
    ''' </summary>
    ''' <param name="firstText"></param>
    ''' <param name="secondText"></param>
    <DispId(10094)> Function ReadCardOnly(ByVal firstText As String, ByVal secondText As String) As Integer

    ''' <summary>
    ''' Tar bort texten från terminal.
    ''' <returns>Komando kode 1-ok 2-fail</returns>
    ''' </summary>
    <DispId(10095)> Function CancelReadCardOnly() As String

    ''' <summary>
    ''' Retunerar namnet på kortinnehavaren men endast om kortet är av typen Kredit
    ''' I annat typ av kort kommer return verideln att vara of Typen string Vara Null
    ''' </summary>
    ''' <returns></returns>
    <DispId(10096)> Function GetCardholderName() As String

    ''' <summary>
    ''' Retunerar kortet utgångsdatum om det finns.
    ''' </summary>
    ''' <returns>Utgångs datum</returns>
    <DispId(10097)> Function GetExpireDate() As String

    ''' <summary>
    ''' Retunerar första 6 siffor i kortnumret
    ''' </summary>
    ''' <returns></returns>
    <DispId(10098)> Function GetCardBin() As String
End Interface
