Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Permissions


Partial Public Class P2100

#Region "This/Properties"

#Region "Manual PAN/ Valid MMYY"

    ''' <summary>
    ''' Sätter korTnummer och förfallodatum
    ''' </summary>
    ''' <param name="cardNumber">Kortnummer eller Kortnr=ÅÅMM</param>
    ''' <param name="validMMYY">Skall vara numeriskt format MMYY, om CardNumber innehåller "=" 
    ''' då skall detta vara en tom sträng.</param>
    ''' <returns>1 för korrekt kortnr
    ''' -1 för inkorrekt kortnr
    ''' -2 för utgånget kort</returns>
    ''' <remarks></remarks>
    Public Function SetCardNumberManual(ByVal cardNumber As String, ByVal validMMYY As String) As Integer Implements _P2100.SetCardNumberManual
        Dim myCardNumberThread As Thread

        ' A card number carrying "=" is followed by the expiry as YYMM. Only the four characters
        ' after "=" are taken and swapped to MMYY, so "…=2612" yields validMMYY "1226" and any
        ' passed validMMYY is overwritten.
        Dim RP As Integer = InStr(cardNumber, "=")
        If RP > 0 Then
            validMMYY = Mid(cardNumber, RP + 1, 4)
            validMMYY = Right(validMMYY, 2) & Left(validMMYY, 2)
        End If

        ' In VB, Nothing compares equal to "", so the first test already rejects a null card
        ' number.
        If cardNumber = "" Or cardNumber Is Nothing Then : Return -1 : End If
        If validMMYY = "" Or validMMYY Is Nothing Then : Return -1 : End If
        ' This length includes the "=YYMM" suffix when present, so a 9-digit number with "=2612"
        ' still passes here.
        If Len(cardNumber) < 13 Then : Return -1 : End If
        If Len(validMMYY) <> 4 Then : Return -1 : End If
        ' "=" is stripped so that a number with an expiry suffix can still pass the numeric test.
        If Not IsNumeric(Replace(cardNumber, "=", "")) Then : Return -1 : End If
        If Not IsNumeric(validMMYY) Then : Return -1 : End If
        ' Two-digit year strings of equal length compare like numbers. With validMMYY "0324" in
        ' 2025, "24" < "25" returns -2 for an expired card.
        If Right(validMMYY, 2) < Right(Now.Year, 2) Then : Return -2 : End If
        If Right(validMMYY, 2) = Right(Now.Year, 2) Then
            ' A card stays valid through its expiry month: only a month before the current one is
            ' rejected in the current year.
            If CDbl(Left(validMMYY, 2)) < Now.Month Then : Return -2 : End If
        End If

        '' Kolla om detta är ett LO-kort. I så fall ej tillåtet att mata in kortnummer manuellt
        If RP = 0 Then
            If Not ValidateCard(cardNumber) Then : Return -1 : End If
            If Left(cardNumber, 6) = "453904" Or _
               Left(cardNumber, 6) = "490929" Or _
               Left(cardNumber, 6) = "491000" Or _
               Left(cardNumber, 8) = "49100050" Or _
               Left(cardNumber, 6) = "491859" Or _
               Left(cardNumber, 6) = "589973" Or _
               Left(cardNumber, 6) = "676163" Or _
               Left(cardNumber, 8) = "67641510" Or _
               Left(cardNumber, 8) = "67641520" Or _
               Left(cardNumber, 6) = "676442" Or _
               Left(cardNumber, 6) = "676682" Or _
               Left(cardNumber, 6) = "676940" Or _
               Left(cardNumber, 6) = "677333" Then                                         ' VISA Debit
                ' -10 is not among the documented return values; it lets the caller tell this
                ' blocked group apart from the group below that returns -1.
                Return -10
            ElseIf Left(cardNumber, 6) = "458300" Or Left(cardNumber, 6) = "458301" Or Left(cardNumber, 6) = "458302" Or _
                   Left(cardNumber, 6) = "491010" Or Left(cardNumber, 6) = "498857" Or Left(cardNumber, 6) = "571100" Or _
                   Left(cardNumber, 6) = "571700" Or Left(cardNumber, 6) = "583104" Or Left(cardNumber, 6) = "589494" Or _
                   Left(cardNumber, 7) = "5715008" Or Left(cardNumber, 7) = "5718002" Or Left(cardNumber, 7) = "5740000" Or _
                   Left(cardNumber, 7) = "5740002" Or Left(cardNumber, 8) = "57130089" Or Left(cardNumber, 8) = "57130098" Or _
                   Left(cardNumber, 8) = "57150079" Or Left(cardNumber, 8) = "57180019" Or Left(cardNumber, 8) = "57300032" Or _
                   Left(cardNumber, 8) = "57300033" Or Left(cardNumber, 8) = "57500035" Or Left(cardNumber, 8) = "57500055" Or _
                   Left(cardNumber, 8) = "57310072" Or Left(cardNumber, 8) = "57600066" Or Left(cardNumber, 8) = "57600096" Or _
                   Left(cardNumber, 8) = "57700007" Or Left(cardNumber, 8) = "57700087" Or Left(cardNumber, 8) = "97522105" Or _
                   Left(cardNumber, 8) = "97522106" Or Left(cardNumber, 8) = "97522118" Or Left(cardNumber, 8) = "97522126" Or _
                   Left(cardNumber, 8) = "97522266" Or Left(cardNumber, 8) = "97522267" Then
                Return -1                                                 'Mastercard inlands
            Else
                ' The PAN is stored as number=YYMM, the same layout as input that already carries
                ' "=".
                PAN = cardNumber & "=" & Right(validMMYY, 2) & Left(validMMYY, 2)

            End If

        Else
            ' Only the digits before "=" are validated; everything after it is kept unchanged in
            ' PAN.
            If Not ValidateCard(Left(cardNumber, RP - 1)) Then : Return -1 : End If
            PAN = cardNumber
        End If
        ' These prefixes take the FSB/Kontokredit path instead of a PIN request, and they set
        ' status bit 65536 in addition to the common bit changes.
        If Left(PAN, 6) = "458109" Or Left(PAN, 6) = "458133" Or Left(PAN, 6) = "586107" Then
            ' This bit order matches the general path below: clear 8, set 4, clear 16384.
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.NOT_CREDITCARD
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_OK

            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD

            TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_FSB

            ' In a managed transaction, no terminal request is started and the card timer keeps
            ' running. Only the event is raised.
            If Not ManagedTransaction Then
                HFT_FSB_Konto_Cred("", "")
                If CCTimerRunning Then
                    Try
                        ' Abort may throw if the thread has already ended. That is ignored so the
                        ' event is still raised.
                        CCTimer.Abort()
                    Catch ex As Exception
                    End Try
                End If
            End If

            Dim myArgs As New CardDrawnEventArgs(Me.GetCardData(), PROCESS_CODE, True, True, False, False)
            ' The event is raised on its own thread so this call returns 1 without waiting for the
            ' handlers.
            myCardNumberThread = New Thread(AddressOf RaiseCardDrawnEvent)
            myCardNumberThread.Start(myArgs)

            Return 1
        End If

        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.NOT_CREDITCARD
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.CARD_OK
        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_CARD

        ' Any process code other than "200000", including Nothing, is reset to "000000" before the
        ' event reads it.
        If PROCESS_CODE <> "200000" Then : PROCESS_CODE = "000000" : End If

        If Not ManagedTransaction Then
            ' 45 is the same PIN output position that the parameterless RequestPin uses.
            HFT_PIN_Request("", False, False, "", "", 45)
            If CCTimerRunning Then
                Try
                    CCTimer.Abort()
                Catch ex As Exception
                End Try
            End If
        End If
        Dim myArgs2 As New CardDrawnEventArgs(Me.GetCardData(), PROCESS_CODE, True, False, False, False)
        myCardNumberThread = New Thread(AddressOf RaiseCardDrawnEvent)
        myCardNumberThread.Start(myArgs2)

        Return 1
    End Function

