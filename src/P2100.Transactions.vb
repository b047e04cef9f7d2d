Imports System.Threading
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net

Partial Public Class P2100
    Implements _P2100

    ' ===============================================================================================
    '  P U B L I C   P R O P E R T I E S  &  M E T H O D S   T O   C A L L E R S   (EXT)
    ' ===============================================================================================


#Region "SetText"

    ''' <summary>
    ''' Visa text på en rad i terminalens display
    ''' </summary>
    ''' <param name="text">String att visa</param>
    ''' <param name="row">4 raders display (0 - 3 är giltigt)</param>
    ''' <param name="inverted">True om text skall visas inverterad (vita bokstäver mot svart bakgrund)</param>
    ''' <returns>Resultat av skrivningen till terminalen</returns>
    ''' <remarks></remarks>
    Public Function SetText(ByVal text As String, ByVal row As Integer, Optional ByVal inverted As Boolean = False) As Integer Implements _P2100.SetText
        Dim StartedConnected As Boolean = False
        Dim res As Integer

        Dim ts As String = ""

        res = CheckConnectedAndConnect()
        ' A negative result from the connection check is returned unchanged, and nothing is sent
        ' to the terminal.
        If (res < 0) Then
            Return res
        End If
        If (res = 2) Then       ' Already connected
            StartedConnected = True
        End If


        text = ReplaceDateTime(text)
        text = ParseDisplayText(text)

        ' For row 2 inverted, the string is the text followed by ESC "[1301R": "1" for inverted,
        ' "3" for the row, then "01R".
        ts = text & Chr(&H1B) & "["
        If (inverted) Then
            ts = ts & "1"
        Else
            ts = ts & "0"
        End If

        ' Rows 0 to 3 map to terminal rows "1" to "4". Any other value falls back to the first row
        ' instead of failing.
        Select Case row
            Case Is = 0
                ts = ts & "1"
            Case Is = 1
                ts = ts & "2"
            Case Is = 2
                ts = ts & "3"
            Case Is = 3
                ts = ts & "4"
            Case Else
                ts = ts & "1"
        End Select
        ts = ts & "01R"

        res = PS101WriteString(ts, Len(ts))
        SetText = res

    End Function

    ''' <summary>
    ''' Visa 4 rader på terminalens display
    ''' </summary>
    ''' <param name="row0">Max 16 tecken</param>
    ''' <param name="row1">Max 16 tecken</param>
    ''' <param name="row2">Max 16 tecken</param>
    ''' <param name="row3">Max 16 tecken</param>
    ''' <param name="inverted">Visas som vita bokstäver mot svart bakgrund om True</param>
    ''' <returns>Resultat av skrivningen till terminalen</returns>
    ''' <remarks></remarks>
    Public Function SetText(ByVal row0 As String, ByVal row1 As String, ByVal row2 As String, ByVal row3 As String, Optional ByVal inverted As Boolean = False) As Integer Implements _P2100.SetText
        Dim StartedConnected As Boolean = False
        Dim res As Integer

        Dim ts As String = ""

        res = CheckConnectedAndConnect()
        If (res < 0) Then
            Return res
        End If
        If (res = 2) Then       ' Already connected
            StartedConnected = True
        End If

        ' The four rows are joined into one string, so the row code is always "1" and the text
        ' starts on the first row.
        ts = BuildDisplayText(row0, row1, row2, row3)
        ts = ReplaceDateTime(ts)

        ts = ts & Chr(&H1B) & "["
        If (inverted) Then
            ts = ts & "1"
        Else
            ts = ts & "0"
        End If

        ts = ts & "1"
        ts = ts & "01R"

        res = PS101WriteString(ts, Len(ts))
        SetText = res

    End Function
#End Region

