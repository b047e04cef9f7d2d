Imports System.Net
Imports System.Windows.Forms

Partial Public Class P2100
    Implements _P2100

    ''' <summary>
    ''' Fetches key identifiers from the host and loads two key sets into the terminal through
    ''' Load_Key_GN and Load_Key_IK. It then always reports the keys now active back to the host. It
    ''' returns 1 when both loads answer "[0n". Failures return -10 (network), -20 (FAIL), -30
    ''' (short DAR reply), -40 (NOTRDY or empty), -70..-75 for the GN load and -50..-60 for the IK
    ''' load.
    ''' </summary>
    Public Function LoadKeys(Optional ByVal ForceLoad As Boolean = False) As Integer Implements _P2100.LoadKeys

        Dim ActKeys As String
        Dim SecID As String
        Dim ErrorCode As String
        Dim SecVer As String
        Dim otfid As String
        Dim sscrid As String
        Dim trsid As String
        Dim ReqString As String
        Dim html As String = ""
        Dim httpReq As HttpWebRequest
        Dim rows() As String
        Dim i As Integer
        Dim ReturnCode As Integer = 1
        Dim StatusCodeGN As String
        Dim StatusCodeIK As String
        Dim lines() As String

        Dim WEBObject As System.Net.WebResponse = Nothing

        HFT_TextTD("", "Please wait...", "")
        Application.DoEvents()

        ' DAR() must yield at least five semicolon-separated fields; field 0 loses its first
        ' character and field 3 is sent as every one of the Ota, Sam, Sscr, Trs and Otf IDs.
        lines = Split(DAR(), ";")
        If lines.Length < 5 Then
            SetText("<datetime>", "Key mapping:", "Inavalid DAR", "reply!", False)
            Return -30
        End If

        ReqString = "https://" & GetHost() & _
        "/POS/PPL/index2.asp?Action=GetKeys&AppID=" & Right(lines(0), Len(lines(0)) - 1) & "&SecID=" & lines(1) & _
        "&SecSN=" & lines(2) & "&SecVer=" & lines(4) & "&OtaID=" & lines(3) & "&SamID=" & lines(3) & "&SscrID=" & lines(3) & "&TrsID=" & lines(3) & "&OtfID=" & lines(3)
        ' Application.DoEvents between the blocking steps lets queued window messages run, so the
        ' "Please wait" text and later messages get painted.
        httpReq = WebRequest.Create(ReqString)
        httpReq.Timeout = GetWebTimeout()
        Application.DoEvents()

        NetError = 0
        Try
            WEBObject = httpReq.GetResponse
        Catch ex As WebException
            ' Only this first request sets AUTHORIZE_NET_FAILURE; a failure of the later Update
            ' request returns -10 without touching TransactionStatus.
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE

            Try
                ' ex.Response can be Nothing, for example on a timeout; the empty Catch swallows
                ' the resulting exception.
                ex.Response.Close()
            Catch
                ' Do nothing
            End Try

            NetError = ex.Status
            SetText("<datetime>", "Key mapping:", "Unable to connect", "to internet!", False)
            ReturnCode = -10
            GoTo EndOfSub
        End Try

        Application.DoEvents()

        ' The whole reply body is read as ASCII before the response is closed.
        html = New System.IO.StreamReader(WEBObject.GetResponseStream, System.Text.Encoding.ASCII).ReadToEnd()

        Try
            WEBObject.Close()
        Catch
            ' Do nothing
        End Try

        Application.DoEvents()

        ' Reply prefixes are checked in order: "FAIL" first, then "NOTRDY" or an empty body; all
        ' other replies are parsed as key data.
        If Left(html, 4) = "FAIL" Then
            SetText("<datetime>", "Key mapping:", "Terminal not", "registered!", False)
            Return -20
        End If

        If Left(html, 6) = "NOTRDY" Or html = "" Then
            SetText("<datetime>", "Talnedor POSiTION", "Key mapping: No", "keys available!", False)
            Return -40
        End If

        ReDim rows(7)
        i = 0

        ' A key reply is comma-separated and must have at least seven fields, because indexes 1 to
        ' 6 are read; field 0 is never used.
        rows = Split(html, ",")
        SecID = rows(1)
        SecVer = rows(2)
        ErrorCode = rows(3)
        otfid = rows(4)
        sscrid = rows(5)
        trsid = rows(6)
        Application.DoEvents()

        HFT_TextTD("Talnedor POSiTION", "Key mapping in", "progress...")
        Application.DoEvents()
        ' Both loads run before either result is checked, so the IK load is attempted even when
        ' the GN load fails.
        StatusCodeGN = Load_Key_GN(SecID, SecVer)
        StatusCodeIK = Load_Key_IK(otfid, sscrid, trsid)

        ' Any GN reply other than "[0n" is compared against the numeric cases. For example, a
        ' reply of "63" gives -72, and an unmatched value gives -75. The raw reply is kept in
        ' StatusCodeGN for the Update request.
        If StatusCodeGN <> "[0n" Then
            Select Case StatusCodeGN
                Case -10
                    ReturnCode = -70
                Case -20
                    ReturnCode = -71
                Case 63
                    ReturnCode = -72
                Case 64
                    ReturnCode = -73
                Case 72
                    ReturnCode = -74
                Case Else
                    ReturnCode = -75
            End Select
        Else
            StatusCodeGN = "OK"
        End If

        If StatusCodeGN <> "OK" Then
            ' With ForceLoad, a GN failure skips the IK mapping, so StatusCodeIK goes to the host
            ' unchanged and ReturnCode keeps the GN code.
            If ForceLoad = True Then GoTo PreAllEnd
            i = 1
        End If

        ' The IK mapping runs after the GN mapping, so when both fail the IK code overwrites the
        ' GN code in ReturnCode; for example, GN "63" and IK "60" return -54.
        If StatusCodeIK <> "[0n" Then
            Select Case StatusCodeIK
                Case -10
                    ReturnCode = -51
                Case -20
                    ReturnCode = -52
                Case -30
                    ReturnCode = -53
                Case 60
                    ReturnCode = -54
                Case 63
                    ReturnCode = -55
                Case 74
                    ReturnCode = -56
                Case 67
                    ReturnCode = -57
                Case 68
                    ReturnCode = -58
                Case 72
                    ReturnCode = -59
                Case 79
                    ReturnCode = -60
                Case Else
                    ReturnCode = -50
            End Select
        Else
            StatusCodeIK = "OK"
        End If

' Both success and failure paths reach this point, so the host always learns the terminal's key
' state unless the first request failed.
PreAllEnd:

        ' Transfer the mapped key serie to the backend system, even if an error has ocurred!
        ' This is done to be able to set which keys are loaded into the terminal, if restart or timeout occurs.
        ActKeys = CheckKeys()
        ' StatusCodeGN and StatusCodeIK are sent as "OK" on success, or as the raw terminal
        ' replies otherwise; ActKeys is the unparsed reply from CheckKeys.
        ReqString = "https://" & GetHost() & _
            "/POS/PPL/?Action=Update&ActiveKeys=" & ActKeys & "&SvarGN=" & StatusCodeGN & _
            "&SecSN=" & lines(2) & "&SvarIK=" & StatusCodeIK

        httpReq = WebRequest.Create(ReqString)
        httpReq.Timeout = GetWebTimeout()
        Application.DoEvents()

        NetError = 0
        Try
            WEBObject = httpReq.GetResponse
        Catch ex As WebException

            Try
                ex.Response.Close()
            Catch
                ' Do nothing
            End Try

            NetError = ex.Status
            SetText("<datetime>", "Key mapping:", "Unable to connect", "to internet!", False)
            ReturnCode = -10
            GoTo EndOfSub
        End Try

        Try
            ' The Update reply body is not read; only the request's success matters.
            WEBObject.Close()
        Catch
            ' Do nothing
        End Try

        Application.DoEvents()

        SetText("<datetime>", "Talnedor POSiTION", "Key mapping done", "", False)
        ' ReturnCode is still 1 here only when neither mapping changed it.
        Return ReturnCode

EndOfSub:


        Return ReturnCode


    End Function

    '*******************************************************************
    Public Function GetTransactionResponseCode() As String Implements _P2100.GetTransactionResponseCode

        ' VoidTransaction stores the first field of its reply here.
        Return LatestResponseCode

    End Function

    '*******************************************************************
    Public Function GetTransactionAuthorizationNumber() As String Implements _P2100.GetTransactionAuthorizationNumber

        ' Returns LatestAuthNumber exactly as stored; this method does not change it.
        Return LatestAuthNumber

    End Function

    '*******************************************************************
    Public Function EnterPersonnummer(ByVal personnummer As String) As Integer Implements _P2100.EnterPersonnummer

        ' Validates either a 10-digit number with a mod-10 check or an 11-digit number with two
        ' mod-11 check digits. It stores the cleaned number in PersNo and clears
        ' WAITING_FOR_PERSNO only on success. Results are 1 OK, -10 too short, -20 longer than 11,
        ' -30 non-numeric, -40 bad check digits and -1 on any exception.
        Dim r As Integer
        Dim c10A, c10B, chk10A, chk10B, c As Integer
        Dim a, b, k1a, k2a, k1b, k2b, d, i As Integer



        ' PersNo is cleared first, so any failed entry leaves no earlier number behind.
        PersNo = ""
        Try
            ' Dashes, dots and spaces are removed before the length checks, so "123456-7897"
            ' counts as 10 digits.
            personnummer = Replace(personnummer, "-", "")
            personnummer = Replace(personnummer, ".", "")
            personnummer = Replace(personnummer, " ", "")

            ' IsNumeric runs before any digit parsing, so later Convert.ToInt32 and Val calls see
            ' only numeric text.
            If Not IsNumeric(personnummer) Then
                r = -30
                GoTo EndOfSub
            End If

            If Len(personnummer) < 10 Then
                r = -10
                GoTo EndOfSub
            End If

            ' The 11-digit form has two check digits: positions 10 and 11 are checked against
            ' weighted sums of the preceding digits.
            If Len(personnummer) = 11 Then 'Company nummer osv.

                k1a = Convert.ToInt32(Mid(personnummer, 1, 1))
                k2a = Convert.ToInt32(Mid(personnummer, 2, 1))
                b = Convert.ToInt32(Mid(personnummer, 3, 1))
                i = Convert.ToInt32(Mid(personnummer, 4, 1))
                c = Convert.ToInt32(Mid(personnummer, 5, 1))
                d = Convert.ToInt32(Mid(personnummer, 6, 1))
                k1b = Convert.ToInt32(Mid(personnummer, 7, 1))
                k2b = Convert.ToInt32(Mid(personnummer, 8, 1))
                a = Convert.ToInt32(Mid(personnummer, 9, 1))
                chk10A = Convert.ToInt32(Mid(personnummer, 10, 1))
                chk10B = Convert.ToInt32(Mid(personnummer, 11, 1))

                'Skapa kontrollsiffror
                c10A = 11 - ((3 * k1a + 7 * k2a + 6 * b + 1 * i + 8 * c + 9 * d + 4 * k1b + 5 * k2b + 2 * a) Mod 11)
                ' The second check digit also weights the first check digit by 2, so it depends on
                ' it.
                c10B = 11 - ((5 * k1a + 4 * k2a + 3 * b + 2 * i + 7 * c + 6 * d + 5 * k1b + 4 * k2b + 3 * a + 2 * chk10A) Mod 11)

                ' A result of 11 (sum divisible by 11) maps to 0; a result of 10 can never equal a
                ' single digit, so such numbers are always rejected.
                If c10A = 11 Then c10A = 0
                If c10B = 11 Then c10B = 0

                'Kontrollera formatering
                If chk10A = c10A And chk10B = c10B Then
                    PersNo = personnummer
                    TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_PERSNO)
                    r = 1
                    GoTo EndOfSub

                End If
                r = -40

                GoTo EndOfSub


            End If


            ' This is a Luhn check over the first nine digits. Even indexes 0, 2, 4, 6 and 8 are
            ' doubled, and the digits of the product are summed when it exceeds 9. Odd indexes 1,
            ' 3, 5 and 7 are added as they are.
            If Len(personnummer) = 10 Then 'Personnummer
                Dim z As Integer = 0
                Dim intHelp As Integer
                For intHelp = 0 To 8 Step 2
                    b = Val(personnummer(intHelp)) * 2
                    If b > 9 Then
                        ' A doubled value of 10 to 18 adds 1 plus its last digit; for example, 7
                        ' doubled is 14, which adds 5.
                        z = z + 1 + (b Mod 10)
                    Else
                        z = z + b
                    End If
                    ' Index 9 is the check digit itself, so it is not added to the sum.
                    If intHelp <> 8 Then
                        z = z + Val(personnummer(intHelp + 1))
                    End If
                Next
                ' Worked example "1234567897": doubled digits contribute 2+6+1+5+9=23 and odd
                ' digits 2+4+6+8=20. That gives z=43, 43 mod 10=3 and 10-3=7, which matches the
                ' last digit.
                z = z Mod 10
                If z <> 0 Then z = 10 - z
                If Val(personnummer(9)) = z Then
                    PersNo = personnummer
                    TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_PERSNO)
                    r = 1
                    GoTo EndOfSub

                End If
                r = -40

                GoTo EndOfSub


            End If

            ' Only lengths 10 and 11 are accepted; any longer numeric input ends here.
            r = -20

        Catch ex As Exception
            r = -1
        End Try

EndOfSub:

        Return r

    End Function

    ''' <summary>
    ''' Stores the sale amount, VAT and currency for the current transaction and returns 1, or -1
    ''' when amount or VAT is empty.
    ''' </summary>
    Public Function EnterAmount(ByVal amount As String, ByVal vat As String, Optional ByVal currency As String = "") As Integer Implements _P2100.EnterAmount
        Dim ReturnCode As Integer

        If amount <> "" And vat <> "" Then

            ' Both comma and dot are removed, so "1.234,50" becomes "123450".
            amount = Replace(amount, ",", "")
            amount = Replace(amount, ".", "")

            If Len(vat) > 0 Then
                vat = Replace(vat, ",", "")
                vat = Replace(vat, ".", "")
            Else
                vat = "0"
            End If

            Cont_Amount = amount
            Cont_Moms = vat

            ' Only a three-character currency replaces the stored one. Otherwise an existing
            ' three-character value is kept, and "752" is set only when none is present.
            If currency.Length = 3 Then
                Cont_Curr = currency
            Else
                If Len(Cont_Curr) <> 3 Then
                    Cont_Curr = "752"
                End If
            End If

            ' While the amount timer runs, an unmanaged transaction re-requests the amount display
            ' instead of clearing WAITING_FOR_AMOUNT.
            If AMTtimerRunning Then
                If Not ManagedTransaction Then HFT_Amount_Request("", "")
            Else
                TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_AMOUNT)
            End If

            ReturnCode = 1
        Else
            ReturnCode = -1
        End If

        Return ReturnCode

    End Function

    ''' <summary>
    ''' Adds a cashback amount by changing the second digit of PROCESS_CODE to 9. It returns -1 when
    ''' the process code starts with 2, -2 for non-numeric input, -3 for more than 12 characters and
    ''' 1 on success.
    ''' </summary>
    Public Function EnterCashbackAmount(ByVal CashbackAmount As String) As Integer Implements _P2100.EnterCashbackAmount

        'First check if 20 transaction type
        If Left(PROCESS_CODE, 1) = "2" Then
            'Cashback with refund not allowed
            Return -1
        End If

        If IsNumeric(CashbackAmount) Then

            If Len(CashbackAmount) > 12 Then
                Return -3
            End If

            Cont_CashbackAmount = CashbackAmount

            ' Keeps the first and last four characters of the process code; for example, "000000"
            ' becomes "090000".
            PROCESS_CODE = Left(PROCESS_CODE, 1) + "9" + Right(PROCESS_CODE, 4)


            'This requested amount in a not managed transaction
            If AMTtimerRunning AndAlso Not ManagedTransaction Then
                HFT_Amount_Request("", "")
            End If

            Return 1
        End If

        Return -2

    End Function


    ''' <summary>
    ''' Sends an ESC "n" command to the terminal after the supervisor password matches. It returns 1
    ''' when the stripped reply is "[0n", -1 for any other reply and -10 for a wrong password.
    ''' </summary>
    Public Function DelKey(ByVal password As String) As Integer Implements _P2100.DelKey

        Dim reply As String
        Dim msg As String
        Dim length As Integer = 0, ReturnCode As Integer = 0
        ' The prefilled string gives PS101WriteReadString a buffer to write into; only the first
        ' length characters are reply data.
        Dim buffer As String = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;" & _
    ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;" & _
    ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"

        reply = ""

        If password <> GetSupervisorPass() Then
            Return -10
        End If

        msg = Chr(27) & "n"
        length = PS101WriteReadString(msg, Len(msg), buffer, 200, 800)

        If length > 0 Then
            reply = Left(buffer, length)
        Else
            reply = ""
        End If
        ' NUL and ESC characters are stripped before the reply is compared with "[0n".
        reply = StripNulAndEsc(reply)

        If reply = "[0n" Then
            ReturnCode = 1
        Else
            ReturnCode = -1
        End If

        Return ReturnCode

    End Function

    ''' <summary>
    ''' Sends ESC "I" and returns the raw reply; it returns an empty string when nothing is read.
    ''' LoadKeys forwards this value unchanged as ActiveKeys.
    ''' </summary>
    Public Function CheckKeys() As String Implements _P2100.CheckKeys

        Dim msg As String
        Dim length As Integer = 0
        Dim reply As String
        Dim buffer As String = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;" & _
    ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;" & _
    ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"

        reply = ""

        msg = Chr(27) & "I"
        length = PS101WriteReadString(msg, Len(msg), buffer, 200, 800)

        If length > 0 Then
            reply = Left(buffer, length)
        Else
            reply = ""
        End If

        ' Unlike DelKey, this reply is not passed through StripNulAndEsc.
        Return reply

    End Function


    ''' <summary>
    ''' Passes every argument unchanged to Refund.
    ''' </summary>
    Public Function Chargeback(ByVal password As String, ByVal amount As String, ByVal vat As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As Integer Implements _P2100.Chargeback
        Return Refund(password, amount, vat, cardNumber, validMMYY, ID, currency, DirectCapture)
    End Function

    ''' <summary>
    ''' Resets all transaction state for a refund and sets PROCESS_CODE to "200000", which makes
    ''' EnterCashbackAmount refuse cashback. It marks the transaction active and sets the card
    ''' either directly or through SetCardNumberManual. A missing or shorter-than-four-character
    ''' password returns -1.
    ''' </summary>
    Public Function Refund(ByVal password As String, ByVal amount As String, ByVal vat As String, ByVal cardNumber As String, ByVal validMMYY As String, ByVal ID As String, Optional ByVal currency As String = "", Optional ByVal DirectCapture As Boolean = True) As Integer Implements _P2100.Refund
        Dim ReturnCode As Integer

        If password = "" Or password Is Nothing Then Return -1

        If Len(password) < 4 Then Return -1

        Return_Password = password

        'To be able to do a normal Refund in managed mode
        ManagedTransaction = True
        If Not ManagedTransaction Then
            CancelTransaction()
        Else
            CancelManagedTransaction()
        End If

        ' Clears every field the previous transaction may have left: PIN data, amounts, cashback
        ' and PAN.
        PIN = False

        Cont = ""
        Tim = 0
        Cont_Type = ""
        Cont_Amount = amount
        Cont_CashbackAmount = String.Empty
        Cont_Moms = vat
        Cont_AmountX = ""

        If currency = "" Then
            'We use Svensk krona = 752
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
        RawPinData = ""
        ' Status is reset to the default before the active bit is added, so flags from earlier
        ' transactions do not carry over.
        TransactionStatus = TransactionStatusDefault
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_ACTIVE


        ' "AUTH" or "-1" bypasses manual card entry; the card number gets a "=9999" suffix in PAN
        ' and the method returns 1.
        If validMMYY = "AUTH" Or validMMYY = "-1" Then
            PAN = cardNumber & "=9999"
            ReturnCode = 1
        Else
            ReturnCode = SetCardNumberManual(cardNumber, validMMYY)
            If ReturnCode <> 1 Then

                TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.TRANSACTION_ACTIVE)

                ' Manual-entry failures are shifted down by one so they cannot collide with this
                ' method's own -1; for example, 0 becomes -1 and -1 becomes -2.
                ReturnCode = ReturnCode - 1

            End If
        End If

        Return ReturnCode

    End Function

    ''' <summary>
    ''' Sends a reversal for AuthNo to the host and returns the reply's first field as the response
    ''' code. It returns "-1" for a missing AuthNo and "-10" when the request fails. Each outcome
    ''' also raises the authorize event on a new thread, so the method does not wait for handlers.
    ''' </summary>
    Public Function VoidTransaction(ByVal AuthNo As String, Optional ByVal startRow0 As String = "", _
                                    Optional ByVal startRow1 As String = "", _
                                    Optional ByVal startRow2 As String = "", _
                                    Optional ByVal startRow3 As String = "") As String Implements _P2100.VoidTransaction

        Dim msgA As String = ""
        Dim httpReq As HttpWebRequest
        Dim lines(6) As String

        Dim WEBObject As System.Net.HttpWebResponse = Nothing

        If AuthNo Is Nothing Or AuthNo = "" Then Return -1

        ' WAITING_FOR_AUTHORIZE is cleared on every path that returns after this point.
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_AUTHORIZE

        msgA = "/?TP700=" & GetTellusPayID() & _
            "&TP370=" & AuthNo

        ' Custom display text is used only when all four rows are non-empty; otherwise a fixed
        ' message is shown in the terminal language, where 0 selects the Swedish text.
        If startRow0 <> "" And startRow1 <> "" And startRow2 <> "" And startRow3 <> "" Then
            SetText(BuildDisplayText(startRow0, startRow1, startRow2, startRow3), 0, False)
        Else
            If GetTerminalLanguage() = 0 Then
                HFT_TextTD("", "Kontaktar bank...", "")
            Else
                HFT_TextTD("", "Acquiring bank...", "")
            End If
        End If

        httpReq = WebRequest.Create("https://" & GetHost() & "/POS/reversal" & msgA)
        httpReq.Timeout = GetWebTimeout()
        Dim returnCode As String

        NetError = 0
        Try
            WEBObject = httpReq.GetResponse
        Catch ex As WebException
            ' On failure the event carries the WebException status and message, and the "No
            ' contact" text appears only for unmanaged transactions.
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE

            If Not ManagedTransaction Then
                If GetTerminalLanguage() = 0 Then
                    HFT_TextTD("", "Ingen kontakt!", "")
                Else
                    HFT_TextTD("", "No contact!", "")
                End If
            End If

            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                    ' Do nothing
                End Try
            End If

            NetError = ex.Status
            TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_AUTHORIZE)
            Dim e As New AuthorizeEventArgs(False, "", "", "", "", "", "", "", ex.Status, ex.Message)
            Dim aTh As System.Threading.Thread
            aTh = New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
            aTh.Start(e)
            Return -10
        End Try

        ' The reply is split on commas, and only field 0 is used.
        lines = Split(New System.IO.StreamReader(WEBObject.GetResponseStream, System.Text.Encoding.ASCII).ReadToEnd(), ",")


        Try
            WEBObject.Close()
        Catch
            ' Do nothing
        End Try

        If lines.Length < 1 Then
            TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_AUTHORIZE)
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
            Dim e As New AuthorizeEventArgs(False, "", "", "", "", "", "", "", -1, "Invalid response! " + Join(lines, ","))
            Dim aTh As System.Threading.Thread
            aTh = New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
            aTh.Start(e)
            Return -20
        End If

        returnCode = lines(0)
        LatestResponseCode = returnCode
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.WAITING_FOR_AUTHORIZE)
        ' The event is raised with success False even on a reply; the reply code travels as its
        ' second argument.
        Dim ee As New AuthorizeEventArgs(False, returnCode, "", "", "", "", "", "", 0, "")
        Dim aaThr As System.Threading.Thread
        aaThr = New System.Threading.Thread(AddressOf RaiseAuthorizeEvent)
        aaThr.Start(ee)
        ' The string reply is returned as is, while the earlier integer results become "-1", "-10"
        ' or "-20" through the String return type.
        Return returnCode

    End Function

    ''' <summary>
    ''' Queries the host's maintenance status and always returns four comma-joined fields. Any
    ''' request failure returns "0,,," and sets AUTHORIZE_NET_FAILURE.
    ''' </summary>
    Public Function CheckTalnedorMaintenance() As String Implements _P2100.CheckTalnedorMaintenance

        Dim msgA As String = ""
        Dim httpReq As HttpWebRequest
        Dim returnCode As Integer = -1
        Dim lines(6) As String
        Dim POSiTION_inMAINTENANCE As String = ""
        Dim POSiTION_countDESCRIPTION As String = ""
        Dim POSiTION_smallDESCRIPTION As String = ""
        Dim POSiTION_largeDESCRIPTION As String = ""


        Dim WEBObject As System.Net.HttpWebResponse = Nothing

        msgA = "/POS/Maintenance"


        httpReq = WebRequest.Create("https://" & GetHost() & msgA)
        httpReq.Timeout = GetWebTimeout()

        NetError = 0
        ' The network-failure bit is cleared before the request, so it reflects only this call's
        ' outcome.
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.AUTHORIZE_NET_FAILURE)

        Try
            WEBObject = httpReq.GetResponse
        Catch ex As WebException
            NetError = ex.Status
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE

            If Not ex.Response Is Nothing Then
                Try
                    ex.Response.Close()
                Catch
                    ' Do nothing
                End Try
            End If

            Return ("0,,,")

        Catch ex As Exception
            NetError = -1
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE

            If Not WEBObject Is Nothing Then
                Try
                    WEBObject.Close()
                Catch
                    ' Do nothing
                End Try
            End If

            Return ("0,,,")

        End Try

        lines = Split(New System.IO.StreamReader(WEBObject.GetResponseStream, System.Text.Encoding.ASCII).ReadToEnd(), ",")

        Try
            WEBObject.Close()
        Catch
            ' Do nothing
        End Try


        ' Fewer than two fields give "0" with empty descriptions; each Try keeps a missing field
        ' empty, so the reply "1,2" returns "1,2,,".
        If lines.Length > 1 Then
            Try
                POSiTION_inMAINTENANCE = lines(0)
            Catch
                POSiTION_inMAINTENANCE = "0"
            End Try
            Try
                POSiTION_countDESCRIPTION = lines(1)
            Catch
            End Try
            Try
                POSiTION_smallDESCRIPTION = lines(2)
            Catch
            End Try
            Try
                POSiTION_largeDESCRIPTION = lines(3)
            Catch
            End Try
        Else
            POSiTION_inMAINTENANCE = "0"
        End If

        Return (POSiTION_inMAINTENANCE & "," & POSiTION_countDESCRIPTION & "," & POSiTION_smallDESCRIPTION & "," & POSiTION_largeDESCRIPTION)

    End Function

    Public Function GetReceiptData() As String Implements _P2100.GetReceiptData
        ' Returns LatestReceiptData exactly as stored; this method does not change it.
        Return LatestReceiptData
    End Function

    ''' <summary>
    ''' Shared across all instances; GetReceiptDelimiterToken exposes it as ",".
    ''' </summary>
    Protected Shared ReceiptDelimiterToken As String = ","

    Public Function GetReceiptDelimiterToken() As String Implements _P2100.GetReceiptDelimiterToken
        Return ReceiptDelimiterToken
    End Function


    ''' <summary>
    ''' Each row goes through ParseDisplayText, and the results are joined with no separator between
    ''' rows.
    ''' </summary>
    Private Function BuildDisplayText(ByVal row0 As String, ByVal row1 As String, ByVal row2 As String, ByVal row3 As String) As String
        row0 = ParseDisplayText(row0)
        row1 = ParseDisplayText(row1)
        row2 = ParseDisplayText(row2)
        row3 = ParseDisplayText(row3)

        Return row0 + row1 + row2 + row3
    End Function

    ''' <summary>
    ''' Replaces the three placeholders using the format constants; DateTime.Now is read separately
    ''' for each one.
    ''' </summary>
    Private Function ReplaceDateTime(ByVal text As String) As String

        text = Replace(text, "<datetime>", Format(DateTime.Now, DATE_TIME_FORMAT_STRING))
        text = Replace(text, "<date>", Format(DateTime.Now, DATE_FORMAT_STRING))
        text = Replace(text, "<time>", Format(DateTime.Now, TIME_FORMAT_STRING))

        Return text

    End Function

End Class