#End Region

#Region "Request PIN"

    ''' <summary>Read PIN</summary>
    ''' <param name="startRow0">The text to show above the PIN-row.</param>
    ''' <param name="startRow1">The text to show on the PIN-row.</param>
    ''' <param name="startRow2">The text to show below the PIN-row.</param>
    ''' <param name="startRow3">The text at the bottommost row.</param>
    ''' <param name="pinOutputPosition">Represents postitions 1-7 in pos 5 and 8-14 in pos 6. 
    ''' 1 and 8 represents the leftmost PIN digit.</param>
    Public Function RequestPin(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal pinOutputPosition As Integer, ByVal OkRow0 As String, ByVal OkRow1 As String, ByVal OkRow2 As String, ByVal OkRow3 As String) As Integer Implements _P2100.RequestPin

        Dim message As String = BuildDisplayText(startRow0, startRow1, startRow2, startRow3)
        Dim okMessage As String = BuildDisplayText(OkRow0, OkRow1, OkRow2, OkRow3)

        Return HFT_PIN_Request("", False, False, message, okMessage, pinOutputPosition)

    End Function

    ''' <summary>Read PIN</summary>
    Public Function RequestPin() As Integer Implements _P2100.RequestPin
        Return HFT_PIN_Request("", False, False, "", "", 45)
    End Function

    Public Sub CancelRequestPin() Implements _P2100.CancelRequestPin
        ' Both the running flag and the thread reference are checked, so cancelling before any PIN
        ' request has started does nothing. Bit 32768 is cleared only when a request was running.
        If PINTimerRunning AndAlso PINTimer IsNot Nothing Then
            Try
                PINTimer.Abort()
            Catch ex As Exception
            End Try
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_PIN
            HFT_TextTD("", "Please wait...", "")
        End If
    End Sub