#Region "Device Attributes Request"
    Public Function DAR() As String Implements _P2100.DAR
        Dim ts As String = ""
        Dim res As Integer
        ' This pre-filled string is the receive buffer passed with a size of 200. Only the first
        ' res characters are kept as the reply.
        Dim temp As String = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
        Dim RetVal As String = ""

        Dim StartedConnected As Boolean = False

        res = CheckConnectedAndConnect()
        If (res < 0) Then
            Return CStr(res)
        End If
        ' A result of 2 means the connection already existed. The connection is then left open for
        ' the caller, and is closed only if this call opened it.
        If (res = 2) Then       ' Already connected
            StartedConnected = True
        End If

        ts = Chr(&H1B) & "[0c"
        ' 200 is the receive buffer size and 1800 is passed as the wait time for the terminal's
        ' answer.
        res = PS101WriteReadString(ts, Len(ts), temp, 200, 1800)

        ' A zero or negative result gives an empty reply rather than an error code.
        If (res > 0) Then
            RetVal = Left$(temp, res)
        Else
            RetVal = ""
        End If

        If (StartedConnected = False) Then
            Disconnect()
        End If

        DAR = StripNulAndEsc(RetVal)
    End Function
#End Region

#Region "Transactions"

    ''' <summary>
    ''' Startar transaktionshanteraren i en egen tråd, som sköter transaktionsflödet.
    ''' </summary>
    ''' <param name="amount">Transaktionsbelopp, exkl. decimaler</param>
    ''' <param name="vat">Moms-procent angivet utan decimaler</param>
    ''' <param name="currency">Valutakod</param>
    ''' <param name="ID">ID kan fyllas med KassaID, ButikID eller likande data som lagras med transaktionen</param>
    ''' <returns>Negativ felkod från FindTerminal, annars 1</returns>
    ''' <remarks></remarks>
    Public Function BeginTransaction(ByVal amount As String, ByVal vat As String, ByVal currency As String, ByVal ID As String, Optional ByVal usePin As Boolean = True, Optional ByVal DirectCapture As Boolean = True) As Object Implements _P2100.BeginTransaction

        Dim res As Integer

        ' These fields are overwritten before FindTerminal runs, so on a terminal error they
        ' already hold the new values even though no handler starts.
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

        BankAxeptCard = False
        DoubleDUKPT = False

        If (ManagedTransaction = True) Then
            CancelManagedTransaction()
        Else
            If (Not (TransactionHandlerThread Is Nothing)) Then
                If (TransactionHandlerThread.IsAlive = True) Then
                    ' The old handler thread is cancelled and joined only while it is alive and
                    ' neither stopping nor asked to abort. Join has no timeout, so this call waits
                    ' until the old handler has fully ended.
                    If ((TransactionHandlerThread.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested) Then
                        If ((TransactionHandlerThread.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped) Then
                            Try
                                CancelTransaction()
                            Catch ex As Exception                                'Whatever may happen, the previous transaction must not stop a new one

                            End Try
                            Try
                                TransactionHandlerThread.Join()
                            Catch ex As Exception                                'Whatever may happen, the previous transaction must not stop a new one

                            End Try
                        End If
                    End If
                End If
            End If
        End If
        ManagedTransaction = False

        res = FindTerminal(True)

        If (res < 0) Then
            Return res
        End If

        TransactionStatus = TransactionStatusDefault

        ' TransactionStatus is reset to 0 before the thread starts, so the new handler never sees
        ' flags left by an earlier transaction.
        TransactionHandlerThread = New System.Threading.Thread(AddressOf TransactionHandler)
        TransactionHandlerThread.Start()
        TransactionHandlerThread.Name = "TransactionHandlerThread"

        Return 1
    End Function

    ''' <summary>
    ''' Startar en hanterad transaktion
    ''' </summary>
    ''' <param name="ID">ID kan fyllas med KassaID, ButikID eller likande data som sparas med transaktionsdata.</param>
    ''' <returns>Negativ felkod från FindTerminal, annars 1</returns>
    ''' <remarks></remarks>
    Public Function BeginManagedTransaction(ByVal ID As String, Optional ByVal usePin As Boolean = True, Optional ByVal DirectCapture As Boolean = True) As Integer Implements _P2100.BeginManagedTransaction

        ' Whichever kind of transaction is active is cancelled before the flag is switched to
        ' managed.
        If (ManagedTransaction = False) Then
            CancelTransaction()
        Else
            CancelManagedTransaction()
        End If
        ManagedTransaction = True

        ' If no terminal is found, the flag is already True but the fields below keep their old
        ' values.
        Dim r As Integer = FindTerminal(True)
        If (r < 0) Then
            Return r
        End If

        PIN = usePin
        DIRECT_CAPTURE = DirectCapture

        Cont = ""
        Tim = 0
        Cont_Type = ""

        Cont_Amount = ""
        Cont_CashbackAmount = String.Empty
        Cont_Moms = ""
        Cont_AmountX = ""
        Cont_Curr = ""
        Cont_ID = ID

        PersNo = ""
        Return_Password = ""
        PIN_MAC = ""
        PINBLOCK = ""
        PINSTR = ""
        PINKEY = ""
        PAN = ""
        PROCESS_CODE = ""
        RawPinData = ""
        LatestResponseCode = ""
        LatestAuthNumber = ""
        LatestReceiptData = ""

        TransactionStatus = TransactionStatusDefault
        ' Bit 1 marks a managed transaction as started. It is set only after all fields are
        ' cleared.
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_ACTIVE

        BankAxeptCard = False
        DoubleDUKPT = False

        Return 1
    End Function

    ''' <summary>
    '''  Startar manuell transaktion med kortdata som lästs på annat sätt
    ''' </summary>
    ''' <param name="amount">Transaktionsbelopp inklusive moms, exkluderat decimaler</param>
    ''' <param name="vat">Momsdel i procent, angivet utan decimaler</param>
    ''' <param name="personnummer">Kundens personnummer</param>
    ''' <param name="cardNumber">Kortnummer</param>
    ''' <param name="validMMYY">Kortets giltighetstid enligt MMYY</param>
    ''' <param name="ID">ID kan fyllas med KassaID, ButikID eller likande data som sparas med transaktionsdata.</param>
    ''' <param name="currency">Utelämna denna parameter eller ange sträng av längd 0 för att få SEK som standard, annars skall valutakoden skickas in (752)</param>
    ''' <returns>"1" vid lyckad initiering, annars felkod</returns>
    ''' <remarks></remarks>
    Public Function BeginManualTransaction(ByVal amount As String, ByVal vat As String, ByVal personnummer As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As String Implements _P2100.BeginManualTransaction


        If (ManagedTransaction = False) Then
            CancelTransaction()
        Else
            CancelManagedTransaction()
        End If
        ManagedTransaction = True

        PIN = False
        DIRECT_CAPTURE = DirectCapture

        Cont = ""
        Tim = 0
        Cont_Type = ""

        Cont_Amount = amount
        Cont_CashbackAmount = String.Empty

        Cont_Moms = vat
        Cont_AmountX = ""
        ' An empty currency becomes "752"; any other value is passed on as given.
        If (currency = "") Then                                         'Defaults
            currency = "752"
        End If
        Cont_Curr = currency
        Cont_ID = ID

        PIN_MAC = ""
        PINBLOCK = ""
        PINSTR = ""
        PINKEY = ""
        PAN = ""

        PROCESS_CODE = ""

        RawPinData = ""

        Return_Password = ""
        LatestResponseCode = ""
        LatestAuthNumber = ""
        LatestReceiptData = ""

        ' This must return exactly 1. Any other value is returned unchanged and bit 1 is never
        ' set.
        Dim x As Integer = EnterPersonnummer(personnummer)

        If (x <> 1) Then
            Return CStr(x)
        End If

        TransactionStatus = TransactionStatusDefault
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_ACTIVE

        ' Any result other than 1 clears bit 1 again and is returned shifted down by one, e.g. 0
        ' becomes "-1" and -3 becomes "-4".
        x = SetCardNumberManual(cardNumber, validMMYY)

        If (x = 1) Then 'This is the only OK condition
        Else
            TransactionStatus = (TransactionStatus And (Not TransactionStatusEnum.TRANSACTION_ACTIVE))
            Return CStr(x - 1)
        End If

        BankAxeptCard = False
        DoubleDUKPT = False

        Return CStr(1)
    End Function
#End Region

#Region "Gateway actions"
    ''' <summary>
    ''' Skickar capture för en auktoriserad transaktion via https.
    ''' </summary>
    ''' <param name="AuthNo">Auktoriseringsnummer för transaktionen</param>
    ''' <param name="NewAmount">Nytt belopp, utelämnas om beloppet är oförändrat</param>
    ''' <param name="EmployeeNo">Anställningsnummer, kan utelämnas</param>
    ''' <param name="BankRefNbr">Bankens referensnummer, kan utelämnas</param>
    ''' <returns>Svarskod från servern, -1 om AuthNo saknas, -10 vid nätverksfel, -20 vid ogiltigt svar</returns>
    ''' <remarks></remarks>
    Public Function Capture(ByVal AuthNo As String, Optional ByVal NewAmount As String = "", Optional ByVal EmployeeNo As String = "", Optional ByVal BankRefNbr As String = "") As String Implements _P2100.Capture

        Dim args As AuthorizeEventArgs
        Dim eventThread As System.Threading.Thread
        Dim query As String
        Dim webReq As System.Net.HttpWebRequest
        Dim responseCode As String
        Dim parts(6) As String
        Dim response As System.Net.HttpWebResponse = Nothing

        If (AuthNo Is Nothing Or AuthNo = "") Then
            Return CStr(-1)
        End If

        ' Bit 131072 is set while the capture request is in flight and is cleared before every
        ' return below, including the error paths.
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_AUTHORIZE

        Dim errorArgs As AuthorizeEventArgs
        Dim invalidArgs As AuthorizeEventArgs

        ' Optional values are appended only when they are non-empty, so an omitted NewAmount
        ' leaves the amount unchanged on the server.
        query = "?TP700=" & GetTellusPayID() & "&TP370=" & AuthNo & "&TP410=" & GetTerminalID()
        If (NewAmount <> "") Then
            query = query & "&TP40=" & NewAmount
        End If
        If (EmployeeNo <> "") Then
            query = query & "&TP3310=" & EmployeeNo
        End If
        If (BankRefNbr <> "") Then
            query = query & "&TP380=" & BankRefNbr
        End If

        webReq = CType(WebRequest.Create("https://" & GetHost() & "/POS/Change/CaptureNET.asp" & query), HttpWebRequest)
        ' The timeout comes from GetWebTimeout, unlike SettleAll, which uses a fixed value.
        webReq.Timeout = GetWebTimeout()
        NetError = 0
        Try
            response = CType(webReq.GetResponse(), HttpWebResponse)
        Catch excpt As System.Net.WebException
            ' Bit 2048 is set on a network failure and on an unusable response, and it is not
            ' cleared here.
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
            If (Not (excpt.Response Is Nothing)) Then
                Try
                    excpt.Response.Close()
                Catch
                    ';Ta inget hänsyn till eventuella undantag vid stängning av anslutning
                End Try
            End If
            NetError = excpt.Status
            TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_AUTHORIZE)
            errorArgs = New AuthorizeEventArgs(False, "", "", "", "", "", "", "", excpt.Status, excpt.Message)
            eventThread = New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
            ' The event is raised on its own thread, so Capture returns -10 without waiting for
            ' event handlers.
            eventThread.Start(errorArgs)
            Return CStr(-10)
        End Try

        ' The whole reply is read. It is split on commas and its first field is taken as the
        ' response code.
        parts = Split(New System.IO.StreamReader(response.GetResponseStream, System.Text.Encoding.ASCII).ReadToEnd(), ",")
        Try
            response.Close()
        Catch
        End Try

        If (parts.Length < 1) Then
            TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_AUTHORIZE)
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
            invalidArgs = New AuthorizeEventArgs(False, "", "", "", "", "", "", "", -1, "Invalid response! " & Join(parts, ","))
            eventThread = New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
            eventThread.Start(invalidArgs)
            Return CStr(-20)
        End If

        responseCode = parts(0)
        LatestResponseCode = responseCode
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_AUTHORIZE)
        args = New AuthorizeEventArgs(False, responseCode, "", "", "", "", "", "", 0, "")
        eventThread = New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
        eventThread.Start(args)
        Return responseCode
    End Function

    ''' <summary>
    ''' Skickar begäran om avstämning via https.
    ''' Returnerar resultat av avstämningen.
    ''' </summary>
    ''' <returns>Resultat av avstämningen</returns>
    ''' <remarks>-10 vid nätverksfel</remarks>
    Public Function SettleAll() As String Implements _P2100.SettleAll

        Dim Reply As String = ""

        Dim webReq As System.Net.HttpWebRequest
        Dim response As System.Net.HttpWebResponse = Nothing
        Dim netCount As Integer

        webReq = CType(WebRequest.Create("https://" & GetHost() & "/POS/SettleAll/?TP700=" & GetTellusPayID() & "&TP410=" & GetTerminalID()), HttpWebRequest)
        ' Fixed at 2.5 * 60 * 1000 = 150000 ms, i.e. two and a half minutes.
        webReq.Timeout = 2.5 * 60 * 1000
        NetError = 0
        Try
            response = CType(webReq.GetResponse(), HttpWebResponse)
        Catch excpt As System.Net.WebException
            If (Not (excpt.Response Is Nothing)) Then
                Try
                    excpt.Response.Close()
                Catch
                    ';Ta inget hänsyn till eventuella undantag vid stängning av anslutning
                End Try
            End If
            NetError = excpt.Status
            Log("Error when SettleAll invoked: " & excpt.Message)
            Return "-10"
        End Try
        Try
            ' Only the netCount bytes actually read are decoded, so unused buffer bytes do not
            ' reach the reply.
            Dim ba(200) As Byte     'Accept up to 200 bytes in response stream
            netCount = response.GetResponseStream.Read(ba, 0, 200)
            Reply = System.Text.Encoding.ASCII.GetString(ba, 0, netCount)
            ba = Nothing
        Catch excpt As System.Exception
            ' A read failure is only logged. Reply then stays "" and is returned as the result.
            Log("Error when SettleAll invoked: " & excpt.Message)
        End Try
        Try
            response.Close()
        Catch
        End Try
        Log("Settlement: " & Reply)
        Return Reply

    End Function
