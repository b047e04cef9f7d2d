' Runs one card-terminal transaction and supplies the serial-terminal helpers it relies on.
' TransactionHandler sends the card prompt through HFT_StartCard, which starts the CCTimer thread.
' It then blocks on a chain of worker threads (CCTimer, FSBtimer, PINTimer, AmountThread,
' AMTtimer, PersNoThread) using a bounded Join, and picks each next wait from the bit flags in the
' shared TransactionStatus field and the *Running flags. Every path that reaches Dont_wait clears
' the timer flags and the wait_cr bit, and a timed-out wait cancels the transaction. The other
' functions build escape-terminated command strings, convert between text and hex digit strings,
' and send them with PS101WriteString or PS101WriteReadString. Key loading validates hex lengths
' first and returns either the reply text or a negative code as a string.
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class P2100
    Implements _P2100
    ''' <summary>
    ''' Timeout in milliseconds (600000) applied separately to each Join below, so a transaction
    ''' that passes through several waits can block for more than ten minutes in total.
    ''' </summary>
    Protected Const ThreadWaitTime As Integer = (10 * 60 * 1000) ' 10 min


    ''' <summary>
    ''' Runs on the calling thread and blocks it; the Application.DoEvents calls around each Join
    ''' pump the message queue before and after a wait, not during it. The labels WaitingPIN and
    ''' WaitingDebitCredit are re-entered by GoTo, so the PIN and debit/credit waits can repeat as
    ''' the status flags direct.
    ''' </summary>
    Private Sub TransactionHandler()
        Try
            Dim tmpbool As Boolean
            ' HFT_StartCard returns the PS101WriteString result. Only when that equals OK does the
            ' wait chain start; otherwise control drops to the wait_cr check after the Try.
            Dim PromptReturn As Integer = Me.HFT_StartCard()
            Application.DoEvents()
            If PromptReturn = OK Then
                ' Marks the card wait as active; Dont_wait clears this flag and the other timer
                ' flags on every exit from the chain.
                CCTimerRunning = True
                ' wait_cr is the still-waiting bit: each later stage tests it after its Join and
                ' gives up through Dont_wait once it has been cleared. Tests such as "If
                ' TransactionStatus And flag" rely on a nonzero result converting to True.
                TransactionStatus = TransactionStatus Or _Res.wait_cr
                Application.DoEvents()
                Try
                    ' Join returns True when the card thread ended within ThreadWaitTime and False
                    ' on timeout. An exception, for example when CCTimer was never created or
                    ' started, abandons the transaction without calling CancelTransaction.
                    tmpbool = CCTimer.Join(ThreadWaitTime)
                Catch ex As Exception
                    GoTo Dont_wait
                End Try

                Application.DoEvents()
                If tmpbool Then ' Card has been swiped
                    CCTimerRunning = False
                    If TransactionStatus And _Res.wait_cr Then
                        ' FSBtimer is waited on only when start_FSBTimer is set. On timeout the
                        ' transaction is cancelled, the wait_CardRemove bit is cleared and -13 is
                        ' recorded.
                        If TransactionStatus And _Res.start_FSBTimer Then
                            Application.DoEvents()
                            Try
                                tmpbool = FSBtimer.Join(ThreadWaitTime)
                            Catch ex As Exception
                                GoTo Dont_wait
                            End Try
                            Application.DoEvents()
                            If tmpbool = False Then
                                CancelTransaction()
                                TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                PromptReturn = -13
                                FSBtimerRunning = False
                                GoTo Dont_wait
                            Else
                                FSBtimerRunning = False
                            End If
                        End If
                        If TransactionStatus And _Res.wait_cr Then
                            ' With PIN set, control falls through to WaitingPIN. With PIN unset
                            ' and PersNo non-empty, it jumps straight to WaitingDebitCredit. With
                            ' both empty, NoPin runs; if that started PersNoThread the handler
                            ' waits for it, otherwise it falls through to WaitingPIN.
                            If Not PIN Then ' No PIN or Zero
                                If PersNo = "" Then ' No Persnumber connected
                                    Me.NoPin("")
                                    If PersNoThreadRunning Then
                                        Application.DoEvents()
                                        Try
                                            tmpbool = PersNoThread.Join(ThreadWaitTime)
                                        Catch ex As Exception
                                            GoTo Dont_wait
                                        End Try
                                        Application.DoEvents()
                                        If tmpbool = False Then
                                            TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                            CancelTransaction()
                                            PromptReturn = _Err.E_NotRespondCardReader
                                            GoTo Dont_wait
                                        End If
                                        GoTo WaitingDebitCredit
                                    End If
                                Else
                                    GoTo WaitingDebitCredit
                                End If
                            End If
