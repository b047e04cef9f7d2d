Imports System.Runtime.InteropServices
Imports DevPower.Net.FTP
Imports System.Threading
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32


Partial Public Class P2100

    Implements _P2100

#Region "Transaction status control"

    ''' <summary>
    ''' Bit flags that are combined into TransactionStatus with Or and cleared with And Not. Each
    ''' value is a single power of two, from 1 up to &amp;H100000 (2^20). Two pairs share a bit:
    ''' AMMOUNT_CONFIRMED and AMOUNT_CONFIRMED are both &amp;H400, and WAITING_FOR_FSB and
    ''' WAITING_FOR_SWEDBANK are both &amp;H10000. Setting or testing one name of a pair therefore
    ''' sets or tests the other as well.
    ''' </summary>
    Public Enum TransactionStatusEnum

        TRANSACTION_ACTIVE = &H1
        TRANSACTION_OK = &H2
        CARD_OK = &H4
        NOT_CREDITCARD = &H8
        ONLINE_AUTHORIZATION = &H10
        REQUIRE_PIN = &H20
        CASH_WITHDRAWAL_NOT_ALLOWED = &H40
        NO_PIN = &H80
        PIN_ENTERED = &H100
        WAITING_FOR_AMMOUNT_CONFIRM = &H200
        AMMOUNT_CONFIRMED = &H400
        AMOUNT_CONFIRMED = &H400
        AUTHORIZE_NET_FAILURE = &H800
        DECLINED = &H1000
        TEST_TRANSACTION_OK = &H2000
        WAITING_FOR_CARD = &H4000
        WAITING_FOR_PIN = &H8000
        WAITING_FOR_FSB = &H10000
        WAITING_FOR_SWEDBANK = &H10000
        WAITING_FOR_AUTHORIZE = &H20000
        ABORT_BY_CUSTOMER = &H40000
        WAITING_FOR_PERSNO = &H80000
        WAITING_FOR_AMOUNT = &H100000
    End Enum

    ''' <summary>
    ''' Class-internal names for some of the same bits. Each member equals a TransactionStatusEnum
    ''' value, so the two enums can be mixed in one mask.
    ''' </summary>
    Protected Enum TransactionStatusConstants
        InProgress = TransactionStatusEnum.TRANSACTION_ACTIVE
        Authorized = TransactionStatusEnum.TRANSACTION_OK
        OnlinePINRequest = TransactionStatusEnum.REQUIRE_PIN
        NoPINFlag = TransactionStatusEnum.NO_PIN
        NetworkError = TransactionStatusEnum.AUTHORIZE_NET_FAILURE
        Declined = TransactionStatusEnum.DECLINED
        TestTransaction = TransactionStatusEnum.TEST_TRANSACTION_OK
        Authorizing = TransactionStatusEnum.WAITING_FOR_AUTHORIZE
    End Enum

#End Region

#Region "Public interface"

    'Info response functions

    Public Function InfoResponse(ByVal ActionCommand As String, Optional ByVal Response As String = "") As Integer Implements _P2100.InfoResponse
        Return -99

    End Function

    Public Sub SetReceiptDelimiterToken(ByVal NewToken As String) Implements _P2100.SetReceiptDelimiterToken
        ReceiptDelimiterToken = NewToken
    End Sub

    Public Function GetInfoEvent() As String Implements _P2100.GetInfoEvent
        Return ""
    End Function

#End Region

#Region "Not IPC related functions"

    ''' <summary>
    ''' Nothing or empty text gives exactly 16 spaces, which is one blank row. Otherwise a set of
    ''' accented and currency characters is mapped to the terminal's own characters, and the
    ''' &lt;datetime&gt;, &lt;date&gt; and &lt;time&gt; tags are handled as special cases. Plain
    ''' text is only cut to 64 characters and is never padded here.
    ''' </summary>
    Private Function ParseDisplayText(ByVal text As String) As String
        ' this function translates the display text string that comes as PS101 parameter data from the P2100 to a
        ' string that can be displayed on the P2100. The problems that has to be solved is due to the various display
        ' modes the P2100 can be set into. The string is evaluated to see if it contains any of the reserved display
        ' variables.

        Dim intLength As Integer

        If text Is Nothing Then Return "                "
        If text = String.Empty Then Return "                "

        ' replace the UTF non-displayable characters with a suitable representation for the P2100 equivalent
        text = Replace(text, ChrW(&HE5), CHAR_Å) ' å
        text = Replace(text, ChrW(&HE4), CHAR_Ä) ' ä
        text = Replace(text, ChrW(&HF6), CHAR_Ö) ' ö
        text = Replace(text, ChrW(&HC5), CHAR_CAPITAL_Å) ' Å
        text = Replace(text, ChrW(&HC4), CHAR_CAPITAL_Ä) ' Ä
        text = Replace(text, ChrW(&HD6), CHAR_CAPITAL_Ö) ' Ö
        text = Replace(text, ChrW(&H20AC), CHAR_EURO) ' €
        text = Replace(text, ChrW(&HE6), "{") ' æ
        text = Replace(text, ChrW(&HF8), "|") ' ø
        text = Replace(text, ChrW(&HC6), "[") ' Æ
        text = Replace(text, ChrW(&HD8), "\") ' Ø

        ' Replace all <date> with nothing, save in temp and measure the length.
        ' Then replace all <time> with nothing and measure the length
        ' If variablename is not alone on the line, return a textstring instead
        ' Otherwise pad the variable with spaces.

        If InStr(text, "<datetime>") Then Return "<datetime>"

        Dim s As String

        ' With both <date> and <time> present, at most one separating character may remain.
        ' "<date> <time>" leaves " " and is returned unchanged. "<date><time>" leaves "" and gets
        ' one space appended. Anything longer gives DisplayTextFormatError. InStr returns a
        ' position, and any nonzero position counts as True.
        If InStr(text, "<date>") Then
            s = Replace(text, "<date>", "")
            If InStr(s, "<time>") Then
                s = Replace(s, "<time>", "")
                intLength = Len(s)
                If intLength = 1 Then
                    Return text
                ElseIf intLength = 0 Then
                    Return text + " "
                Else
                    Return DisplayTextFormatError
                End If
            Else
                ' Text around a lone <date> is padded to at least 6 characters. For example,
                ' "<date>ab" leaves "ab" (length 2), so 4 spaces are appended. The 16-character
                ' cut applies to the whole text, tag included.
                intLength = Len(s)
                If intLength < 6 Then
                    text = text + Space(6 - intLength)
                ElseIf intLength > 16 Then
                    Return Left(text, 16)
                End If
                Return text
            End If
        End If

        If InStr(text, "<time>") Then
            s = Replace(text, "<time>", "")
            If InStr(s, "<date>") Then
                s = Replace(s, "<date>", "")
                intLength = Len(s)
                If intLength = 1 Then
                    Return text
                ElseIf intLength = 0 Then
                    Return text + " "
                Else
                    Return DisplayTextFormatError
                End If
            Else
                ' The same rule as for <date>, but with a minimum of 11 surrounding characters.
                ' For example, "<time>Kl" leaves "Kl" (length 2), so 9 spaces are appended.
                intLength = Len(s)
                If intLength < 11 Then
                    text = text + Space(11 - intLength)
                ElseIf intLength > 16 Then
                    Return Left(text, 16)
                End If
                Return text
            End If
        End If

        'If not date or time, return the text, but make sure it isn't more than 64 characters.
        If Len(text) > 64 Then
            ' Plain text keeps its length up to 64 characters; shorter text is returned as it is.
            text = Left(text, 64)
        ElseIf Len(text) < 16 Then
            'common code shall take care of the padding of text
        End If

        Return text
    End Function

    ''' <summary>
    ''' Luhn check over the digits of strCard. Example "79927398713": reversed it is "31789372997",
    ''' weighted 1,2,1,2… from the right. The doubled 8 becomes 16 and adds 1+6; the doubled 9
    ''' becomes 18 and adds 1+8. The sum is 70, and 70 Mod 10 = 0, so the result is True. A
    ''' non-numeric character makes CDbl throw. An empty string gives a sum of 0 and returns True.
    ''' </summary>
    Private Function ValidateCard(ByVal strCard As String) As Boolean

        ' Luhn algorithm Mod10 validation
        Dim i, Weight As Integer
        Dim Sum As Integer
        Dim cardLength As Integer = Strings.Len(strCard)
        i = 1

        ' For these prefixes the loop starts further into the reversed string. The 6 rightmost
        ' digits (or 8, for 75260019) are left out of the sum. Weights still follow the position
        ' counted from the right end, not from the start of the checked part.
        If Strings.Left(strCard, 6) = "560194" Or Strings.Left(strCard, 8) = "97522123" Or Strings.Left(strCard, 8) = "97522130" Then
            i = 7
        ElseIf Strings.Left(strCard, 8) = "75260019" Then
            i = 9
        End If
        strCard = StrReverse(strCard)

        While i <= cardLength
            If (i Mod 2 = 0) Then
                Weight = 2
            Else
                Weight = 1
            End If
            Dim Prod = CInt(CDbl(Mid(strCard, i, 1)) * Weight)
            ' Prod Mod 10 + Int(Prod / 10) is the digit sum of a product of at most 18. For
            ' example, 16 gives 6 + 1 = 7.
            Sum += Prod Mod 10 + Int(Prod / 10)
            i = i + 1
        End While

        If Sum Mod 10 = 0 Then Return True Else Return False

    End Function

    ' Personnummer (and later PIN)


    Private Function NoPin(Optional ByVal message As String = "") As Integer

        Dim EventThread As Thread

        Dim RetVal As Integer = 1

        ' All stored PIN data is cleared first, so GetPinData and GetPinMac return "" for a
        ' transaction that goes on without PIN. Because PIN is False, HFT_PIN_Request returns 0 in
        ' an unmanaged transaction.
        PIN = False
        PINBLOCK = ""
        PINSTR = ""
        PINKEY = ""
        RawPinData = ""
        PIN_MAC = ""

        ' Personnummer functions

        If PersNo = "" Or PersNo Is Nothing Then ' If no personnummer stored then
            ' A caller's message goes through SetText; otherwise a default three-row prompt is
            ' chosen by GetTerminalLanguage, where 0 selects the Swedish text. The return value of
            ' this display call becomes the method's result.
            If message <> "" Then
                RetVal = SetText(message, 0, False)
            Else
                If GetTerminalLanguage() = 0 Then
                    RetVal = HFT_TextTD("", "L{mna ID till", "kass|r")
                Else
                    RetVal = HFT_TextTD("Please give your", "ID or PASSPORT", "to the cashier!")
                End If
            End If
            ' The bit is set before the event and the waiting thread start, because PersNo_Timer
            ' loops for as long as the bit is set.
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_PERSNO
            Dim e As New PersNoRequiredEventArgs
            ' The event is raised on its own thread so this call does not wait for the handlers.
            EventThread = New Thread(AddressOf RaisePersonnummerRequiredEvent)
            EventThread.Start(e)
            If ManagedTransaction = False Then
                ' At most one PersNo_Timer runs at a time. A second call while it waits only shows
                ' the prompt and raises the event again. Thread.Sleep(0) gives up the rest of the
                ' time slice so the new thread can start.
                If PersNoThreadRunning = False Then
                    PersNoThreadRunning = True
                    PersNoThread = New Thread(AddressOf PersNo_Timer)
                    PersNoThread.Start()
                    Thread.Sleep(0)
                End If
            End If
        Else
            ' When a personnummer is already known, the wait bit is cleared and an unmanaged
            ' transaction goes straight to the amount. A managed one returns 1 and leaves the next
            ' step to the caller.
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_PERSNO
            If ManagedTransaction = False Then
                RetVal = HFT_Amount_Request("", "")
            End If
        End If
        Return RetVal

    End Function

    ' Data Encryption

    Private Function EncryptDataToFile(ByVal data As String, ByVal filename As String) As Boolean
        ' The key depends on the file's creation time, which is read back after the file is
        ' created. The file must keep that creation time for DecryptDataFromFile to rebuild the
        ' same key.
        Dim Seed As DateTime
        ' A bare file name is placed in the current directory, and a missing directory is created.
        ' Any I/O failure returns False without throwing.
        If System.IO.Path.GetDirectoryName(filename) = String.Empty Then
            filename = Directory.GetCurrentDirectory & "\" & filename

        ElseIf Not Directory.Exists(Path.GetDirectoryName(filename)) Then
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(filename))
            Catch ex As Exception
                Return False
            End Try
        End If
        ' An existing file is deleted first, so File.Create makes a new file with a new creation
        ' time.
        If (File.Exists(filename)) Then
            Try
                File.Delete(filename)
            Catch ex As Exception
                Return False
            End Try
        End If


        Dim FileOut As FileStream
        Try
            FileOut = File.Create(filename)
        Catch ex As Exception
            Return False
        End Try
        Try
            Seed = File.GetCreationTime(filename)
        Catch ex As Exception
            Return False
        End Try
        Dim ms As New MemoryStream()

        Dim DefaultEncoding = System.Text.Encoding.Default
        ' The key string interleaves pairs of characters from GetTellusPayID with the seconds,
        ' hour, minute, month, year and day of the creation time, plus fixed characters. With an
        ' ID of at least 8 characters and one byte per character in the default encoding, the key
        ' is 1+2+1+2+1+2+2+1+2+2+1+2+1+2+1+4+1+2+1+1 = 32 bytes.
        Dim KeyDataSource As String = vbLf & Mid(GetTellusPayID(), 1, 2) & Chr(230) & Format(Seed, "ss") & Chr(20) & Mid(GetTellusPayID(), 3, 2) & Format(Seed, "HH") & Chr(201) & Mid(GetTellusPayID(), 5, 2) & Format(Seed, "mm") & Chr(16) & Mid(GetTellusPayID(), 7, 2) & Chr(222) & Format(Seed, "MM") & Chr(1) & Format(Seed, "yyyy") & Chr(238) & Format(Seed, "dd") & Chr(135) & Chr(127)
        Dim KeySource() As Byte = DefaultEncoding.GetBytes(KeyDataSource)
        Dim doAESCrypt As New RijndaelManaged

        doAESCrypt.Key = KeySource
        ' A fresh random IV is generated for each write and stored in the file, so writing the
        ' same data twice gives different file content.
        doAESCrypt.GenerateIV()
        Dim doEncode As RijndaelManagedTransform = doAESCrypt.CreateEncryptor(doAESCrypt.Key, doAESCrypt.IV)

        Dim encryptStream As New CryptoStream(ms, _
           doEncode, CryptoStreamMode.Write)
        Try
            encryptStream.Write(System.Text.Encoding.Default.GetBytes(data), 0, _
            data.Length)
        Catch ex As Exception
            Return False
        End Try

        Try
            encryptStream.Close()
        Catch ex As Exception
            Return False
        End Try

        ms.Close()
        Dim InitVector() As Byte = doAESCrypt.IV
        doAESCrypt.Clear()
        ' The file content is assembled as strings in the default encoding: the IV (16 bytes),
        ' then the ciphertext, then the SHA-1 hash (20 bytes) of those two. The whole is then
        ' Base64-encoded. DecryptDataFromFile takes it apart in the same order.
        Dim HashSource As String = Encoding.Default.GetString(ms.ToArray())
        Dim hash() As Byte = Nothing


        KeySource = Nothing
        HashSource = Encoding.Default.GetString(InitVector) & HashSource

        ' The hash covers the IV and the ciphertext, not the plain data, so a change to either is
        ' detected on reading.
        hash = SHA1.Create().ComputeHash(System.Text.Encoding.Default.GetBytes(HashSource))
        Dim tempString As String = System.Text.Encoding.Default.GetString(hash)
        HashSource = System.Convert.ToBase64String(System.Text.Encoding.Default.GetBytes(HashSource & tempString))

        FileOut.Write(System.Text.Encoding.Default.GetBytes(HashSource), 0, HashSource.Length)
        FileOut.Flush()
        FileOut.Close()

        Return True
    End Function

    Private Function DecryptDataFromFile(ByVal filename As String) As String
        ' Every failure returns String.Empty: a missing or unreadable file, bad Base64, a hash
        ' mismatch or a decryption error. A stored empty value also comes back as String.Empty, so
        ' the two cases cannot be told apart.
        Dim Seed As DateTime
        Dim FileInBuffer As String
        Dim CipherHash As String
        Dim DataHash() As Byte
        Dim CleanHash As String
        If (File.Exists(filename)) Then
            Try
                FileInBuffer = File.ReadAllText(filename)
            Catch ex As Exception
                Return String.Empty
            End Try
        Else
            Return String.Empty

        End If

        Try
            Seed = File.GetCreationTime(filename)
        Catch ex As Exception
            Return String.Empty
        End Try

        Try
            FileInBuffer = Encoding.Default.GetString(System.Convert.FromBase64String(FileInBuffer))
        Catch ex As Exception
            Return String.Empty
        End Try
        ' 160 \ 8 = 20, the length of a SHA-1 hash. The last 20 characters are therefore the
        ' stored hash, and the rest is the IV plus the ciphertext.
        CipherHash = Strings.Right(FileInBuffer, 160 \ 8)
        FileInBuffer = Strings.Left(FileInBuffer, FileInBuffer.Length - 160 \ 8)
        DataHash = System.Security.Cryptography.SHA1.Create().ComputeHash(Encoding.Default.GetBytes(FileInBuffer))
        CleanHash = Encoding.Default.GetString(DataHash)
        ' The hash is compared before any key is built, so a file changed after writing returns
        ' String.Empty without being decrypted.
        If Not CleanHash = CipherHash Then
            Return String.Empty
        Else
            Dim DefaultEncoding = System.Text.Encoding.Default

            ' This is the same key string as in EncryptDataToFile, built from the creation time
            ' read above. A file copied or recreated with a different creation time gives a
            ' different key.
            Dim KeyDataSource As String = vbLf & Mid(GetTellusPayID(), 1, 2) & Chr(230) & Format(Seed, "ss") & Chr(20) & Mid(GetTellusPayID(), 3, 2) & Format(Seed, "HH") & Chr(201) & Mid(GetTellusPayID(), 5, 2) & Format(Seed, "mm") & Chr(16) & Mid(GetTellusPayID(), 7, 2) & Chr(222) & Format(Seed, "MM") & Chr(1) & Format(Seed, "yyyy") & Chr(238) & Format(Seed, "dd") & Chr(135) & Chr(127)
            Dim KeySource() As Byte = DefaultEncoding.GetBytes(KeyDataSource)
            Dim doAESCrypt As New RijndaelManaged

            doAESCrypt.Key = KeySource
            ' The first 16 characters are the IV written by EncryptDataToFile; the remaining
            ' characters are the ciphertext.
            doAESCrypt.IV = System.Text.Encoding.Default.GetBytes((Strings.Left(FileInBuffer, 16)))
            FileInBuffer = Strings.Right(FileInBuffer, FileInBuffer.Length - 16)
            Dim doDeCode As RijndaelManagedTransform = doAESCrypt.CreateDecryptor(doAESCrypt.Key, doAESCrypt.IV)

            Dim msr As New MemoryStream()
            Dim decryptStream As New CryptoStream(msr, _
              doDeCode, CryptoStreamMode.Write)

            Try
                decryptStream.Write(System.Text.Encoding.Default.GetBytes(FileInBuffer), 0, _
                FileInBuffer.Length)
            Catch ex As Exception
                Return String.Empty
            End Try

            Try
                decryptStream.Close()
            Catch ex As Exception
                Return String.Empty
            End Try

            msr.Close()
            doAESCrypt.Clear()
            KeySource = Nothing
            Return Encoding.Default.GetString(msr.ToArray())
        End If
    End Function


    ''' <summary>
    ''' The value is kept in the per-user VB settings store under this application and section. "-1"
    ''' is returned when no value has been saved.
    ''' </summary>
    Private Function GetOfflineTransactionID() As String
        Return GetSetting("Talnedor POSiTION P2100", "Settings", "OfflineTransactionID", "-1")
    End Function

    ''' <summary>
    ''' Writes the value that GetOfflineTransactionID reads, under the same application, section and
    ''' key.
    ''' </summary>
    Private Sub SetOfflineTransactionID(ByVal OfflineTransactionID As String)
        SaveSetting("Talnedor POSiTION P2100", "Settings", "OfflineTransactionID", OfflineTransactionID)
    End Sub


#End Region

#Region "Only for K1200"

    ''' <summary>
    ''' Returns True only when a K1200 terminal answers "1" to the command sent here. Any other
    ''' terminal type, a failed connection, a failed write, a read error or a timeout gives False.
    ''' </summary>
    Public Function UnlockPED() As Boolean Implements _P2100.UnlockPED

        Dim cData As String
        Dim blen As Integer = 0
        cData = ""

        ' The length of this pre-filled string sets how many characters PS101ReadString may
        ' return. The reply is cut to the count actually read.
        Dim InString As String = ";;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;;"
        Dim InLen As Integer = 0
        Dim reply As String = ""

        If isK1200 = False Then
            Return False
        End If

        ' Check that P2100 is connected
        If CheckConnectedAndConnect() < 0 Then
            Return False
        End If

        cData = Chr(27) & "e"
        blen = PS101WriteString(cData, Len(cData))
        If blen = OK Then
            ' The terminal is polled for its answer for at most a minute; a read error ends the wait.
            Dim wait_end As DateTime = Now.AddMinutes(1)
            ' Each read waits up to 200. Polling goes on while nothing or NO_DATA_RECEIVED comes
            ' back; any other count ends the loop.
            Do While (InLen = 0 Or InLen = NO_DATA_RECEIVED) And Now < wait_end
                InLen = PS101ReadString(InString, Len(InString), 200)
            Loop
            If InLen > 0 Then
                InString = Left(InString, InLen)
                ' NUL and ESC characters are stripped first, so only a bare "1" counts as
                ' unlocked.
                reply = StripNulAndEsc(InString)
                If reply = "1" Then
                    Return True ' unlocked
                Else
                    Return False ' not locked or not done
                End If
            End If
        End If

        Return False

    End Function


    ''' <summary>
    ''' On a K1200, reads the DAR string and returns True when the character right after the first
    ''' "SW" is "1", as in "…SW1…". "SW2", no "SW" at all, or another terminal type gives False.
    ''' </summary>
    Public Function GetLockStatus() As Boolean Implements _P2100.GetLockStatus

        If isK1200 = False Then
            Return False
        End If

        Dim DARstring As String = DAR()

        ' Look for SW1 or SW2
        Dim loc As Int32 = DARstring.IndexOf("SW")
        ' IndexOf gives -1 when "SW" is absent. Because the test is > 0, an "SW" at the very start
        ' is also treated as absent.
        If loc > 0 Then
            If DARstring.Substring(loc + 2, 1) = "1" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function


#End Region

#Region "Hidden Interfaces"

    Friend Sub Log(ByVal Text As String)

        ' The log path comes from the same settings store as the offline transaction ID, with a
        ' fixed default path when none is set.
        Dim LogPath As String = GetSetting("Talnedor POSiTION P2100", "Settings", "LogFile", "C:\Talnedor.log")

        ' Each call appends one timestamped line. Any failure to write is swallowed, so logging
        ' never throws to the caller.
        Try

            IO.File.AppendAllText(LogPath, Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Text & vbNewLine)

        Catch ex As Exception

        End Try

    End Sub

    Private Function LRC(ByVal strIn As String) As String

        Return Comm_LRC(strIn)

    End Function

    ''' <summary>
    ''' Longitudinal redundancy check: every character of strIn XOR-ed together.
    ''' </summary>
    Private Function Comm_LRC(ByVal strIn As String) As String
        Dim lrcValue As Integer = 0
        ' Example: "AB" gives 65 Xor 66 = 3, so the result is Chr(3). An empty string gives
        ' Chr(0).
        For Each c As Char In strIn
            lrcValue = lrcValue Xor Asc(c)
        Next
        Return Chr(lrcValue)
    End Function

    ''' <summary>
    ''' What the terminal sent within 50 ms, or "" when nothing came.
    ''' </summary>
    Private Function ReadTerminalReply() As String
        ' The 200-character buffer sets the longest reply that can be read, and 50 is the timeout
        ' passed to PS101ReadString. A count of zero or a negative error count both give "".
        Dim szInBuffer As String = StrDup(200, ";")
        Dim nCount As Integer = PS101ReadString(szInBuffer, 200, 50)
        If nCount <= 0 Then Return ""
        Return Left(szInBuffer, nCount)
    End Function

    ''' <summary>
    ''' Raises an event through procedure on a new thread, as the other events are raised.
    ''' </summary>
    Private Sub StartEventThread(ByVal procedure As ParameterizedThreadStart, ByVal argument As Object)
        Dim EventThread As New Thread(procedure)
        EventThread.Start(argument)
    End Sub

    ''' <summary>
    ''' Shows the PIN screen (message, or the default) and the screen shown once the PIN is entered
    ''' (okMessage), then has the terminal take a PIN echoed at pinOutputPosition; PINTimer reads the
    ''' keys and the PIN data. An unmanaged transaction without PIN asks for none.
    ''' </summary>
    Private Function HFT_PIN_Request(ByVal p1 As String, ByVal retry As Boolean, ByVal p3 As Boolean, ByVal message As String, ByVal okMessage As String, ByVal pinOutputPosition As Integer) As Integer
        Dim szOutBuffer As String
        Dim nCount As Integer

        ' When no PIN is required (PIN is False) in an unmanaged transaction, nothing is shown or
        ' started and 0 is returned. A managed transaction goes on to the PIN screen regardless of
        ' PIN.
        If Not PIN And Not ManagedTransaction Then Return 0
        If message = "" Then
            If GetTerminalLanguage() = 0 Then
                ' The default first screen is the date and time, a blank 16-character row, the
                ' wrong-PIN row on a retry, and then the prompt. The retry texts are padded to 16
                ' so the prompt starts on the next row.
                message = Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & Space(16) & If(retry, "Fel PIN-kod     ", "") & "Ange PIN-kod"
            Else
                message = Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & Space(16) & If(retry, "Wrong PIN       ", "") & "Enter PIN"
            End If
        End If
        If okMessage = "" Then
            okMessage = Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & Space(16) & If(GetTerminalLanguage() = 0, "Vg v{nta...", "Please wait...")
        End If
        ' Both screens are sent in one write, each preceded by Chr(31) & "1", with a closing
        ' Chr(31). Then ESC "[" & position & "p" follows; for position 45 the tail is ESC "[45p".
        szOutBuffer = Chr(31) & "1" & ReplaceDateTime(message) & Chr(31) & "1" & ReplaceDateTime(okMessage) & Chr(31)
        szOutBuffer = szOutBuffer & Chr(27) & "[" & pinOutputPosition & "p"

        ' WAITING_FOR_PIN is set and the earlier PIN_OK and PIN_NOK results are cleared before the
        ' write, so a retry does not keep the old outcome.
        TransactionStatus = (TransactionStatus Or TransactionStatusEnum.WAITING_FOR_PIN) And Not (_Res.PIN_OK Or _Res.PIN_NOK)
        nCount = PS101WriteString(szOutBuffer, Len(szOutBuffer))
        ' PINTimer starts only when the write returned OK and no reader is already running, so
        ' repeated requests share one reader thread. The write result is returned in either case.
        If nCount = OK And Not PINTimerRunning Then
            PINTimerRunning = True
            PINTimer = New Thread(AddressOf PINTimer_Timer)
            PINTimer.Start()
        End If
        Return nCount
    End Function

    ''' <summary>
    ''' Reads the PIN entry: "*" for each digit, the cancel key "0C", ESC "[0n" when OK was pressed
    ''' with no PIN, otherwise the PIN data (PIN block and key serial number, in hex). Unmanaged, the
    ''' amount is asked for next.
    ''' </summary>
    Private Sub PINTimer_Timer()
        Dim reply As String
        Try
            ' The loop has no timeout. It ends on the first non-empty reply other than "*", or
            ' when the thread is aborted. Each "*" raises PinKeyPressedEvent on its own thread.
            Do
                reply = ReadTerminalReply()
                If reply = "*" Then
                    StartEventThread(AddressOf RaisePinKeyPressedEvent, New PinKeyPressedEventArgs(reply))
                ElseIf reply <> "" Then
                    Exit Do
                End If
                Thread.Sleep(SleepTime)
            Loop
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_PIN
            ' Cancel sets Aborted_by_customer and raises the event with the abort flag; no further
            ' step is started here.
            If reply = "0C" Then
                TransactionStatus = TransactionStatus Or _Res.Aborted_by_customer
                StartEventThread(AddressOf RaisePinEnteredEvent, New PinEnteredEventArgs("", "", False, False, True))
            ElseIf Not Is_PINData_OK(reply) Then
                TransactionStatus = TransactionStatus Or _Res.PIN_NOK
                StartEventThread(AddressOf RaisePinEnteredEvent, New PinEnteredEventArgs("", "", False, True))
                If Not ManagedTransaction Then HFT_Amount_Request("", "")
            Else
                ' The MAC is fetched from the terminal right after the PIN data and stored
                ' together with it through SetPinData.
                SetPinData(reply, StripNulAndEsc(GetMAC()))
                TransactionStatus = TransactionStatus Or _Res.PIN_OK
                StartEventThread(AddressOf RaisePinEnteredEvent, New PinEnteredEventArgs(RawPinData, PIN_MAC, True))
                If Not ManagedTransaction Then
                    ' If no amount is set yet, only the Start_Amount_Timer bit is set, and that
                    ' bit holds Amount_Timer in its wait loop. If an amount is set, it is shown
                    ' for confirmation at once.
                    If Cont_Amount = "" Then
                        TransactionStatus = TransactionStatus Or _Res.Start_Amount_Timer
                    Else
                        HFT_Amount_Request("", "")
                    End If
                End If
            End If
        Catch ex As ThreadAbortException
        End Try
        ' The runtime raises a ThreadAbortException again at the end of the Catch, so this reset
        ' runs only on a normal exit. CancelTransaction clears the flag itself after an abort.
        PINTimerRunning = False
    End Sub

    ''' <summary>
    ''' Shows the amount to confirm, "E [amount] - [vat]" (or message), and keyPressedMessage once a
    ''' key is pressed; AMTtimer reads the key. Without an amount the till is asked for it
    ''' (AmountRequiredEvent), and EnterAmount shows it.
    ''' </summary>
    Private Function HFT_Amount_Request(ByVal message As String, ByVal keyPressedMessage As String) As Integer
        Dim szOutBuffer As String
        Dim nCount As Integer = OK
        Dim Total As Long

        ' Without an amount, nothing is written to the terminal: the till is asked for the amount,
        ' nCount stays OK, and AMTtimer still starts and waits for both the amount and the confirm
        ' key.
        If Cont_Amount = "" Then
            TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_AMOUNT
            StartEventThread(AddressOf RaiseAmountRequiredEvent, New AmountRequiredEventArgs)
        Else
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_AMOUNT
            If message = "" Then
                ' Amounts are in hundredths, and an empty cashback counts as 0. Cont_Amount
                ' "12345" plus Cont_CashbackAmount "500" gives 12845, shown as 128.45. With
                ' Cont_Moms "2469" the row reads "E 128.45 - 24.69", padded or cut to 16
                ' characters.
                Total = Val(Cont_Amount) + Val(Cont_CashbackAmount)
                message = Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & Space(16) & Left("E " & Format(Total / 100, "0.00") & " - " & Format(Val(Cont_Moms) / 100, "0.00") & Space(16), 16) & If(GetTerminalLanguage() = 0, "OK / Avbryt", "OK / Cancel")
            End If
            If keyPressedMessage = "" Then
                keyPressedMessage = Format(DateTime.Now, DATE_TIME_FORMAT_STRING) & Space(16) & If(GetTerminalLanguage() = 0, "Vg v{nta...", "Please wait...")
            End If
            ' Same two-screen layout as the PIN request, ending with ESC "#P" instead of the PIN
            ' position command.
            szOutBuffer = Chr(31) & "1" & ReplaceDateTime(message) & Chr(31) & "1" & ReplaceDateTime(keyPressedMessage) & Chr(31) & Chr(27) & "#P"
            nCount = PS101WriteString(szOutBuffer, Len(szOutBuffer))
        End If
        ' The confirm bit is set in both branches, so it is on even while the amount is still
        ' missing.
        TransactionStatus = TransactionStatus Or TransactionStatusEnum.WAITING_FOR_AMMOUNT_CONFIRM
        If nCount = OK And Not AMTtimerRunning Then
            AMTtimerRunning = True
            AMTtimer = New Thread(AddressOf AMTtimer_Timer)
            AMTtimer.Start()
        End If
        Return nCount
    End Function

    ''' <summary>
    ''' Reads the key that confirms ("0E") or refuses ("0C") the amount shown. Unmanaged, a confirmed
    ''' amount goes to the host, unless the PIN was not entered and no personnummer is known yet.
    ''' </summary>
    Private Sub AMTtimer_Timer()
        Dim reply As String = ""
        Try
            ' A confirm key that arrives before Cont_Amount is set is ignored and polling goes on.
            ' The cancel key ends the wait at any time. There is no timeout.
            Do Until (reply = "0E" And Cont_Amount <> "") Or reply = "0C"
                Thread.Sleep(SleepTime)
                reply = ReadTerminalReply()
            Loop
            TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_AMMOUNT_CONFIRM
            If reply = "0E" Then
                TransactionStatus = TransactionStatus Or TransactionStatusEnum.AMOUNT_CONFIRMED
                StartEventThread(AddressOf RaiseAmountConfirmedEvent, New AmountConfirmedEventArgs(True, False, Asc("E")))
                ' An unmanaged confirm calls HFT_Authorize and then HFT_Cancel, but only when the
                ' PIN was not rejected or a personnummer is known. Otherwise nothing follows here.
                If Not ManagedTransaction And ((TransactionStatus And _Res.PIN_NOK) = 0 Or PersNo <> "") Then
                    HFT_Authorize()
                    HFT_Cancel()
                End If
            Else
                StartEventThread(AddressOf RaiseAmountConfirmedEvent, New AmountConfirmedEventArgs(False, True, Asc("C")))
                If Not ManagedTransaction Then
                    ' A refused amount in an unmanaged transaction sets
                    ' Timeout_after_DebitCredit_answer and calls HFT_Cancel; a managed transaction
                    ' only gets the event.
                    TransactionStatus = TransactionStatus Or _Res.Timeout_after_DebitCredit_answer
                    HFT_Cancel()
                End If
            End If
        Catch ex As ThreadAbortException
        End Try
        AMTtimerRunning = False
    End Sub

    ''' <summary>
    ''' Waits until the personnummer is entered (EnterPersonnummer clears WAITING_FOR_PERSNO), then,
    ''' unmanaged, asks for the amount.
    ''' </summary>
    Private Sub PersNo_Timer()
        Try
            ' Polls every SleepTime with no timeout. The loop ends only when another thread clears
            ' the bit or this thread is aborted.
            Do While (TransactionStatus And TransactionStatusEnum.WAITING_FOR_PERSNO) <> 0
                Thread.Sleep(SleepTime)
            Loop
            If Not ManagedTransaction Then HFT_Amount_Request("", "")
        Catch ex As ThreadAbortException
        End Try
        PersNoThreadRunning = False
    End Sub

    ''' <summary>
    ''' Waits for the amount after the PIN: asks the till for it and goes on once EnterAmount has
    ''' given it, to have it confirmed and sent to the host.
    ''' </summary>
    Private Sub Amount_Timer()
        ' This thread sets its own running flag. The PIN, amount-confirm and personnummer readers
        ' instead have their flags set by the code that starts them, before Start.
        AmountThreadRunning = True
        Try
            StartEventThread(AddressOf RaiseAmountRequiredEvent, New AmountRequiredEventArgs)
            ' Only another thread clearing Start_Amount_Timer ends this wait; there is no timeout.
            Do While (TransactionStatus And _Res.Start_Amount_Timer) <> 0
                Thread.Sleep(SleepTime)
            Loop
            HFT_Amount_Request("", "")
        Catch ex As ThreadAbortException
        End Try
        AmountThreadRunning = False
    End Sub

    ''' <summary>
    ''' Reads the card choice: the left soft key "01" (KONTO, an FSB account) or the right one "02"
    ''' (KREDIT), or the cancel key "0C". Unmanaged, the PIN is asked for next.
    ''' </summary>
    Private Sub FSBtimer_Timer()
        Dim reply As String = ""
        Try
            ' Replies other than these three are ignored, and polling has no timeout.
            Do Until reply = "01" Or reply = "02" Or reply = "0C"
                Thread.Sleep(SleepTime)
                reply = ReadTerminalReply()
            Loop
            ' Only cancel clears WAITING_FOR_FSB here; a card choice leaves the bit set.
            If reply = "0C" Then
                TransactionStatus = TransactionStatus And Not TransactionStatusEnum.WAITING_FOR_FSB
                StartEventThread(AddressOf RaiseCardChoiceEvent, New CardChoiceEventArgs(0, PROCESS_CODE, 0, True))
                If Not ManagedTransaction Then HFT_Cancel()
            Else
                SetFSBChoice(reply = "01")
                ' The event gets 1 for "01" and 0 for "02", plus the reply as a number, 1 or 2.
                ' For cancel it gets 0, 0 and the cancel flag.
                StartEventThread(AddressOf RaiseCardChoiceEvent, New CardChoiceEventArgs(If(reply = "01", 1, 0), PROCESS_CODE, CInt(reply)))
                ' 45 is the same PIN output position that the other default PIN requests use.
                If Not ManagedTransaction Then HFT_PIN_Request("", False, False, "", "", 45)
            End If
        Catch ex As ThreadAbortException
        End Try
        FSBtimerRunning = False
    End Sub
#End Region

#Region "Raise events"

    ''' <summary>
    ''' Each Raise method runs on the worker thread started for it, so handlers run there and not on
    ''' the thread that started the transaction. The argument must be the matching EventArgs type,
    ''' or DirectCast throws. The 10 ms sleeps before and after delay each event slightly.
    ''' </summary>
    Protected Overridable Sub RaiseAuthorizeEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As AuthorizeEventArgs = DirectCast(data, AuthorizeEventArgs)

        RaiseEvent AuthorizeEvent(e)

        Thread.Sleep(10)

    End Sub

    ''' <summary>
    ''' Started from SetCardNumberManual with the card data and PROCESS_CODE, after the status bits
    ''' for the card have been updated.
    ''' </summary>
    Protected Overridable Sub RaiseCardDrawnEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As CardDrawnEventArgs = DirectCast(data, CardDrawnEventArgs)

        RaiseEvent CardDrawnEvent(e)

        Thread.Sleep(10)

    End Sub

    ''' <summary>
    ''' Raised by FSBtimer_Timer for the left or right soft key, or for cancel.
    ''' </summary>
    Protected Overridable Sub RaiseCardChoiceEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As CardChoiceEventArgs = DirectCast(data, CardChoiceEventArgs)

        RaiseEvent CardChoiceEvent(e)


        Thread.Sleep(10)

    End Sub

    ''' <summary>
    ''' Raised by AMTtimer_Timer with either the confirm flag and "E" or the cancel flag and "C".
    ''' </summary>
    Protected Overridable Sub RaiseAmountConfirmedEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As AmountConfirmedEventArgs = DirectCast(data, AmountConfirmedEventArgs)

        RaiseEvent AmountConfirmedEvent(e)

        Thread.Sleep(10)

    End Sub

    ''' <summary>
    ''' Raised by NoPin each time it runs without a stored personnummer.
    ''' </summary>
    Protected Overridable Sub RaisePersonnummerRequiredEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As PersNoRequiredEventArgs = DirectCast(data, PersNoRequiredEventArgs)

        RaiseEvent PersonnummerRequiredEvent(e)

        Thread.Sleep(10)

    End Sub

    ''' <summary>
    ''' Raised once per PIN outcome by PINTimer_Timer: cancel, rejected data, or an accepted PIN
    ''' with its MAC.
    ''' </summary>
    Protected Overridable Sub RaisePinEnteredEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As PinEnteredEventArgs = DirectCast(data, PinEnteredEventArgs)

        RaiseEvent PinEnteredEvent(e)

        Thread.Sleep(10)

    End Sub

    ''' <summary>
    ''' Raised once for each "*" reply, so a handler sees every digit entered without ever receiving
    ''' the digit itself.
    ''' </summary>
    Protected Overridable Sub RaisePinKeyPressedEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As PinKeyPressedEventArgs = DirectCast(data, PinKeyPressedEventArgs)

        RaiseEvent PinKeyPressedEvent(e)

        Thread.Sleep(10)

    End Sub

    ''' <summary>
    ''' Raised from HFT_Amount_Request when no amount is set, and from Amount_Timer.
    ''' </summary>
    Protected Overridable Sub RaiseAmountRequiredEvent(ByVal data As Object)

        Thread.Sleep(10)
        Dim e As AmountRequiredEventArgs = DirectCast(data, AmountRequiredEventArgs)

        RaiseEvent AmountRequiredEvent(e)

        Thread.Sleep(10)

    End Sub

#End Region


End Class