#End Region

#Region "Request personnummer"

    ''' <summary>Read personal identity number</summary>
    ''' <param name="row0">The text to show on row 0 (top). Length max. 15 characters.</param>
    ''' <param name="row1">The text to show on row 1 (middle). Length max. 15 characters.</param>
    ''' <param name="row2">The text to show on row 2 (bottom). Length max. 15 characters.</param>
    ''' <param name="row3">Not used. Any input value will be disregarded by the function.</param>
    Public Function RequestPersonnummer(ByVal row0 As String, ByVal row1 As String, ByVal row2 As String, ByVal row3 As String) As Integer Implements _P2100.RequestPersonnummer

        Dim message As String

        message = BuildDisplayText(row0, row1, row2, row3)

        Return NoPin(message)

    End Function

    ''' <summary>Read personal identity number</summary>
    Public Function RequestPersonnummer() As Integer Implements _P2100.RequestPersonnummer
        Return NoPin("")
    End Function

    Public Sub CancelRequestPersonnummer() Implements _P2100.CancelRequestPersonnummer
        ' Same pattern as CancelRequestPin; bit 524288 is cleared only if the thread was running.
        If PersNoThreadRunning AndAlso PersNoThread IsNot Nothing Then
            Try
                PersNoThread.Abort()
            Catch ex As Exception
            End Try
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_PERSNO
            HFT_TextTD("", "Please wait...", "")
        End If
    End Sub
#End Region

#Region "GetPinData / SetPinData / GetPinMac"

    Public Function GetPinData() As String Implements _P2100.GetPinData
        Return RawPinData
    End Function

    Public Function GetPinMac() As String Implements _P2100.GetPinMac
        Return PIN_MAC
    End Function

    ''' <summary>
    ''' pinData is the PIN block (16 hex) followed by the key serial number (hex), as the terminal
    ''' gives it; the host gets them as TP520 and TP9569, and pinMAC as TP5201.
    ''' </summary>
    Public Sub SetPinData(ByVal pinData As String, ByVal pinMAC As String) Implements _P2100.SetPinData
        RawPinData = pinData
        PINBLOCK = HexToStr(Left(pinData, 16))
        PINSTR = Mid(pinData, 17)
        PIN_MAC = pinMAC
    End Sub

#End Region

#Region "Process Code"

    ''' <summary>
    ''' Set PROCESS_CODE
    ''' </summary>
    ''' <param name="processCode">PROCESS_CODE</param>
    Public Sub SetProcessCode(ByVal processCode As String) Implements _P2100.SetProcessCode
        PROCESS_CODE = processCode
    End Sub

    ''' <summary>
    ''' Get PROCESS_CODE
    ''' </summary>
    ''' <returns>PROCESS_CODE</returns>
    Public Function GetProcessCode() As String Implements _P2100.GetProcessCode
        Return PROCESS_CODE
    End Function
#End Region