' Also reached from the debit/credit stage when PIN_OK is set and PINTimerRunning is still True,
' so the PIN wait can run more than once.
WaitingPIN:
                            Application.DoEvents()
                            Try
                                tmpbool = PINTimer.Join(ThreadWaitTime)
                            Catch ex As Exception
                                GoTo Dont_wait
                            End Try
                            Application.DoEvents()
                            If tmpbool = True Then
                                PINTimerRunning = False
                                ' On a customer abort, HFT_Cancel is called instead of
                                ' CancelTransaction, and Dont_wait then clears the flags.
                                If TransactionStatus And _Res.Aborted_by_customer Then
                                    HFT_Cancel()
                                    GoTo Dont_wait
                                End If
                                ' Start_Amount_Timer means an amount must still be collected. A
                                ' new AmountThread running Amount_Timer is started here, and it
                                ' replaces whatever thread object the field held before.
                                If TransactionStatus And _Res.Start_Amount_Timer Then
                                    AmountThread = New Thread(AddressOf Amount_Timer)
                                    AmountThread.Start()
                                    ' Yields the rest of the time slice so the new thread can be
                                    ' scheduled before the Join.
                                    Thread.Sleep(0)
                                    ' Wait to get amout and send request to host
                                    Application.DoEvents()
                                    Try
                                        tmpbool = AmountThread.Join(ThreadWaitTime)
                                    Catch ex As Exception
                                        GoTo Dont_wait
                                    End Try
                                    Application.DoEvents()
                                    ' Two failure cases share one result: the amount thread did
                                    ' not finish in time, or it finished but left
                                    ' Start_Amount_Timer set. In both cases the transaction is
                                    ' cancelled with TE_Time_out_after_PIN_entered.
                                    If tmpbool = False Then

                                        TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                        CancelTransaction()
                                        PromptReturn = _Err.TE_Time_out_after_PIN_entered
                                        GoTo Dont_wait
                                    ElseIf TransactionStatus And _Res.Start_Amount_Timer Then  'Timeout
                                        TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                        CancelTransaction()
                                        PromptReturn = _Err.TE_Time_out_after_PIN_entered
                                        GoTo Dont_wait
                                    End If
                                End If
                                ' Only a still-set wait_cr leads on to the debit/credit wait;
                                ' otherwise the handler stops.
                                If TransactionStatus And _Res.wait_cr Then
