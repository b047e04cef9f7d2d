' Polls the card reader in an endless loop and sorts each read into one of five kinds: a key
' press, a "P72" message, an invalid swipe, a rejected card or an accepted card. Each kind is
' reported by raising a card-drawn event on a new thread. The outcome is carried in shared state:
' the TransactionStatus bitmap, PAN and PROCESS_CODE, which the rejection and acceptance branches
' update before raising the event. When ManagedTransaction is False, the class also drives the
' terminal display itself through the routines below, which build escape-coded message buffers and
' send them with PS101WriteString. HFT_FSB_Konto_Cred also starts the FSB timer thread. The loop
' ends only by a jump to StopCheckingForCard, a thread abort or an uncaught exception.
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports DevPower.Net.Ftp

Partial Public Class P2100


#Region "VAC framework function calls"

    ' Transaction Status bitmap, flags are toggled with Or and And Not
    Protected Enum _Res
        ''' <summary>
        ''' The first six members alias TransactionStatusEnum values, so a _Res value can be
        ''' combined or tested against TransactionStatus with the same Or / And Not operations.
        ''' </summary>
        wait_cr = TransactionStatusEnum.TRANSACTION_ACTIVE
        start_FSBTimer = TransactionStatusEnum.WAITING_FOR_FSB
        Start_Amount_Timer = TransactionStatusEnum.WAITING_FOR_AMOUNT
        PIN_OK = TransactionStatusEnum.PIN_ENTERED
        PIN_NOK = TransactionStatusEnum.NO_PIN
        Aborted_by_customer = TransactionStatusEnum.ABORT_BY_CUSTOMER
        ''' <summary>
        ''' Each of these four extra flags is a single bit, from &amp;H200000 doubling up to
        ''' &amp;H1000000, so any of them can be set or cleared alone.
        ''' </summary>
        wait_CardRemove = &H200000
        Timeout_after_DebitCredit_answer = &H400000
        Timeout_after_PIN_entered = &H800000
        AMT_timer_reached_the_end = &H1000000
    End Enum

    ''' <summary>
    ''' Error results are negative, matching the convention used below where a negative count from
    ''' the reader means no usable read.
    ''' </summary>
    Protected Enum _Err
        E_NotRespondCardReader = -14
        TE_Time_out_after_PIN_entered = -15
        E_CPS_connection_Lost = -16
    End Enum

#End Region