#Region "Request Confirm Amount"

    ''' <summary>
    ''' Request confirm amount
    ''' </summary>
    ''' <param name="startRow0">The text to show on row 0 (top). Length max. 15 characters.</param>
    ''' <param name="startRow1">The text to show on row 1. Length max. 15 characters.</param>
    ''' <param name="startRow2">The text to show on row 2. Length max. 15 characters.</param>
    ''' <param name="startRow3">The text to show on row 3 (bottom). Length max. 15 characters.</param>
    ''' <param name="keyPressedRow0">The text to show on above the "key pressed row". Length max. 15 characters.</param>
    ''' <param name="keyPressedRow1">The text to show on "key pressed row". Length max. 15 characters.</param>
    ''' <param name="keyPressedRow2">The text to show below the "key pressed row". Length max. 15 characters.</param>
    ''' <param name="keyPressedRow3">Not used. Any input value will be disregarded by the function.</param>
    Public Function RequestConfirmAmount(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, ByVal keyPressedRow0 As String, ByVal keyPressedRow1 As String, ByVal keyPressedRow2 As String, ByVal keyPressedRow3 As String) As Integer Implements _P2100.RequestConfirmAmount

        Dim message As String = BuildDisplayText(startRow0, startRow1, startRow2, startRow3)
        Dim keyPressedMessage As String = BuildDisplayText(keyPressedRow0, keyPressedRow1, keyPressedRow2, keyPressedRow3)

        Return HFT_Amount_Request(message, keyPressedMessage)

    End Function

    ''' <summary>
    ''' Request confirm amount
    ''' </summary>
    Public Function RequestConfirmAmount() As Integer Implements _P2100.RequestConfirmAmount
        Return HFT_Amount_Request("", "")
    End Function

    Public Sub CancelRequestConfirmAmount() Implements _P2100.CancelRequestConfirmAmount
        ' Same pattern as CancelRequestPin; bit 512 is cleared only if the amount timer was
        ' running.
        If AMTtimerRunning AndAlso AMTtimer IsNot Nothing Then
            Try
                AMTtimer.Abort()
            Catch ex As Exception
            End Try
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_AMMOUNT_CONFIRM
            HFT_TextTD("", "Please wait...", "")
        End If
    End Sub
#End Region

#Region "Request Authorize"

    ''' <summary>FSB / Kontokredittjänst</summary>
    ''' <param name="startRow0">The text to show on row 0 (top). Length max. 15 characters.</param>
    ''' <param name="startRow1">The text to show on row 1. Length max. 15 characters.</param>
    ''' <param name="startRow2">The text to show on row 2. Length max. 15 characters.</param>
    ''' <param name="startRow3">The text to show on row 3 (bottom). Length max. 15 characters.</param>
    Public Function RequestAuthorize(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String) As Integer Implements _P2100.RequestAuthorize

        Dim message As String = BuildDisplayText(startRow0, startRow1, startRow2, startRow3)

        ' The result of HFT_Authorize is not passed on; this overload always returns 1.
        HFT_Authorize(message)
        Return 1

    End Function

    ''' <summary>FSB / Kontokredittjänst</summary>
    Public Function RequestAuthorize() As Integer Implements _P2100.RequestAuthorize
        HFT_Authorize("")
        Return 1
    End Function

#End Region

#Region "Transaction status"

    ''' <summary>
    ''' Returns the current transaction status.
    ''' Equals DCU request value pos 01-06
    ''' Subsequent calls return zero if nothing has happened.
    ''' </summary>
    ''' <returns>Status</returns>
    Public Function GetTransactionStatus() As Integer Implements _P2100.GetTransactionStatus
        ' Reading does not reset the field; bits change only where other code sets or clears them.
        Return TransactionStatus
    End Function

    ''' <summary>
    ''' Returns the current transaction status.
    ''' Equals DCU request value pos 01-16
    ''' Subsequent calls return zero if nothing has happened.
    ''' </summary>
    ''' <returns>Status</returns>
    Public Function GetTransactionStatusString() As String Implements _P2100.GetTransactionStatusString
        ' The string is padded to 22 binary digits, covering bits up to 2^21. For example, a
        ' status of 5 gives "0000000000000000000101".
        Return Convert.ToString(TransactionStatus, 2).PadLeft(22, "0"c)
    End Function
#End Region