WaitingDebitCredit:  'We be here waiting for debit/credit answer from AMTtimer
                                    Application.DoEvents()
                                    Try
                                        ' AMTtimer is not started in this method, so this Join
                                        ' waits on whatever thread object the field holds at that
                                        ' moment.
                                        tmpbool = AMTtimer.Join(ThreadWaitTime)
                                    Catch ex As Exception
                                        GoTo Dont_wait
                                    End Try
                                    Application.DoEvents()
                                    If tmpbool = True Then
                                        AMTtimerRunning = False
                                        ' These checks run in a fixed order and each one ends the
                                        ' wait: customer abort, timeout after the debit/credit
                                        ' answer, timeout after PIN entry, wait_cr cleared, then a
                                        ' declined result. The retry cases below are considered
                                        ' only when none of them applies.
                                        If TransactionStatus And _Res.Aborted_by_customer Then
                                            GoTo Dont_wait
                                        End If
                                        If TransactionStatus And _Res.Timeout_after_DebitCredit_answer Then
                                            'Wait until Amount has been refused
                                            GoTo Dont_wait
                                        End If
                                        If TransactionStatus And _Res.Timeout_after_PIN_entered Then
                                            ' We be here when you press enter on PIN-terminal without entering PIN
                                            GoTo Dont_wait
                                        End If
                                        If (TransactionStatus And _Res.wait_cr) = 0 Then
                                            GoTo Dont_wait
                                        End If
                                        If TransactionStatus And TransactionStatusEnum.DECLINED Then
                                            GoTo Dont_wait
                                        End If
                                        ' PIN_OK with the PIN timer still running goes back to
                                        ' WaitingPIN; PIN_OK alone falls on to the PIN_NOK test.
                                        ' If no branch below jumps, control leaves the Try and
                                        ' reaches the final wait_cr check.
                                        If TransactionStatus And _Res.wait_cr Then
                                            If TransactionStatus And _Res.PIN_OK Then
                                                If PINTimerRunning Then
                                                    GoTo WaitingPIN
                                                End If
                                            End If
                                            ' PIN_NOK starts the NoPin route. When that starts
                                            ' PersNoThread, the handler waits for it and then
                                            ' loops back to the debit/credit wait.
                                            If TransactionStatus And _Res.PIN_NOK Then
                                                ' Start_Pers number
                                                NoPin("")
                                                If PersNoThreadRunning Then
                                                    Application.DoEvents()
                                                    Try
                                                        tmpbool = PersNoThread.Join(ThreadWaitTime)
                                                    Catch ex As Exception
                                                        GoTo Dont_wait
                                                    End Try
                                                    Application.DoEvents()
                                                    If tmpbool = False Then
                                                        TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                                        CancelTransaction()
                                                        PromptReturn = _Err.E_NotRespondCardReader
                                                        GoTo Dont_wait
                                                    End If
                                                    ' After the NoPin thread finishes, the debit/credit
                                                    ' wait is entered again, which joins AMTtimer a
                                                    ' second time.
                                                    GoTo WaitingDebitCredit
                                                End If
                                            End If
                                            If TransactionStatus And _Res.AMT_timer_reached_the_end Then
                                                ' Taken only when no PersNoThread is marked running.
                                                ' NoPin is called again, PersNoThread is joined, and
                                                ' the debit/credit wait is re-entered when it ends.
                                                If Not PersNoThreadRunning Then
                                                    ' Retry PIN
                                                    NoPin("")
                                                    Application.DoEvents()
                                                    Try
                                                        tmpbool = PersNoThread.Join(ThreadWaitTime)
                                                    Catch ex As Exception
                                                        GoTo Dont_wait
                                                    End Try
                                                    Application.DoEvents()
                                                    If tmpbool = False Then
                                                        TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                                        CancelTransaction()
                                                        PromptReturn = _Err.E_NotRespondCardReader
                                                        GoTo Dont_wait

                                                    Else
                                                        GoTo WaitingDebitCredit
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' AMTtimer did not end within ThreadWaitTime: the
                                        ' transaction is cancelled and -12 is recorded.
                                        CancelTransaction()

                                        TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                        PromptReturn = -12
                                        GoTo Dont_wait

                                    End If
                                Else
                                    GoTo Dont_wait
                                End If
                            Else
                                ' PINTimer did not end within ThreadWaitTime: the transaction is
                                ' cancelled and -11 is recorded.
                                CancelTransaction()
                                TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                                PromptReturn = -11
                                GoTo Dont_wait
                            End If
                        Else
                            GoTo Dont_wait
                        End If
                    Else
                        GoTo Dont_wait
                    End If
                Else    ' CCTimer is not Running
                    ' Reached when the card thread did not end within ThreadWaitTime; the
                    ' transaction is cancelled and E_CPS_connection_Lost is recorded.
                    CancelTransaction()
                    TransactionStatus = TransactionStatus And (Not _Res.wait_CardRemove)
                    PromptReturn = _Err.E_CPS_connection_Lost
                    GoTo Dont_wait
                End If
            End If

        Catch te As ThreadAbortException
            GoTo Dont_wait
        End Try
        ' Reached without a GoTo when the prompt write did not return OK, or when the debit/credit
        ' stage matched none of its cases. If wait_cr is still set at that point, the transaction
        ' is cancelled before cleanup.
        If TransactionStatus And _Res.wait_cr Then
            CancelTransaction()
        End If