#End Region

#Region "Offline transaction"
    ''' <summary>
    ''' Skapa krypterad offline-fil med transaktionsdata.
    ''' Belopp måste anges exkl. decimaler.
    ''' </summary>
    ''' <param name="Amount">Transaktionsbelopp, exkl. decimaler</param>
    ''' <param name="Vat">Moms-andel i procent, exkl. decimaler</param>
    ''' <param name="PAN">PAN-data för kort, avläst från terminal</param>
    ''' <param name="ReceiptID">Kvittonummer, kan vara alfanumeriskt</param>
    ''' <param name="BankAuthorizationCode">Numerisk sträng med bankens auktoriseringskod, fylls med inledande nollor till längd 6.</param>
    ''' <param name="CurrencyCode">Utelämna denna parameter eller ange sträng av längd 0 för att få SEK som standard, annars skall valutakoden skickas in (752)</param>
    ''' <param name="Refund">True om köpet skall räknas som retur</param>
    ''' <param name="DirectCapture">Lagras med transaktionen</param>
    ''' <param name="SwedbankCredit">True om transaktionen skall lagras som kredit, endast för vissa kort</param>
    ''' <returns>TransaktionsID om transaktionen lagrades lokalt, tom sträng om filen inte kunde skrivas, annars felkod</returns>
    ''' <remarks></remarks>
    Public Function OfflineTransaction(ByVal Amount As String, ByVal Vat As String, ByVal PAN As String, ByVal ReceiptID As String, ByVal BankAuthorizationCode As String, Optional ByVal CurrencyCode As String = "", Optional ByVal Refund As Boolean = False, Optional ByVal DirectCapture As Boolean = True, Optional ByVal SwedbankCredit As Boolean = False) As String Implements _P2100.OfflineTransaction

        ':-- Lokala variabler
        Dim oDoc As System.Xml.XmlDocument
        Dim nde As System.Xml.XmlElement
        Dim txt As System.Xml.XmlText
        Dim TransactionID As String
        Dim NewTransactionID As String
        Dim strCode As String

        Dim validc As Boolean
        Dim tdate As String
        Dim cc As Integer


        ' The body runs only at security level FULL or OFFLINE, or when PAN starts with "90" and
        ' is longer than 66 characters. Otherwise the result is "-20".
        If (CheckSecurityLevel("FULL") Or CheckSecurityLevel("OFFLINE")) Or (Left(PAN, 2) = "90" And PAN.Length > 66) Then
            If (CurrencyCode = "") Then                                         'Defaults
                CurrencyCode = "752"
            End If
            ' Return codes: "-1" bad amount, vat, currency, receipt or authorization code; "-2"
            ' card or expiry rejected; "-10" card refused by service code or prefix list; "" when
            ' the file could not be written.
            If (Not IsNumeric(Amount)) Then
                Return "-1"         'Error: Invalid amount
            End If
            If (Len(Amount) < 1) Then
                Return "-1"         'Error: Invalid amount
            End If
            If (Not IsNumeric(Vat)) Then
                Return "-1"         'Error: Invalid Vat
            End If
            If (Len(Vat) < 1) Then
                Return "-1"         'Error: Invalid vat
            End If
            If (Len(CurrencyCode) <> 3) Then
                Return "-1"         'Error: Missing currencyCode
            End If
            If (PAN = String.Empty) Then
                Return "-2"         'Error: Missing PAN-number
            End If
            ' Everything before the first "=" is validated as the card number. The four characters
            ' after it are read as MMYY.
            cc = InStr(PAN, "=")
            If (cc = 0) Then
                Return "-2"         'Error: Missing expiry date
            End If

            validc = ValidateCard(Mid$(PAN, 1, cc - 1))
            If (validc = False) Then
                Return "-2"     'Error: Illegal card
            End If

            tdate = Mid$(PAN, cc + 1, 4)
            If (Len(tdate) <> 4) Then
                Return "-2"      'Error: Illegal expiry format
            End If
            ' Only two-digit years are compared. For expiry "0526", a current date in year 26 and
            ' month 06 gives 6 > 5, so the card counts as expired, while any day in month 05
            ' passes.
            If (Val(Format$(Now, "yy")) > Val(Right$(tdate, 2))) Then
                Return "-2"
                'Error: Expired; year of now is beyond year of card expiry
            Else
                If (Val(Format$(Now, "yy")) = Val(Right$(tdate, 2))) Then                 'It is this year
                    If (Val(Format$(Now, "MM")) > Val(Left(tdate, 2))) Then      'It is after expiry month
                        Return "-2"
                        'Error: Expired; month of now is beyond month of card expiry
                    End If
                End If
            End If
            Dim scc As String
            ' These are the three characters that follow the four-digit date. If the second of
            ' them is "2", the transaction is refused with -10.
            scc = Mid$(PAN, cc + 5, 3)
            If (scc <> String.Empty) Then
                If (Mid$(scc, 2, 1) = "2") Then
                    Return CStr(-10)
                End If
            End If

            ' These prefixes are refused with -10, the same code as the service-code check above.
            If ((Left(PAN, 6) = "453904") Or (Left(PAN, 6) = "490929") Or (Left(PAN, 6) = "491000") Or (Left(PAN, 8) = "49100050") Or (Left(PAN, 6) = "491859") Or (Left(PAN, 6) = "589973") Or (Left(PAN, 6) = "676163") Or (Left(PAN, 8) = "67641510") Or (Left(PAN, 8) = "67641520") Or (Left(PAN, 6) = "676442") Or (Left(PAN, 6) = "676682") Or (Left(PAN, 6) = "676940") Or (Left(PAN, 6) = "677333")) Then
                Return CStr(-10)
            End If


            ' These prefixes are rejected with -2, the same code as an invalid card.
            If ((Left(PAN, 6) = "458300") Or (Left(PAN, 6) = "458301") Or (Left(PAN, 6) = "458302") Or (Left(PAN, 6) = "491010") Or (Left(PAN, 6) = "498857") Or (Left(PAN, 6) = "571100") Or (Left(PAN, 6) = "571700") Or (Left(PAN, 6) = "583104") Or (Left(PAN, 6) = "589494") Or (Left(PAN, 7) = "5715008") Or (Left(PAN, 7) = "5718002") Or (Left(PAN, 7) = "5740000") Or (Left(PAN, 7) = "5740002") Or (Left(PAN, 8) = "57130089") Or (Left(PAN, 8) = "57130098") Or (Left(PAN, 8) = "57150079") Or (Left(PAN, 8) = "57180019") Or (Left(PAN, 8) = "57300032") Or (Left(PAN, 8) = "57300033") Or (Left(PAN, 8) = "57500035") Or (Left(PAN, 8) = "57500055") Or (Left(PAN, 8) = "57310072") Or (Left(PAN, 8) = "57600066") Or (Left(PAN, 8) = "57600096") Or (Left(PAN, 8) = "57700007") Or (Left(PAN, 8) = "57700087") Or (Left(PAN, 8) = "97522105") Or (Left(PAN, 8) = "97522106") Or (Left(PAN, 8) = "97522118") Or (Left(PAN, 8) = "97522126") Or (Left(PAN, 8) = "97522266") Or (Left(PAN, 8) = "97522267") Or (Left(PAN, 8) = "97522660")) Then
                Return CStr(-2)
            End If


            ' The receipt and authorization checks come after the card checks, so a bad card is
            ' reported before a missing receipt ID.
            If (Len(ReceiptID) < 1) Then
                Return "-1"     'Error: Invalid receiptID
            End If
            If (Len(BankAuthorizationCode) < 1) Then
                Return "-1"
            End If
            If (Not IsNumeric(BankAuthorizationCode)) Then
                Return "-1"
            End If

            BankAuthorizationCode = Format(BankAuthorizationCode, "000000")
            If (Len(CurrencyCode) < 1) Then
                Return "-1"
            End If

            oDoc = New XmlDocument
            oDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?><Transaction></Transaction>")

            nde = oDoc.DocumentElement
            ' Each field becomes a child element of Transaction in this order: DateTime, TransID,
            ' Amount, Vat, Bonus, CurrCode, PAN, BankAuthNumber, ReceiptNbr, TerminalID pair,
            ' TransactionInfo, DirectCapture, ProcessCode.
            Dim elem As System.Xml.XmlElement = oDoc.CreateElement("DateTime")
            txt = oDoc.CreateTextNode(CStr(Now()))
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            ' An empty or "-1" stored ID restarts numbering, so the first file gets ID 000001.
            If (GetOfflineTransactionID() = String.Empty) Or (GetOfflineTransactionID() = "-1") Then
                SetOfflineTransactionID("000000")
            End If

            ' The pattern pads to at least six digits, e.g. stored "000041" gives "000042". Larger
            ' numbers keep all their digits.
            NewTransactionID = Format(CInt(GetOfflineTransactionID()) + 1, "##000000")
            TransactionID = NewTransactionID
            ' An ID is skipped if either a .off file or its .off.bak copy exists, so a backup also
            ' keeps its number reserved.
            If (File.Exists(GetOfflinePath() & TransactionID & ".off") Or File.Exists(GetOfflinePath() & TransactionID & ".off.bak")) Then
                Dim zz As Long = 0
                While True
                    TransactionID = Format((CLng(TransactionID) + 1), "##000000")
                    If ((File.Exists(GetOfflinePath() & TransactionID & ".off") = False) AndAlso (File.Exists(GetOfflinePath() & TransactionID & ".off.bak") = False)) Then
                        Exit While      'Found not existing transactionID
                    End If
                    zz = zz + 1
                    ' The search gives up after 100,000,000 steps and uses the ID it has reached.
                    If (zz > 99999999) Then
                        Exit While
                    End If
                End While

            End If
            ' The stored counter is moved to the chosen ID before the file is written, so the
            ' number is used up even if encryption fails.
            SetOfflineTransactionID(TransactionID)      'Store the transaction ID
            NewTransactionID = TransactionID
            TransactionID = TransactionID & ".off"
            SetOfflineTransactionID(NewTransactionID)

            elem = oDoc.CreateElement("TransID")
            txt = oDoc.CreateTextNode(NewTransactionID)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("Amount")
            txt = oDoc.CreateTextNode(Amount)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("Vat")
            txt = oDoc.CreateTextNode(Vat)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("Bonus")
            txt = oDoc.CreateTextNode("")
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("CurrCode")
            txt = oDoc.CreateTextNode(CurrencyCode)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("PAN")
            txt = oDoc.CreateTextNode(PAN)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("BankAuthNumber")
            txt = oDoc.CreateTextNode(BankAuthorizationCode)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("ReceiptNbr")
            txt = oDoc.CreateTextNode(ReceiptID)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("TellusPayID")
            txt = oDoc.CreateTextNode(GetTellusPayID())
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("TerminalID")
            txt = oDoc.CreateTextNode(GetTerminalID())
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("TransactionInfo")
            txt = oDoc.CreateTextNode("")
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            elem = oDoc.CreateElement("DirectCapture")
            txt = oDoc.CreateTextNode(CStr(DirectCapture))
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            ' The first two characters carry the refund flag: "20" for refund, "00" for sale.
            If (Refund = True) Then
                strCode = "200000"
            Else
                strCode = "000000"
            End If

            ' For these prefixes the last four characters are replaced, e.g. a refund stored as
            ' credit becomes "203000" and a sale not stored as credit becomes "002000".
            If (Left(PAN, 6) = "458109") Or (Left(PAN, 6) = "458133") Or (Left(PAN, 6) = "586107") Then      'Swedbank process codes
                If (SwedbankCredit = True) Then
                    strCode = Left(strCode, 2) & "3000"
                Else
                    strCode = Left(strCode, 2) & "2000"
                End If
            End If

            elem = oDoc.CreateElement("ProcessCode")
            txt = oDoc.CreateTextNode(strCode)
            nde.AppendChild(elem)
            nde.LastChild.AppendChild(txt)

            oDoc.DocumentElement.InnerXml = nde.InnerXml

            ' The XML is written encrypted under the .off name. The caller gets the bare ID
            ' without the extension.
            If (EncryptDataToFile(oDoc.InnerXml, GetOfflinePath() & TransactionID)) Then
                Return NewTransactionID
            Else
                Return String.Empty
            End If
        Else
            Return CStr(-20)
        End If

    End Function
#End Region

End Class