#Region "Cancel"

    Public Sub CancelTransaction() Implements _P2100.CancelTransaction
        ' A managed transaction is cancelled only through CancelManagedTransaction. None of the
        ' threads, flags or status bits below are touched in that case.
        If ManagedTransaction Then
            CancelManagedTransaction()
            Exit Sub
        End If

        ' HFT_Cancel is sent only while bit 1 is set; that bit is cleared at the end of this
        ' method.
        If (TransactionStatus And TransactionStatusEnum.TRANSACTION_ACTIVE) = TransactionStatusEnum.TRANSACTION_ACTIVE Then
            HFT_Cancel()
        End If

        ' A thread is aborted and joined only if it is alive, not already aborting and not
        ' stopped, so it is never aborted twice. Join waits until the thread has ended, so the
        ' flags reset below do not race with a worker that is still running.
        If CCTimer IsNot Nothing AndAlso CCTimer.IsAlive AndAlso (CCTimer.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested AndAlso (CCTimer.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped Then
            Try
                CCTimer.Abort()
            Catch ex As Exception
            End Try
            Try
                CCTimer.Join()
            Catch ex As Exception
            End Try
        End If

        If FSBtimer IsNot Nothing AndAlso FSBtimer.IsAlive AndAlso (FSBtimer.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested AndAlso (FSBtimer.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped Then
            Try
                FSBtimer.Abort()
            Catch ex As Exception
            End Try
            Try
                FSBtimer.Join()
            Catch ex As Exception
            End Try
        End If

        If PINTimer IsNot Nothing AndAlso PINTimer.IsAlive AndAlso (PINTimer.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested AndAlso (PINTimer.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped Then
            Try
                PINTimer.Abort()
            Catch ex As Exception
            End Try
            Try
                PINTimer.Join()
            Catch ex As Exception
            End Try
        End If

        If AmountThread IsNot Nothing AndAlso AmountThread.IsAlive AndAlso (AmountThread.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested AndAlso (AmountThread.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped Then
            Try
                AmountThread.Abort()
            Catch ex As Exception
            End Try
            Try
                AmountThread.Join()
            Catch ex As Exception
            End Try
        End If

        If PersNoThread IsNot Nothing AndAlso PersNoThread.IsAlive AndAlso (PersNoThread.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested AndAlso (PersNoThread.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped Then
            Try
                PersNoThread.Abort()
            Catch ex As Exception
            End Try
            Try
                PersNoThread.Join()
            Catch ex As Exception
            End Try
        End If

        If AMTtimer IsNot Nothing AndAlso AMTtimer.IsAlive AndAlso (AMTtimer.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested AndAlso (AMTtimer.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped Then
            Try
                AMTtimer.Abort()
            Catch ex As Exception
            End Try
            Try
                AMTtimer.Join()
            Catch ex As Exception
            End Try
        End If

        ' The transaction handler thread is stopped after all the timer and request threads,
        ' unless it is the one cancelling: then it goes on to its own clean-up.
        If TransactionHandlerThread IsNot Nothing AndAlso TransactionHandlerThread IsNot Thread.CurrentThread AndAlso TransactionHandlerThread.IsAlive AndAlso (TransactionHandlerThread.ThreadState And System.Threading.ThreadState.AbortRequested) <> System.Threading.ThreadState.AbortRequested AndAlso (TransactionHandlerThread.ThreadState And System.Threading.ThreadState.Stopped) <> System.Threading.ThreadState.Stopped Then
            Try
                TransactionHandlerThread.Abort()
            Catch ex As Exception
            End Try
            Try
                TransactionHandlerThread.Join()
            Catch ex As Exception
            End Try
        End If

        ' The running flags are reset only after every thread has been joined. Status bits other
        ' than bit 1 are left as they are.
        CCTimerRunning = False
        FSBtimerRunning = False
        PINTimerRunning = False
        AMTtimerRunning = False
        AmountThreadRunning = False
        PersNoThreadRunning = False
        TransactionStatus = TransactionStatus And Not TransactionStatusEnum.TRANSACTION_ACTIVE
    End Sub

#End Region

#Region "GetNetError"

    Public Function GetNetworkError() As Integer Implements _P2100.GetNetworkError
        Return NetError
    End Function

#End Region

#End Region

End Class