' Common exit: resets the four timer running flags and clears wait_cr, so a later HFT_StartCard
' call will create a new CCTimer. PersNoThreadRunning and the other status bits are left as they
' are.
Dont_wait:      ' Don't wait anymore
        CCTimerRunning = False
        FSBtimerRunning = False
        PINTimerRunning = False
        AMTtimerRunning = False
        TransactionStatus = TransactionStatus And (Not _Res.wait_cr)
    End Sub


    ''' <summary>
    ''' Reads the stored terminal COM port from the registry-backed VB settings, with "-1" as the
    ''' default when none has been saved. Val parses the leading number, so a non-numeric value
    ''' yields 0. Example: a stored "3" returns 3, and nothing stored returns -1.
    ''' </summary>
    Private Function GetTERM_PORT() As Integer
        GetTERM_PORT = CInt(Val(GetSetting("Talnedor POSiTION P2100", _
                "Settings", "TerminalComPort", "-1")))
    End Function
    ''' <summary>
    ''' Stores the port as text under the same section and key that GetTERM_PORT reads.
    ''' </summary>
    Private Sub SetTERM_PORT(ByVal newPort As Integer)
        SaveSetting("Talnedor POSiTION P2100", "Settings", "TerminalComPort", CStr(newPort))
    End Sub


    ''' <summary>
    ''' Returns 2 when already connected, 1 after a successful new connection and -1 on failure. A
    ''' negative stored port triggers FindTerminal(True), which fails only below 0. Otherwise
    ''' Connect is used and fails on any result below 1, so 0 counts as success from FindTerminal
    ''' but as failure from Connect.
    ''' </summary>
    Private Function CheckConnectedAndConnect() As Integer
        Dim resp As Integer
        If IsConnected() = False Then
            If GetTERM_PORT() < 0 Then
                resp = FindTerminal(True)
                If resp < 0 Then
                    CheckConnectedAndConnect = -1
                    Exit Function
                End If
            Else
                resp = Connect(GetTERM_PORT())
                If resp < 1 Then
                    CheckConnectedAndConnect = -1
                    Exit Function
                End If
            End If
        Else
            CheckConnectedAndConnect = 2
            Exit Function
        End If
        CheckConnectedAndConnect = 1
    End Function

    ''' <summary>
    ''' Converts the reply to hex and compares the first eight hex digits (the first four
    ''' characters) with a fixed prefix. A match means the PIN data is not OK; anything else,
    ''' including a shorter reply, counts as OK.
    ''' </summary>
    Private Function Is_PINData_OK(ByVal rsp As Object) As Boolean
        If Left(StrToHex(CStr(rsp)), 8) = "1B5B306E" Then
            Is_PINData_OK = False
        Else
            Is_PINData_OK = True
        End If
    End Function


    ''' <summary>
    ''' Builds a six-character code from the current time text: Mid(Now, 3, 8) takes eight
    ''' characters starting at the third, dashes are removed and the last six kept. The result
    ''' therefore depends on the system's date format.
    ''' </summary>
    Private Function GetSupervisorPass() As String
        Dim ttmpint As Integer
        Dim tposint As Integer
        Dim DateChars As String
        Dim ttmpchar As String
        Dim PassString As String
        Dim tmpString As String

        PassString = ""
        tmpString = ""
        DateChars = Right(Replace _
                (Mid(Now, 3, 8), "-", ""), 6)

        ' Each character becomes its digit plus one, with 9 wrapping to 0; a non-digit has Val 0
        ' and so becomes 1. Example: "123459" gives "234560".
        For ttmpint = 0 To 5
            ttmpchar = Mid(DateChars, ttmpint + 1, 1)
            tposint = Val(ttmpchar) + 1
            If tposint > 9 Then
                tposint = 0
            End If

            tmpString = tmpString & CStr(tposint)

        Next ttmpint
        ' The extra increment inside the loop makes it step by two, so characters are taken in
        ' pairs and each pair is written swapped. Continuing the example, "234560" becomes
        ' "325406".
        For ttmpint = 0 To 5
            ttmpchar = Mid(tmpString, ttmpint + 1, 1)
            Dim nextchar As String = Mid(tmpString, ttmpint + 2, 1)
            PassString = PassString & nextchar & ttmpchar
            ttmpint = ttmpint + 1
        Next ttmpint

        GetSupervisorPass = PassString

    End Function


    ''' <summary>
    ''' Works like StrToHex but trims leading and trailing spaces first. Each character's Asc code
    ''' is written as upper-case hex, padded to two digits. Example: " A1 " becomes "4131".
    ''' </summary>
    Private Function ConvertingToHex(ByVal Str As String) As String
        Dim i As Integer, AsciiCodeString As String
        Dim Var1 As String, Var2 As String

        AsciiCodeString = ""
        Var1 = ""
        Var2 = ""


        Str = Trim(Str) ' Trim String

        For i = 1 To Len(Str)
            Var1 = Mid(Str, i, 1)
            Var2 = Hex(Asc(Var1))
            If Len(Var2) = 1 Then
                AsciiCodeString = AsciiCodeString & "0" & Var2
            Else
                AsciiCodeString = AsciiCodeString & Var2
            End If
        Next i
        ConvertingToHex = AsciiCodeString
    End Function
    ''' <summary>
    ''' Maps each digit to a letter of the top letter row of a QWERTY keyboard (1→q through 9→o,
    ''' 0→p) and drops every other character. Example: "1290" becomes "qwop".
    ''' </summary>
    Private Function KeyMap(ByVal Number As String) As String
        Dim i As Integer
        Dim tmp As String

        tmp = ""

        For i = 1 To Len(Number)
            Select Case Mid(Number, i, 1)
                Case "1"
                    tmp = tmp & "q"
                Case "2"
                    tmp = tmp & "w"
                Case "3"
                    tmp = tmp & "e"
                Case "4"
                    tmp = tmp & "r"
                Case "5"
                    tmp = tmp & "t"
                Case "6"
                    tmp = tmp & "y"
                Case "7"
                    tmp = tmp & "u"
                Case "8"
                    tmp = tmp & "i"
                Case "9"
                    tmp = tmp & "o"
                Case "0"
                    tmp = tmp & "p"
                Case Else
            End Select
        Next i
        KeyMap = tmp
    End Function


    ''' <summary>
    ''' Reads the input two hex digits at a time and turns each pair into the character with that
    ''' code, by passing a "&amp;H" literal to Chr. A trailing odd digit is ignored because the loop
    ''' stops at Len-1: "41425" gives "AB", and an empty string gives "".
    ''' </summary>
    Private Function HexToStr(ByVal Str As String) As String
        Dim i As Integer, OrgString As String
        Dim Var1, Var2 As String

        OrgString = ""
        For i = 1 To Len(Str) - 1 Step 2
            Var1 = "&H" & Mid(Str, i, 2)
            Var2 = Chr(Var1)
            OrgString = OrgString & Var2
        Next i
        HexToStr = OrgString

    End Function


    ''' <summary>
    ''' Inverse of HexToStr for character codes below 256: each character becomes two upper-case hex
    ''' digits. Example: "AB" gives "4142".
    ''' </summary>
    Private Function StrToHex(ByVal Str As String) As String
        Dim i As Integer, AsciiCodeString As String
        Dim Var1 As String, Var2 As String

        AsciiCodeString = ""
        Var1 = ""
        Var2 = ""


        For i = 1 To Len(Str)
            Var1 = Mid(Str, i, 1)
            Var2 = Hex(Asc(Var1))
            If Len(Var2) = 1 Then
                AsciiCodeString = AsciiCodeString & "0" & Var2
            Else
                AsciiCodeString = AsciiCodeString & Var2
            End If


        Next i
        StrToHex = AsciiCodeString
    End Function


    ''' <summary>
    ''' Drops every character whose code is 0 or 27 and keeps all others in order. Example: Chr(27)
    ''' &amp; "[" &amp; Chr(0) &amp; "5" becomes "[5".
    ''' </summary>
    Private Function StripNulAndEsc(ByVal Str As String) As String
        Dim i As Integer, OrgString As String
        Dim Var1 As String


        OrgString = ""
        Var1 = ""

        For i = 1 To Len(Str)
            Var1 = Mid(Str, i, 1)
            If Hex(Asc(Var1)) <> "0" AndAlso Hex(Asc(Var1)) <> "1B" Then
                OrgString = OrgString & Var1
            End If
        Next i
        StripNulAndEsc = OrgString
    End Function


    ''' <summary>
    ''' Replaces upper-case A–F with ":" through "?", the six characters that follow "9" in ASCII,
    ''' so each hex digit d becomes the character with code 30h+d. Lower-case letters and all other
    ''' characters pass through unchanged. Example: "1A3F" becomes "1:3?".
    ''' </summary>
    Private Function HexLettersToNibbleChars(ByVal Str As String) As String
        Dim i As Integer, OrgString As String
        Dim Var1 As String

        OrgString = ""
        Var1 = ""

        For i = 1 To Len(Str)
            Var1 = Mid(Str, i, 1)
            Select Case Var1
                Case "A"
                    Var1 = ":"
                Case "B"
                    Var1 = ";"
                Case "C"
                    Var1 = "<"
                Case "D"
                    Var1 = "="
                Case "E"
                    Var1 = ">"
                Case "F"
                    Var1 = "?"
            End Select
            OrgString = OrgString & Var1
        Next i
        HexLettersToNibbleChars = OrgString
    End Function


    ''' <summary>
    ''' The request is sixteen "0" characters, then a fixed text turned into hex digits in nibble
    ''' form, then an escape command whose suffix depends on DoubleDUKPT.
    ''' </summary>
    Private Function GetMAC() As String
        Dim lpOutBuffer As String, lpInBuffer As String, replyLength As Integer
        Dim Temp_ACK As String
        lpOutBuffer = ""
        ' The input buffer is pre-filled to 200 characters, matching the 200 passed as its length
        ' to PS101WriteReadString.
        lpInBuffer = StrDup(200, ";")
        Temp_ACK = ""



        lpOutBuffer = lpOutBuffer & "0000000000000000"
        lpOutBuffer = lpOutBuffer & HexLettersToNibbleChars(StrToHex("TALNEDOR!"))

        lpOutBuffer = lpOutBuffer & Chr(27) & "["   ' get MAC
        If Not DoubleDUKPT Then
            lpOutBuffer = lpOutBuffer & "2A"
        Else
            lpOutBuffer = lpOutBuffer & "1A"
        End If

        ' Returns the first replyLength characters of the buffer, or an empty string when the call
        ' returns 0 or less.
        replyLength = PS101WriteReadString(lpOutBuffer, Len(lpOutBuffer), lpInBuffer, 200, 800)
        If replyLength > 0 Then
            Temp_ACK = Left(lpInBuffer, replyLength)
        Else
            Temp_ACK = ""
        End If
        GetMAC = Temp_ACK

    End Function
    ''' <summary>
    ''' Lengths are checked before any I/O: Key must be 64 hex digits and KCV 16, otherwise "-10" or
    ''' "-20" is returned as text. The hex is turned into raw characters, followed by eight "0"
    ''' characters and the load command, and the whole string is passed through
    ''' HexLettersToNibbleChars. The reply is returned with NUL and ESC removed, or as "" when
    ''' nothing came back.
    ''' </summary>
    Private Function Load_Key_GN(ByVal Key As String, ByVal KCV As String) As String
        Dim lpOutBuffer As String, lpInBuffer As String, replyLength As Integer
        Dim Temp_ACK As String, TransAvb As String
        lpOutBuffer = ""
        lpInBuffer = StrDup(200, ";")
        TransAvb = "00000000"
        Temp_ACK = ""
        If Len(Key) <> 64 Then
            Load_Key_GN = CStr(-10)
            Exit Function
        End If
        If Len(KCV) <> 16 Then
            Load_Key_GN = CStr(-20)
            Exit Function
        End If

        lpOutBuffer = HexToStr(Key) & HexToStr(KCV) & TransAvb & Chr(27) & "[H"
        lpOutBuffer = HexLettersToNibbleChars(lpOutBuffer)

        replyLength = PS101WriteReadString(lpOutBuffer, Len(lpOutBuffer), _
                                lpInBuffer, 200, 1000)
        If replyLength > 0 Then
            Temp_ACK = Left(lpInBuffer, replyLength)
        Else
            Temp_ACK = ""
        End If
        Load_Key_GN = StripNulAndEsc(Temp_ACK)

    End Function


    ''' <summary>
    ''' IKSN must be 40 hex digits and KCV 16, otherwise "-10" or "-30" is returned. The command is
    ''' built and sent as in Load_Key_GN but with a larger final argument. An empty cleaned reply is
    ''' replaced by the fixed text "[0n".
    ''' </summary>
    Private Function Load_Key_IK(ByVal IKSN As String, ByVal IK As String, ByVal KCV As String) As String
        Dim lpOutBuffer As String, lpInBuffer As String, replyLength As Integer
        Dim Temp_ACK As String

        lpOutBuffer = ""
        lpInBuffer = StrDup(200, ";")
        Temp_ACK = ""
        If Len(IKSN) <> 40 Then
            Load_Key_IK = CStr(-10)
            Exit Function
        End If
        If Len(KCV) <> 16 Then
            Load_Key_IK = CStr(-30)
            Exit Function
        End If

        lpOutBuffer = HexToStr(IKSN) & HexToStr(IK) & HexToStr(KCV) & Chr(27) & _
                    "#" & "J"
        lpOutBuffer = HexLettersToNibbleChars(lpOutBuffer)

        replyLength = PS101WriteReadString(lpOutBuffer, Len(lpOutBuffer), _
                                    lpInBuffer, 200, 2000)
        If replyLength > 0 Then
            Temp_ACK = Left(lpInBuffer, replyLength)
        Else
            Temp_ACK = ""
        End If
        Temp_ACK = StripNulAndEsc(Temp_ACK)
        If Temp_ACK = "" Then
            Temp_ACK = "[0n"
        End If
        Load_Key_IK = Temp_ACK
    End Function
    ''' <summary>
    ''' Each row is cut or space-padded to exactly 16 characters, so the three rows always add 48
    ''' characters after the formatted date and time. Example: "Hi" becomes "Hi" followed by 14
    ''' spaces. The return value is the PS101WriteString result.
    ''' </summary>
    Private Function HFT_TextTD(ByVal Row1 As String, ByVal Row2 As String, ByVal Row3 As String) As Integer
        Dim outString As String
        Dim lpNoOfBytesWritten As Integer


        outString = ""
        If Len(Row1) > 16 Then
            Row1 = Left(Row1, 16)
        Else
            If Len(Row1) < 16 Then
                Row1 = Row1 & Space(16 - Len(Row1))
            End If
        End If
        If Len(Row2) > 16 Then
            Row2 = Left(Row2, 16)
        Else
            If Len(Row2) < 16 Then
                Row2 = Row2 & Space(16 - Len(Row2))
            End If
        End If
        If Len(Row3) > 16 Then
            Row3 = Left(Row3, 16)
        Else
            If Len(Row3) < 16 Then
                Row3 = Row3 & Space(16 - Len(Row3))
            End If
        End If


        outString = Format(Now, DATE_TIME_FORMAT_STRING) & Row1 & Row2 & Row3 & Chr(27) & "[0101R"
        lpNoOfBytesWritten = PS101WriteString(outString, Len(outString))

        HFT_TextTD = lpNoOfBytesWritten    ' Returns lpNoOfBytesWritten

    End Function
    ''' <summary>
    ''' The empty first row becomes 16 spaces inside HFT_TextTD, leaving the top line of the display
    ''' blank.
    ''' </summary>
    Private Sub HFT_ReadyScreen()
        ' Send "Start Card" screen
        HFT_TextTD("", "Terminal redo", "Dra ditt kort")
    End Sub
    ''' <summary>
    ''' Clears PAN, TRACK3 and PROCESS_CODE, sets WAITING_FOR_CARD and clears four card-result bits
    ''' before the prompt is sent, so bits left from an earlier card are not read as this card's
    ''' result.
    ''' </summary>
    Private Function HFT_StartCard(Optional ByVal message0 As String = "", Optional ByVal message1 As String = "", Optional ByVal message2 As String = "", Optional ByVal message3 As String = "") As Integer
        Dim OutString As String

        OutString = ""
        PAN = ""
        TRACK3 = ""
        PROCESS_CODE = ""


        TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_CARD
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.CARD_OK)
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.NOT_CREDITCARD)
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.CASH_WITHDRAWAL_NOT_ALLOWED)
        TransactionStatus = TransactionStatus And (Not TransactionStatusEnum.REQUIRE_PIN)


        ' Send to Positionen Right start
        If message0 = "" = False And _
            message1 = "" = False And _
            message2 = "" = False And message3 = "" = False Then
            ' The custom texts are used only when all four messages are non-empty, because "x = ""
            ' = False" reads as "(x = "") = False". Otherwise the built-in prompts in the terminal
            ' language are sent.
            message0 = ReplaceDateTime(message0)
            message1 = ReplaceDateTime(message1)
            message2 = ReplaceDateTime(message2)
            message3 = ReplaceDateTime(message3)
            OutString = ""
            OutString = OutString & Chr(31) & "1" & message0
            OutString = OutString & Chr(31) & "1" & message1
            OutString = OutString & Chr(31) & "1" & message2
            OutString = OutString & Chr(31) & "1" & message3
        Else
            ' Language 0 selects the Swedish texts and any other value selects English. Each of
            ' the four segments starts with Chr(31) & "1", then the formatted date and time and 16
            ' spaces.
            If GetTerminalLanguage() = 0 Then
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Vg dra ditt kort                "
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Kort ol{sligt   F|rs|k igen     "
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Kort ol{sligt   F|rs|k igen     "
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Vg v{nta...                     "
            Else
                OutString = ""
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Swipe card                      "
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Card is not read   Try again    "
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Card is not read   Try again    "
                OutString = OutString & Chr(31) & "1" & Format(Now, DATE_TIME_FORMAT_STRING) & "                Please wait...                  "
            End If
        End If
        ' A closing Chr(31) ends the last segment.
        OutString = OutString & Chr(31)

        ' isK1200 decides the framing: that model gets Chr(27) & "4" before the prompts and "[ES"
        ' after them, while any other terminal gets only "[5S" after.
        If isK1200 Then
            OutString = Chr(27) & "4" & OutString & Chr(27) & "[ES"
        Else
            OutString = OutString & Chr(27) & "[5S"
        End If
        ' A new CCTimer is started only when the write returned OK and no card thread is marked
        ' running, so an active card thread is never replaced here.
        HFT_StartCard = PS101WriteString(OutString, Len(OutString))
        ' Wait for Credit Card
        If HFT_StartCard = OK And CCTimerRunning = False Then
            CCTimer = New Thread(AddressOf CCtimer_Timer)
            CCTimer.Start()
            CCTimerRunning = True
            ' Yields the time slice so CCtimer_Timer can begin before TransactionHandler joins it.
            Thread.Sleep(0)
        End If
    End Function


End Class
