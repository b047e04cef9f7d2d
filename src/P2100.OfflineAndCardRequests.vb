' Adds offline-transaction handling and card-request control to the partial P2100 class.
' SetOfflinePath stores a folder path in the per-user Visual Basic settings store, and
' GetOfflinePath reads it back. ProcessOfflineTransaction uses that path to find a numbered
' encrypted file, decrypts and parses its XML, sends the fields over HTTPS, and polls a status
' endpoint until the reply is final. The card-request methods pass display text to HFT_ routines
' and cancel the worker threads those routines run. TransactionStatus bits, PROCESS_CODE and the
' PAN field are shared state that these calls read and write.
Option Strict Off

Imports Microsoft.Win32
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class P2100

    Implements _P2100


    ''' <summary>
    ''' Ensures the path ends in a backslash, creates its directory when missing, and saves it.
    ''' Returns False if the creation or the save throws. For example, "C:\off" becomes "C:\off\",
    ''' while a bare name such as "off" has no directory part and is replaced entirely by the
    ''' current directory plus "\".
    ''' </summary>
    Public Function SetOfflinePath(ByVal Path As String) As Boolean Implements _P2100.SetOfflinePath

        If System.IO.Path.GetDirectoryName(Path) = String.Empty Then
            Path = Directory.GetCurrentDirectory & "\"
        ElseIf Right(Path, 1) <> "\" Then
            Path = Path & "\"
        End If

        ' GetDirectoryName of a path ending in "\" is the folder itself, so for "C:\off\" it
        ' checks and creates "C:\off".
        If Not Directory.Exists(System.IO.Path.GetDirectoryName(Path)) Then
            Try
                Directory.CreateDirectory(System.IO.Path.GetDirectoryName(Path))
            Catch ex As Exception
                Return False
            End Try
        End If


        Try
            ' Uses the same application, section and key that GetOfflinePath reads, so the two
            ' calls must always be changed together.
            SaveSetting("Talnedor POSiTION P2100", "Settings", "OfflinePath", Path)
        Catch ex As Exception
            Return False
        End Try


        Return True

    End Function

    Public Function GetOfflinePath() As String Implements _P2100.GetOfflinePath

        ' Returns an empty string when nothing has been saved, which ProcessOfflineTransaction
        ' treats as "-1". A value written by SetOfflinePath ends in "\", so a file name can be
        ' appended directly.
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "OfflinePath", "")

    End Function

    ''' <summary>
    ''' Returns "-20" when the security level check fails, and "-1" for a non-numeric ID, no offline
    ''' path or a missing file. Returns "-4" for empty decrypted data, "-5" for unparsable XML and
    ''' "-6" for a missing element. Network failure gives "-2,...", a reply without a comma gives
    ''' "-3", and otherwise the result is the server's first two comma-separated fields.
    ''' </summary>
    Public Function ProcessOfflineTransaction(ByVal OfflineTransactionID As String) As String Implements _P2100.ProcessOfflineTransaction

        Dim AMT As String
        Dim ResultPath As String
        Dim AuthID As String
        Dim CurrCode As String
        Dim DirectCapture As String
        Dim TellusPayID As String
        Dim TerminalID As String
        Dim ProcessCode As String
        Dim ReceiptNbr As String
        Dim QueryString As String
        Dim hwRq As HttpWebRequest
        Dim hwRs As HttpWebResponse
        Dim retry As Integer
        ' This local PAN hides the class field of the same name, so processing an offline file
        ' leaves the card data set by SetCardData unchanged.
        Dim PAN As String
        Dim VAT As String

        If (CheckSecurityLevel("FULL") Or CheckSecurityLevel("OFFLINE")) Then

            ' Bit 0 marks a transaction in progress. Every return inside this branch clears it
            ' again with And -2, which leaves all other bits as they were.
            TransactionStatus = 1

            If Not IsNumeric(OfflineTransactionID) Then
                TransactionStatus = TransactionStatus And -2
                Return "-1"
            End If

            ' Pads the ID to at least six digits. For example, "42" becomes "000042", and the file
            ' read is the offline path plus "000042.off".
            OfflineTransactionID = Format(CInt(OfflineTransactionID), "##000000")

            If Not GetOfflinePath() = String.Empty Then
                ResultPath = GetOfflinePath() & OfflineTransactionID & ".off"
            Else
                TransactionStatus = TransactionStatus And -2
                Return "-1"
            End If

            If Not File.Exists(ResultPath) Then
                TransactionStatus = TransactionStatus And -2
                Return "-1"
            End If


            Dim TransactionData As String

            ' On "-1" and "-4" the file stays in place. On "-5", "-6" and after a multi-field
            ' reply it is renamed to .bak, so the same ID no longer finds it.
            TransactionData = DecryptDataFromFile(ResultPath)
            If TransactionData = String.Empty Then
                TransactionStatus = TransactionStatus And -2
                Return "-4"
            End If

            Dim doc As New XmlDocument
            ' With no resolver, LoadXml does not fetch external resources referenced by the
            ' document.
            doc.XmlResolver = Nothing
            Dim nodelist As XmlNodeList

            Try
                doc.LoadXml(TransactionData)
            Catch ex As Exception
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex2 As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2

                Return "-5"
            End Try

            ' GetElementsByTagName searches the whole document, so the first element of each name
            ' is used wherever it sits. Any of the ten names missing renames the file and returns
            ' "-6".
            nodelist = doc.GetElementsByTagName("PAN")
            If nodelist.Count > 0 Then
                PAN = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("BankAuthNumber")
            If nodelist.Count > 0 Then
                AuthID = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("Amount")
            If nodelist.Count > 0 Then
                AMT = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("Vat")
            If nodelist.Count > 0 Then
                VAT = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("CurrCode")
            If nodelist.Count > 0 Then
                CurrCode = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("TellusPayID")
            If nodelist.Count > 0 Then
                TellusPayID = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("TerminalID")
            If nodelist.Count > 0 Then
                TerminalID = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("ProcessCode")
            If nodelist.Count > 0 Then
                ProcessCode = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("ReceiptNbr")
            If nodelist.Count > 0 Then
                ReceiptNbr = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            nodelist = doc.GetElementsByTagName("DirectCapture")
            If nodelist.Count > 0 Then
                DirectCapture = nodelist(0).InnerText
            Else
                Try
                    File.Move(ResultPath, ResultPath & ".bak")
                Catch ex As Exception
                    ' Don't care
                End Try
                TransactionStatus = TransactionStatus And -2
                Return "-6"
            End If

            ' Set to Nothing so that the generic catch below can tell whether a response object
            ' exists to close.
            hwRs = Nothing

            ' Each field is escaped with Uri.EscapeDataString. The receipt number follows a fixed
            ' POS prefix and the StrToHex output, TP8071 is sent empty, TP520 is fixed at 0000,
            ' and OFFLINE=1 plus the version are appended.
            QueryString = "/?TP700=" & Uri.EscapeDataString(TellusPayID) & "&TP350=" & Uri.EscapeDataString(PAN) & "&TP410=" & Uri.EscapeDataString(TerminalID) & "&TP380=" & _
                            Uri.EscapeDataString(AuthID) & "&TP40=" & Uri.EscapeDataString(AMT) & "&TP490=" & Uri.EscapeDataString(CurrCode) & "&TP701=POS%" & StrToHex("#") & _
                            Uri.EscapeDataString(ReceiptNbr) & "&TP8071=&TP30=" & Uri.EscapeDataString(ProcessCode) & "&TP01=" & Uri.EscapeDataString(DirectCapture) & "&TP520=0000&OFFLINE=1&VER=" & GetVersion()

            ' Option Strict Off lets WebRequest.Create's result and GetResponse's result be
            ' assigned to the HTTP-specific variables without casts.
            hwRq = WebRequest.Create("https://" & GetHost() & "/POS/Offline" & QueryString)
            hwRq.Timeout = GetWebTimeout()

            ' NetError is reset before every attempt, so it keeps a failure status only when the
            ' method gives up.
            NetError = 0

            ' If the Offline request fails, the same query string is sent to StatusLast up to two
            ' more times. Only when all three attempts fail is "-2" returned, and it carries the
            ' status and message of the first failure, ex.
            Try
                hwRs = hwRq.GetResponse()
            Catch ex As WebException
                Try
                    ' The error response is closed before the next request so that its connection
                    ' is released.
                    If Not ex.Response Is Nothing Then
                        Try
                            ex.Response.Close()
                        Catch ex2 As Exception
                        End Try
                    End If

                    hwRq = WebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & QueryString)
                    hwRq.Timeout = GetWebTimeout()

                    NetError = 0

                    hwRs = hwRq.GetResponse()

                Catch ex2 As WebException
                    Try
                        If Not ex2.Response Is Nothing Then
                            Try
                                ex2.Response.Close()
                            Catch ex3 As Exception
                            End Try
                        End If

                        hwRq = WebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & QueryString)
                        hwRq.Timeout = GetWebTimeout()
                        hwRs = hwRq.GetResponse()

                    Catch ex3 As WebException
                        If Not ex3.Response Is Nothing Then
                            Try
                                ex3.Response.Close()
                            Catch ex4 As Exception
                            End Try
                        End If

                        NetError = ex.Status
                        TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
                        TransactionStatus = TransactionStatus And -2

                        Log("Network error: " & ex.Status & "," & ex.Message)

                        ' For example, a timeout on all three attempts returns "-2," followed by
                        ' the first exception's status value and message.
                        Return "-2," & ex.Status & "," & ex.Message
                    End Try

                End Try

            Catch ex As Exception
                Try
                    If Not hwRs Is Nothing Then
                        Try
                            hwRs.Close()
                        Catch ex2 As Exception
                        End Try
                    End If

                    ' Exceptions other than WebException take the same two-retry path. If both
                    ' retries fail, the result is "-2,-1," plus the first message, with NetError
                    ' set to -1.
                    hwRq = WebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & QueryString)
                    hwRq.Timeout = GetWebTimeout()

                    NetError = 0

                    hwRs = hwRq.GetResponse()

                Catch ex2 As Exception
                    Try
                        If Not hwRs Is Nothing Then
                            Try
                                hwRs.Close()
                            Catch ex3 As Exception
                            End Try
                        End If

                        hwRq = WebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & QueryString)
                        hwRq.Timeout = GetWebTimeout()

                        NetError = 0

                        hwRs = hwRq.GetResponse()

                    Catch ex3 As Exception

                        NetError = -1
                        TransactionStatus = TransactionStatus Or TransactionStatusEnum.AUTHORIZE_NET_FAILURE
                        TransactionStatus = TransactionStatus And -2

                        Log("Unknown Error: " & ex3.Message)

                        Return "-2,-1," & ex.Message
                    End Try

                End Try

            End Try

            ' The whole reply is read and split on commas, and the first field is the result code.
            Dim l() As String = Split(New System.IO.StreamReader(hwRs.GetResponseStream, Encoding.ASCII).ReadToEnd(), ",")

            ' The reply has already been copied into l, so the response is closed immediately.
            Try
                hwRs.Close()
            Catch ex As Exception
            End Try

            retry = 0

            ' A first field of "PT" means the reply is not yet final, so StatusLast is polled once
            ' a second. The retry counter counts both failed and successful polls, and the loop
            ' exits once it exceeds 5, so at most six polls are made. The last reply is then used
            ' even if it still reads "PT".
            Do While l(0) = "PT"

                Thread.Sleep(1000)

                hwRq = WebRequest.Create("https://" & GetHost() & "/POS/StatusLast" & QueryString)
                hwRq.Timeout = GetWebTimeout()
                NetError = 0

                Try
                    hwRs = hwRq.GetResponse
                Catch ex As WebException
                    Try
                        ' ex.Response may be Nothing here, and the surrounding Try swallows the
                        ' resulting error.
                        ex.Response.Close()
                    Catch ex2 As Exception
                    End Try
                    retry = retry + 1
                    If retry > 5 Then
                        Exit Do
                    End If
                    Continue Do
                End Try

                l = Split(New System.IO.StreamReader(hwRs.GetResponseStream, Encoding.ASCII).ReadToEnd(), ",")
                Try
                    hwRs.Close()
                Catch ex2 As Exception
                End Try
                retry = retry + 1
                If retry > 5 Then
                    Exit Do
                End If

            Loop

            ' For example, the reply "00,123456" gives l(0)="00" and l(1)="123456", sets
            ' TRANSACTION_OK and returns "00,123456". Codes other than "00" and "T0" are returned
            ' without setting any status flag.
            If l.Length > 1 Then
                Log(l(0) & "," & l(1) & vbCrLf)

                If l(0) = "00" Then
                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.TRANSACTION_OK
                ElseIf l(0) = "T0" Then
                    TransactionStatus = TransactionStatus Or TransactionStatusEnum.TEST_TRANSACTION_OK
                End If

            Else
                ' A reply with no comma has no second field, so "-3" is returned and the file is
                ' not renamed.
                Log(l(0) & ",0" & vbCrLf)
                TransactionStatus = TransactionStatus And -2
                Return "-3"
            End If

            ' The file is renamed after any multi-field reply, including declines, and a failed
            ' rename is ignored.
            Try
                File.Move(ResultPath, ResultPath & ".bak")
            Catch ex As Exception
                ' Don't care
            End Try

            TransactionStatus = TransactionStatus And -2

            Return l(0) & "," & l(1)

        Else
            Return CStr(-20)
        End If

    End Function

    ''' <summary>
    ''' Clears bit 16 of TransactionStatus and rewrites PROCESS_CODE by choice. If the code is
    ''' exactly "200000", debit gives "202000" and credit gives "203000"; any other value gives
    ''' "002000" or "003000". Because the check is on the exact string, a code already rewritten by
    ''' an earlier call takes the "00" branch.
    ''' </summary>
    Public Sub SetFSBChoice(ByVal debit As Boolean) Implements _P2100.SetFSBChoice


        ' And -65537 clears only bit 16 (value 65536). CancelRequestCardChoice clears the same
        ' bit.
        TransactionStatus = TransactionStatus And -65537

        If debit Then
            If PROCESS_CODE <> "200000" Then
                PROCESS_CODE = "002000"
            Else
                PROCESS_CODE = "202000"
            End If
        Else
            If PROCESS_CODE <> "200000" Then
                PROCESS_CODE = "003000"
            Else
                PROCESS_CODE = "203000"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Applies the same PROCESS_CODE rewrite and status change as SetFSBChoice.
    ''' </summary>
    Public Sub SetSwedbankChoice(ByVal debit As Boolean) Implements _P2100.SetSwedbankChoice

        SetFSBChoice(debit)

    End Sub

    ''' <summary>
    ''' Always returns 1. When ManagedTransaction is False, it only delegates to CancelTransaction.
    ''' Otherwise it clears bit 0, aborts and waits for each of the six worker threads, and then
    ''' resets all their running flags.
    ''' </summary>
    Public Function CancelManagedTransaction() As Integer Implements _P2100.CancelManagedTransaction

        If Not ManagedTransaction Then
            CancelTransaction()
            Return 1
        End If

        TransactionStatus = TransactionStatus And -2

        If Not CCTimer Is Nothing Then
            If CCTimer.IsAlive Then
                ' Abort is skipped for threads that are already stopped or have an abort pending.
                ' Join then blocks until the thread has ended, so the running flags below are
                ' cleared only after the threads are gone.
                If ((CCTimer.ThreadState And Threading.ThreadState.AbortRequested) <> Threading.ThreadState.AbortRequested) AndAlso ((CCTimer.ThreadState And Threading.ThreadState.Stopped) <> Threading.ThreadState.Stopped) Then
                    Try
                        CCTimer.Abort()
                    Catch e As Exception
                    End Try
                    Try
                        CCTimer.Join()
                    Catch e As Exception
                    End Try
                End If
            End If
        End If

        If Not FSBtimer Is Nothing Then
            If FSBtimer.IsAlive Then
                If ((FSBtimer.ThreadState And Threading.ThreadState.AbortRequested) <> Threading.ThreadState.AbortRequested) AndAlso ((FSBtimer.ThreadState And Threading.ThreadState.Stopped) <> Threading.ThreadState.Stopped) Then
                    Try
                        FSBtimer.Abort()
                    Catch e As Exception
                    End Try
                    Try
                        FSBtimer.Join()
                    Catch e As Exception
                    End Try
                End If
            End If
        End If

        If Not PINTimer Is Nothing Then
            If PINTimer.IsAlive Then
                If ((PINTimer.ThreadState And Threading.ThreadState.AbortRequested) <> Threading.ThreadState.AbortRequested) AndAlso ((PINTimer.ThreadState And Threading.ThreadState.Stopped) <> Threading.ThreadState.Stopped) Then
                    Try
                        PINTimer.Abort()
                    Catch e As Exception
                    End Try
                    Try
                        PINTimer.Join()
                    Catch e As Exception
                    End Try
                End If
            End If
        End If

        If Not AmountThread Is Nothing Then
            If AmountThread.IsAlive Then
                If ((AmountThread.ThreadState And Threading.ThreadState.AbortRequested) <> Threading.ThreadState.AbortRequested) AndAlso ((AmountThread.ThreadState And Threading.ThreadState.Stopped) <> Threading.ThreadState.Stopped) Then
                    Try
                        AmountThread.Abort()
                    Catch e As Exception
                    End Try
                    Try
                        AmountThread.Join()
                    Catch e As Exception
                    End Try
                End If
            End If
        End If

        If Not PersNoThread Is Nothing Then
            If PersNoThread.IsAlive Then
                If ((PersNoThread.ThreadState And Threading.ThreadState.AbortRequested) <> Threading.ThreadState.AbortRequested) AndAlso ((PersNoThread.ThreadState And Threading.ThreadState.Stopped) <> Threading.ThreadState.Stopped) Then
                    Try
                        PersNoThread.Abort()
                    Catch e As Exception
                    End Try
                    Try
                        PersNoThread.Join()
                    Catch e As Exception
                    End Try
                End If
            End If
        End If

        If Not AMTtimer Is Nothing Then
            If AMTtimer.IsAlive Then
                If ((AMTtimer.ThreadState And Threading.ThreadState.AbortRequested) <> Threading.ThreadState.AbortRequested) AndAlso ((AMTtimer.ThreadState And Threading.ThreadState.Stopped) <> Threading.ThreadState.Stopped) Then
                    Try
                        AMTtimer.Abort()
                    Catch e As Exception
                    End Try
                    Try
                        AMTtimer.Join()
                    Catch e As Exception
                    End Try
                End If
            End If
        End If

        ' All six flags are reset whether or not the matching thread existed or was still running.
        AmountThreadRunning = False
        PersNoThreadRunning = False
        CCTimerRunning = False
        FSBtimerRunning = False
        PINTimerRunning = False
        AMTtimerRunning = False

        Return 1

    End Function

    ''' <summary>
    ''' Each of the start, read-error, errorX3 and read-OK texts is built from its four rows by
    ''' BuildDisplayText. The four texts are passed to HFT_StartCard, whose result is returned
    ''' unchanged.
    ''' </summary>
    Public Function RequestCard( _
    ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, _
    ByVal readErrorRow0 As String, ByVal readErrorRow1 As String, ByVal readErrorRow2 As String, ByVal readErrorRow3 As String, _
    ByVal readErrorX3Row0 As String, ByVal readErrorX3Row1 As String, ByVal readErrorX3Row2 As String, ByVal readErrorX3Row3 As String, _
    ByVal readOKRow0 As String, ByVal readOKRow1 As String, ByVal readOKRow2 As String, ByVal readOKRow3 As String) As Integer _
    Implements _P2100.RequestCard

        Dim startText As String
        Dim errorText As String
        Dim errorX3Text As String
        Dim okText As String

        startText = BuildDisplayText(startRow0, startRow1, startRow2, startRow3)
        errorText = BuildDisplayText(readErrorRow0, readErrorRow1, readErrorRow2, readErrorRow3)
        errorX3Text = BuildDisplayText(readErrorX3Row0, readErrorX3Row1, readErrorX3Row2, readErrorX3Row3)
        okText = BuildDisplayText(readOKRow0, readOKRow1, readOKRow2, readOKRow3)

        Return HFT_StartCard(startText, errorText, errorX3Text, okText)

    End Function


    ''' <summary>
    ''' Passes an empty string for all four display texts.
    ''' </summary>
    Public Function RequestCard() As Integer Implements _P2100.RequestCard

        Return HFT_StartCard("", "", "", "")

    End Function


    ''' <summary>
    ''' Returns 1 whether or not a card request was running. When CCTimer exists, it is aborted
    ''' without waiting, and then the status bit and flag are cleared and the wait text is shown.
    ''' </summary>
    Public Function CancelRequestCard() As Integer Implements _P2100.CancelRequestCard

        If Not CCTimer Is Nothing Then
            Try
                CCTimer.Abort()
            Catch ex As Exception
            End Try

            ' And -16385 clears only bit 14 (value 16384).
            TransactionStatus = TransactionStatus And -16385
            CCTimerRunning = False
            HFT_TextTD("", "Please wait...", "")
        End If

        Return 1

    End Function


    ''' <summary>
    ''' Builds the start and OK texts from four rows each and returns HFT_FSB_Konto_Cred's result
    ''' unchanged.
    ''' </summary>
    Public Function RequestCardChoice(ByVal startRow0 As String, ByVal startRow1 As String, ByVal startRow2 As String, ByVal startRow3 As String, _
    ByVal OkRow0 As String, ByVal OkRow1 As String, ByVal OkRow2 As String, ByVal OkRow3 As String) As Integer Implements _P2100.RequestCardChoice

        Dim startText As String
        Dim okText As String

        startText = BuildDisplayText(startRow0, startRow1, startRow2, startRow3)
        okText = BuildDisplayText(OkRow0, OkRow1, OkRow2, OkRow3)

        Return HFT_FSB_Konto_Cred(startText, okText)

    End Function


    Public Function RequestCardChoice() As Integer Implements _P2100.RequestCardChoice

        ' Passes an empty string for both display texts.
        Return HFT_FSB_Konto_Cred("", "")

    End Function


    ''' <summary>
    ''' Acts only when FSBtimerRunning is set and FSBtimer exists. It aborts the thread without
    ''' waiting and clears bit 16, the same bit SetFSBChoice clears.
    ''' </summary>
    Public Sub CancelRequestCardChoice() Implements _P2100.CancelRequestCardChoice

        If FSBtimerRunning Then

            If Not FSBtimer Is Nothing Then
                Try
                    FSBtimer.Abort()
                Catch ex As Exception
                End Try

                TransactionStatus = TransactionStatus And -65537
                HFT_TextTD("", "Please wait...", "")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the stored card data trimmed and masked according to the security level. Nothing or
    ''' an empty string gives "".
    ''' </summary>
    Public Function GetCardData() As String Implements _P2100.GetCardData

        Dim pos As Integer

        If PAN Is Nothing Then Return ""
        If PAN = "" Then Return ""

        GetCardData = PAN

        ' InStr is 1-based, so Left(PAN, pos + 4) keeps everything up to "=" plus four more
        ' characters. For example, "4111111111111111=2512101" has "=" at 17 and is cut to the 21
        ' characters "4111111111111111=2512".
        pos = InStr(PAN, "=")
        If pos > 0 Then
            GetCardData = Left(PAN, pos + 4)
        End If

        ' At the FULL or UNMASKED level the trimmed value is returned without masking.
        If CheckSecurityLevel("FULL") Or CheckSecurityLevel("UNMASKED") Then
            Exit Function
        Else
            If pos > 0 Then
                ' has track2
                GetCardData = StrDup(Len(GetCardData) - 9, "*") & Right(GetCardData, 9)
            Else
                ' track2 not available
                Try
                    ' "4111111111111111" gives 12 asterisks followed by "1111". Fewer than four
                    ' characters makes StrDup's count negative, which throws and yields "".
                    GetCardData = StrDup(Len(GetCardData) - 4, "*") & Right(GetCardData, 4)
                Catch ex As Exception
                    GetCardData = ""
                End Try
            End If
        End If

    End Function

    ''' <summary>
    ''' The value is stored as given. Trimming and masking happen only when GetCardData reads it.
    ''' </summary>
    Public Sub SetCardData(ByVal cardData As String) Implements _P2100.SetCardData

        PAN = cardData

    End Sub

End Class