#Region "vac Framework credit card timer that reads from the toc reader port"
    ''' <summary>
    ''' Runs as a polling loop built from GoTo labels instead of a timer callback:
    ''' StartCheckingForCard reads once, WaitForNextRead sleeps and jumps back, and
    ''' StopCheckingForCard ends the method. Each branch that reports something builds
    ''' CardDrawnEventArgs and hands them to RaiseCardDrawnEvent on a fresh thread, so event
    ''' handlers run concurrently with this loop and with one another.
    ''' </summary>
    Private Sub CCtimer_Timer()
        Dim CardDrawer As Thread

        Try
            ' Set once before the loop; it is cleared again by the acceptance branches and by both
            ' exit paths.
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_CARD

            'Start looking for card...
StartCheckingForCard:

            ' Give system resources to vac framework
            Application.DoEvents()
            ' The buffer is pre-filled to a fixed length so the native read has room to write into
            ' it; only the first nCount characters are treated as data afterwards.
            Dim szInBuffer As String = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
            ' Reads up to 200 characters; the third argument is passed through to the reader call
            ' as given. A negative return means nothing usable was read.
            Dim nCount As Long = PS101ReadString(szInBuffer, 200, 50)
            ' A failed read is not an error here; the loop just sleeps and polls again.
            If nCount < 0 Then
                GoTo WaitForNextRead

            Else
                ' If FSB menu is displayed then do nothing

                If Left(szInBuffer, 1) = "[" Then
                    ' A read starting with "[" is ignored and polling continues.
                    GoTo WaitForNextRead
                ElseIf Asc(Left(szInBuffer, 1)) = 0 Then
                    ' A leading null character means the buffer holds no real data, so the read is
                    ' skipped.
                    GoTo WaitForNextRead
                    ' Check for pressed keys
                ElseIf Asc(Left(szInBuffer, 1)) = 48 Or Left(szInBuffer, 2) = "1B" Or Asc(Left(szInBuffer, 1)) = 27 Then
                    ' Start new transaction first:
                    If Not ManagedTransaction Then HFT_RestartCard()

                    ' This is the key-press branch. A first character "0" (Asc 48), a first
                    ' character ESC (Asc 27) or a leading "1B" all take it. The raw text is passed
                    ' on with only the last flag True. Polling always continues afterwards,
                    ' whatever ManagedTransaction is.
                    Dim CardDrawnEvent As New CardDrawnEventArgs(Left(szInBuffer, CInt(nCount)), PROCESS_CODE, False, False, False, True)
                    CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                    CardDrawer.Start(CardDrawnEvent)
                    GoTo WaitForNextRead
                ElseIf InStr(szInBuffer, "P72") <> 0 Then
                    ' Start new transaction first:
                    If Not ManagedTransaction Then HFT_RestartCard()

                    ' A "P72" anywhere in the buffer is reported like a key press. Unlike the
                    ' key-press branch, it ends the loop when ManagedTransaction is True.
                    Dim CardDrawnEvent As New CardDrawnEventArgs(Left(szInBuffer, CInt(nCount)), PROCESS_CODE, False, False, False, True)
                    CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                    CardDrawer.Start(CardDrawnEvent)
                    If Not ManagedTransaction Then
                        GoTo WaitForNextRead
                    End If
                    GoTo StopCheckingForCard
                Else
                    ' Anything else is treated as card track data. It is cut to the length
                    ' actually read.
                    PAN = Left(szInBuffer, CInt(nCount))

                    ' Chr(28) separates fields in the reader output.
                    Dim sPAN As String() = PAN.Split(Chr(28))

                    If sPAN.Length = 2 Then
                        ' Only when there are exactly two fields is the first one kept. Its
                        ' leading character is dropped and nulls are removed, so "X1234=5678" +
                        ' Chr(28) + "abc" becomes "1234=5678". With one field or three or more,
                        ' the else branch below keeps the whole text minus its first character,
                        ' separators included.
                        PAN = Right(sPAN(0), Len(sPAN(0)) - 1)
                        PAN = Replace(PAN, vbNullChar, "")
                    Else
                        ' Strip the unwanted Chr(0) character from track2 data
                        PAN = Right(PAN, Len(PAN) - 1)
                        PAN = Replace(PAN, vbNullChar, "")
                    End If
                    ' The flag is cleared before the card is judged, so a rejection left over from
                    ' an earlier swipe does not carry into this one.
                    TransactionStatus = TransactionStatus And Not TransactionStatusEnum.NOT_CREDITCARD

                    ' Check if card is invalid
                    If InStr(PAN, "=") = 0 Then
                        ' Start new transaction first:
                        If Not ManagedTransaction Then HFT_StartCardCardFail()
                        ' Data without "=" counts as unreadable. Here the stripped PAN itself is
                        ' reported, not GetCardData(), with all four booleans False.
                        Dim CardDrawnEvent As New CardDrawnEventArgs(PAN, PROCESS_CODE, False, False, False, False)
                        CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                        CardDrawer.Start(CardDrawnEvent)

                        ' When unmanaged, the card is marked NOT_CREDITCARD after the event
                        ' starts. Control then drops out of the If chain into WaitForNextRead, so
                        ' the reader keeps polling. When managed, the loop stops.
                        If Not ManagedTransaction Then
                            TransactionStatus = TransactionStatus Or TransactionStatusEnum.NOT_CREDITCARD
                        Else
                            GoTo StopCheckingForCard
                        End If
                    Else
                        'store pan for visa electron / maestro cards
                        If Not BankAxeptCard Then

                            ' The text before "=" becomes RawPan. The 5th, 6th and 7th characters
                            ' after "=" are picked out as single digits. For example, with
                            ' "2512101" after "=", Exp is "1", ServiceCode is "0" and PinVerify is
                            ' "1".
                            Dim SplitPan As Object = Split(PAN, "=")
                            Dim RawPan As String = SplitPan(0)
                            ' Mid returns an empty string when the part after "=" is shorter than
                            ' the position, so no Case below matches and the defaults just set
                            ' above stay in force.
                            Dim Exp As String = Mid(SplitPan(1), 5, 1)
                            Dim ServiceCode As String = Mid(SplitPan(1), 6, 1)
                            Dim PinVerify As String = Mid(SplitPan(1), 7, 1)

                            ' ONLINE_AUTHORIZATION is reset first. As a result, only ServiceCode
                            ' "2" leaves it set, and every other value leaves it clear.
                            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.ONLINE_AUTHORIZATION

                            Select Case ServiceCode
                                Case "0" ' Unconditional cash; normal level
                                    TransactionStatus = TransactionStatus And Not TransactionStatusEnum.ONLINE_AUTHORIZATION
                                Case "2" ' Goods and services only (no cash w/o PIN)
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.ONLINE_AUTHORIZATION
                            End Select

                            ' Both PIN-related flags are reset before the PinVerify switch, so
                            ' each swipe starts from the same baseline. A digit with no Case, such
                            ' as "4", "8" or "9", leaves both cleared.
                            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.CASH_WITHDRAWAL_NOT_ALLOWED

                            ' Default to check any PIN
                            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.REQUIRE_PIN
                            ' VB Select Case does not fall through. Case "1" therefore changes
                            ' nothing, and Case "2" sets only CASH_WITHDRAWAL_NOT_ALLOWED. The
                            ' flags each case sets are what the code does, whatever the case
                            ' comments say.
                            Select Case PinVerify

                                Case "0" '  No PIN
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.REQUIRE_PIN

                                ' This case is intentionally empty; without fall-through, "1"
                                ' keeps the cleared baseline.
                                Case "1" '  No restriction
                                Case "2" ' Only check if PIN is not blank
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.CASH_WITHDRAWAL_NOT_ALLOWED

                                Case "3" ' Detect PIN entry error if PIN is blank, no retry, transaction denied
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.NOT_CREDITCARD
                                    ' Start new transaction first:
                                    If Not ManagedTransaction Then HFT_StartCardCardFail()

                                    ' PinVerify "3" rejects the card outright before any prefix
                                    ' check. GetCardData() supplies the reported data, and every
                                    ' boolean is False.
                                    Dim CardDrawnEvent As New CardDrawnEventArgs(GetCardData(), PROCESS_CODE, False, False, False, False)
                                    CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                                    CardDrawer.Start(CardDrawnEvent)

                                    If Not ManagedTransaction Then
                                        GoTo WaitForNextRead
                                    End If
                                    GoTo StopCheckingForCard

                                Case "5" ' PIN not required. No retries
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.CASH_WITHDRAWAL_NOT_ALLOWED
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.REQUIRE_PIN

                                Case "6" 'As "3", but allow PIN entry attempts (e.g., at a POS terminal)
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.REQUIRE_PIN
                                Case "7" ' PIN not required. If PIN entered, retries allowed (!)
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.CASH_WITHDRAWAL_NOT_ALLOWED
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.REQUIRE_PIN
                            End Select

                            ' The card number is checked against fixed lists of prefixes of 6,
                            ' then 7, then 8 digits. The 6- and 7-digit switches have no Case
                            ' Else, so a card that matches neither falls through to the 8-digit
                            ' switch. That switch holds the only acceptance path.
                            Select Case Left(RawPan, 6)

                                ' A match in any prefix list rejects the card the same way as
                                ' PinVerify "3". When unmanaged, polling continues; when managed,
                                ' the loop stops.
                                Case "458300", "458301", "458302", "491010", "498857", "571100", "571700", "583104", "589494"
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.NOT_CREDITCARD
                                    ' Start new transaction first:
                                    If Not ManagedTransaction Then HFT_StartCardCardFail()
                                    Dim CardDrawnEvent As New CardDrawnEventArgs(GetCardData(), PROCESS_CODE, False, False, False, False)
                                    CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                                    CardDrawer.Start(CardDrawnEvent)

                                    If Not ManagedTransaction Then
                                        GoTo WaitForNextRead
                                    End If
                                    GoTo StopCheckingForCard
                            End Select

                            ' Rejection is checked here against 7-digit prefixes, with the same
                            ' handling as the 6-digit list.
                            Select Case Left(RawPan, 7)

                                Case "5715008", "5718002", "5740000", "5740002"
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.NOT_CREDITCARD
                                    ' Start new transaction first:
                                    If Not ManagedTransaction Then HFT_StartCardCardFail()
                                    Dim CardDrawnEvent As New CardDrawnEventArgs(GetCardData(), PROCESS_CODE, False, False, False, False)
                                    CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                                    CardDrawer.Start(CardDrawnEvent)

                                    If Not ManagedTransaction Then
                                        GoTo WaitForNextRead
                                    End If
                                    GoTo StopCheckingForCard
                            End Select

                            ' Any card not on the 8-digit list reaches Case Else and is accepted.
                            Select Case Left(RawPan, 8)

                                Case "57130089", "57130098", "57150079", "57180019", "57300032", "57300033", "57500035", "57500055", "57310072", "57600066", "57600096", "57700007", "57700087", "97522105", "97522106", "97522118", "97522126", "97522192", "97522266", "97522267"
                                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.NOT_CREDITCARD
                                    ' Start new transaction first:
                                    If Not ManagedTransaction Then HFT_StartCardCardFail()
                                    Dim CardDrawnEvent As New CardDrawnEventArgs(GetCardData(), PROCESS_CODE, False, False, False, False)
                                    CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                                    CardDrawer.Start(CardDrawnEvent)

                                    If Not ManagedTransaction Then
                                        GoTo WaitForNextRead
                                    End If
                                    GoTo StopCheckingForCard
                                ' Acceptance path. Left(PAN, 6) equals Left(RawPan, 6) here,
                                ' because RawPan is the text before "=".
                                Case Else
                                    ' Request PIN
                                    If Left(PAN, 6) = "458109" Or Left(PAN, 6) = "458133" Or Left(PAN, 6) = "586107" Then
                                        ' Start new transaction first:
                                        If Not ManagedTransaction Then HFT_FSB_Konto_Cred()
                                        ' These cards go to the FSB path. The FSB display is shown
                                        ' first, which also sets WAITING_FOR_FSB and starts the
                                        ' FSB timer when unmanaged. The flags then mark the card
                                        ' as OK and no longer awaited. The event carries the first
                                        ' two booleans True.
                                        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.NOT_CREDITCARD
                                        TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_OK
                                        TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_FSB
                                        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD

                                        Dim CardDrawnEvent As New CardDrawnEventArgs(GetCardData(), PROCESS_CODE, True, True, False, False)
                                        CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                                        CardDrawer.Start(CardDrawnEvent)

                                    Else
                                        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.NOT_CREDITCARD
                                        TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_OK

                                        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD
                                        ' Any process code other than "200000" is forced to
                                        ' "000000". An empty code, such as the one HFT_RestartCard
                                        ' leaves, therefore becomes "000000".
                                        If PROCESS_CODE <> "200000" Then
                                            PROCESS_CODE = "000000"
                                        End If
                                        ' When unmanaged, the PIN prompt is requested before the
                                        ' event is raised. The event then carries only the first
                                        ' boolean True.
                                        If Not ManagedTransaction Then HFT_PIN_Request("", False, False, "", "", 45)
                                        Dim CardDrawnEvent As New CardDrawnEventArgs(GetCardData(), PROCESS_CODE, True, False, False, False)

                                        CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                                        CardDrawer.Start(CardDrawnEvent)
                                    End If
                                    ' Every accepted card ends the loop, whether or not the
                                    ' transaction is managed.
                                    GoTo StopCheckingForCard
                            End Select

                        Else
                            '
                            ' BankAxept Cards
                            '

                            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.NOT_CREDITCARD
                            ' BankAxept cards skip the service-code and prefix checks entirely.
                            ' They are always accepted with PIN required and cash withdrawal not
                            ' allowed.
                            TransactionStatus = TransactionStatus Or TransactionStatusEnum.CASH_WITHDRAWAL_NOT_ALLOWED
                            TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_OK
                            TransactionStatus = TransactionStatus Or TransactionStatusEnum.REQUIRE_PIN
                            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD
                            ' The process code is normalised the same way as on the non-FSB
                            ' acceptance path.
                            If PROCESS_CODE <> "200000" Then
                                PROCESS_CODE = "000000"
                            End If
                            If Not ManagedTransaction Then HFT_PIN_Request("", False, False, "", "", 45)
                            Dim CardDrawnEvent As New CardDrawnEventArgs(GetCardData(), PROCESS_CODE, True, False, False, False)
                            CardDrawer = New Thread(AddressOf RaiseCardDrawnEvent)
                            CardDrawer.Start(CardDrawnEvent)
                            ' Like other accepted cards, this ends polling in both managed and
                            ' unmanaged modes.
                            GoTo StopCheckingForCard

                        End If

                    End If

                End If

            End If

' Reached by GoTo, and also by falling out of the If chain after an unmanaged invalid swipe.
WaitForNextRead:
            ' Sleep the timer...
            Thread.Sleep(SleepTime)
            GoTo StartCheckingForCard

        Catch e As ThreadAbortException
            ' allow that card reader reactive
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD
            ' The runtime rethrows ThreadAbortException at the end of this Catch, so
            ' StopCheckingForCard is not reached on abort. That is why the same cleanup is
            ' repeated here.
            CCTimerRunning = False

        End Try

' Only GoTo jumps arrive here. Clearing CCTimerRunning records that no polling loop is active any
' more.
StopCheckingForCard:
        ' allow that card reader reactive
        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD
        CCTimerRunning = False


    End Sub

    ' HFT_RestartCard - start reading card with GUI
    ' No GUI used when doing card data

    Private Function HFT_RestartCard() As Integer

        ' The initial value is always overwritten by the write result.
        Dim nCount As Integer = 1
        Dim szOutBuffer As String = ""
        ' Clears the card and process state from the previous swipe before the restart message is
        ' shown. PIN is set to True.
        PAN = ""
        PROCESS_CODE = ""
        PIN = True

        ' Language 0 selects the first message set; every other value selects the English set.
        ' Each message is Chr(31), "1", a fresh timestamp, 16 spaces and 32 characters of text.
        ' The text strings are used exactly as written.
        If GetTerminalLanguage() = 0 Then
            '             '2345678y1234567890123456789012345678901234567890'
            szOutBuffer = ""
            ' Format(DateTime.Now, ...) is evaluated separately for each message, so messages
            ' built across a clock tick can show different times.
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Kort ol{sligt   F|rs|k igen     "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Kort ol{sligt   F|rs|k igen     "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Kort ol{sligt   F|rs|k igen     "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Vg v{nta...                     "
        Else
            '           '2345678901234567890123456789012345678901234567890'
            szOutBuffer = ""
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Chip not supported!Swipe card   "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Card is not read   Try again    "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Card is not read   Try again    "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Please wait...                  "
        End If

        ' The ESC sequences are appended unchanged after the messages.
        szOutBuffer = szOutBuffer & Chr(27) & "[2S"
        ' For K1200 terminals, the whole buffer is wrapped between an ESC "4" prefix and an ESC
        ' "[ES" suffix instead of getting the ESC "[5S" ending.
        If isK1200 Then
            szOutBuffer = Chr(27) & "4" & szOutBuffer & Chr(27) & "[ES"
        Else
            szOutBuffer = szOutBuffer & Chr(27) & "[5S" ' end the suspended display
        End If
        ' Returns the count from PS101WriteString unchanged. Callers in CCtimer_Timer ignore it.
        nCount = PS101WriteString(szOutBuffer, Len(szOutBuffer))

        Return nCount

    End Function

    ' HFT_StartCardCardFail - start reading card with GUI AND CARD FAIL MESSAGE
    'No GUI used when doing card data
    Private Function HFT_StartCardCardFail() As Integer
        ' Unlike HFT_RestartCard, this leaves PAN, PROCESS_CODE and PIN unchanged, so the caller's
        ' values survive.
        Dim szOutBuffer As String = ""
        ' Holds the PS101WriteString result, which is returned as is.
        Dim nCount As Integer

        ' The message layout matches HFT_RestartCard: timestamp, 16 spaces, then 32 characters of
        ' text. Only the first English message differs.
        If GetTerminalLanguage() = 0 Then
            '             '2345678y1234567890123456789012345678901234567890'
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Kort ol{sligt   F|rs|k igen     "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Kort ol{sligt   F|rs|k igen     "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Kort ol{sligt   F|rs|k igen     "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Vg v{nta...                     "
        Else
            '           '2345678y1234567890123456789012345678901234567890'
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Not a valid card   Try again    "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Card is not read   Try again    "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Card is not read   Try again    "
            szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Please wait...                  "
        End If

        ' do not print last message
        szOutBuffer = szOutBuffer & Chr(31)
        ' There is no K1200 wrapping here. Both terminal types get the same trailing Chr(31) and
        ' ESC "[2S".
        szOutBuffer = szOutBuffer & Chr(27) & "[2S"
        ' The result is returned without checking; a failed write is left for the caller to
        ' detect.
        nCount = PS101WriteString(szOutBuffer, Len(szOutBuffer))
        Return nCount
    End Function

    '        HFT_FSB_Konto_Cred - FSB KONTO KREDIT
    Private Function HFT_FSB_Konto_Cred(Optional ByVal startMessage As String = "", Optional ByVal keyPressedMessage As String = "") As Integer
        Dim szOutBuffer As String = ""
        Dim nCount As Integer

        ' Set before anything is written, so the flag is on even if the display write below fails.
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_FSB

        ' Custom messages are used only when both are non-empty; if either is empty, both defaults
        ' are used. Custom text gets no timestamp prefix here; ReplaceDateTime prepares it
        ' instead.
        If startMessage <> "" And keyPressedMessage <> "" Then
            startMessage = ReplaceDateTime(startMessage)
            keyPressedMessage = ReplaceDateTime(keyPressedMessage) ' Replacing datetime 
            szOutBuffer = szOutBuffer & Chr(31) & "1" & startMessage
            szOutBuffer = szOutBuffer & Chr(31) & "1" & keyPressedMessage
        Else
            ' In the defaults, the first message pads the timestamp with 32 spaces before a
            ' 16-character text, while the second uses the usual 16 spaces and 32 characters.
            If GetTerminalLanguage() = 0 Then
                '             '2345678y1234567890123456789012345678901234567890'
                szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                                " & "KONTO     KREDIT"
                szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Vg v{nta...                     "
            Else
                '           '2345678y1234567890123456789012345678901234567890'
                szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                                " & "DEBIT     CREDIT"
                szOutBuffer = szOutBuffer & Chr(31) & "1" & Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & "                " & "Please wait...                  "
            End If
        End If

        ' do not print last message
        szOutBuffer = szOutBuffer & Chr(31)

        ' first displayed message
        szOutBuffer = szOutBuffer & Chr(27) & "#P"

        ' A count of zero or less means the write failed. In that case the FSB timer is not
        ' started and FSBtimerRunning is left as it was.
        nCount = PS101WriteString(szOutBuffer, Len(szOutBuffer))
        If nCount <= 0 Then
        Else

            ' FSBtimerRunning prevents a second FSBtimer_Timer thread while one is already
            ' running. Thread.Sleep(0) gives up the rest of the time slice so the new thread can
            ' start.
            If FSBtimerRunning = False Then
                FSBtimer = New Thread(AddressOf FSBtimer_Timer)
                FSBtimer.Start()
                'Give system resources to   .Net framework
                Thread.Sleep(0)
            End If

            ' The flag is set after the thread starts, and is set even when a timer was already
            ' running.
            FSBtimerRunning = True
        End If

        ' Returns the raw write count, including zero or negative on failure.
        Return nCount
    End Function
#End Region

End Class
