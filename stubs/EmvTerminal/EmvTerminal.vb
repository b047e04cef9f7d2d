' Stand-in for the EMV card terminal (a device that can't be had here). It listens on loopback TCP, where
' the FG197045.dll stand-in carries each message as a 4-byte big-endian length and its bytes, and speaks
' the terminal's message layout: an outer TLV holding the type (DFF002), sequence number (DFF003), result
' (DFF004), echo (DFF005) and, last, the command TLV, whose value holds the fields (3-byte tags; a length
' of 1 byte, or 82 and 2 bytes). It answers each command, announces its state changes, sends display
' messages and card events, and takes the till's answers; the card and the customer's input come from
' its operator or a test.
' For a purchase, refund or correction it reads the PIN of an inserted card, builds the bank message
' from the amount (with the cashback) and the card, or for a correction from the purchase it names,
' has the till relay it to the bank (FFC901), and acts on the bank's answer: the receipt data (FFC301),
' the result shown (text 82) and the answer to the command. A settlement asks the bank for its totals
' the same way. A card keyed in without track 2 it asks the till for (texts 60 and 260).
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Class EmvTerminal
    Inherits P2100Terminal.LinkedDevice

    ''' <summary>The COM port number that Init must name for Connect to succeed.</summary>
    Public Property ComPort As String = "1"
    ''' <summary>Whether Init is answered OK.</summary>
    Public Property InitOk As Boolean = True
    ''' <summary>DFB10E; characters 6 to 8 are the version number the till checks.</summary>
    Public Property SoftwareVersion As String = "EMV01130"

    Private state As String = "CLOSE"
    Private initPort As String = ""
    Private sequence As Integer = 900
    Private ReadOnly pendingCards As New Queue(Of String())
    Private pendingPin As String
    Private card As String()
    Private terminalId As String = ""
    Private hostReply As String
    Private hostOk As Boolean
    Private ReadOnly hostAnswered As New ManualResetEvent(False)
    Private readRequested As Boolean
    Private purchases, refunds As Integer
    Private purchaseAmount, refundAmount As Long
    ''' <summary>The purchases approved, by authorisation code: track 2 and amount.</summary>
    Private ReadOnly approvedPurchases As New Dictionary(Of String, String())
    ''' <summary>The till's answers to the manual card prompts (60 the expiry, 260 the number), while asked.</summary>
    Private manualAnswers As List(Of String)

    Public Sub New(ByVal port As Integer)
        MyBase.New(port, "emv terminal")
    End Sub

    ''' <summary>
    ''' The customer presents a card: it answers a pending card read, is read for a new customer, or
    ''' waits for either; cards presented before are used first.
    ''' </summary>
    Public Sub PresentCard(ByVal track2 As String, Optional ByVal holderName As String = "", Optional ByVal inserted As Boolean = False)
        SyncLock Me
            pendingCards.Enqueue({track2, holderName, If(inserted, "05", "90")})
            CardIfAsked()
        End SyncLock
    End Sub

    ''' <summary>The customer enters the PIN when the terminal asks for it.</summary>
    Public Sub EnterPin(ByVal digits As String)
        pendingPin = digits
    End Sub

    ''' <summary>
    ''' Shows a prompt that the till must answer (InfoEvent, then InfoResponse); not forced, the till's
    ''' library answers it itself.
    ''' </summary>
    Public Sub Prompt(ByVal text As String, Optional ByVal textId As String = "80", Optional ByVal answers As String = "EB,NO", Optional ByVal validKeys As String = "0123456789", Optional ByVal maxLength As String = "4", Optional ByVal forced As Boolean = True)
        SyncLock Me
            Record("prompt: " & text)
            SendDisplay(Field("DFE104", text) & Field("DFE104", "") & Field("DFE104", "") & Field("DFE104", "") & Field("DFC102", textId) &
                        Field("DFB60C", answers) & Field("DFB608", validKeys) & Field("DFB60B", maxLength) & If(forced, Field("DFE103", ChrW(255)), ""))
        End SyncLock
    End Sub

    Private Sub CardIfAsked()
        If pendingCards.Count = 0 Then Return
        Dim pendingCard As String() = pendingCards.Peek()
        Dim track2 As String = pendingCard(0)
        If readRequested Then
            readRequested = False
            Dim expiry As String = If(track2.Contains("="), track2.Split("="c)(1).Substring(0, 4), "")
            Dim hash As Byte() = SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(track2))
            Reply("FFBA01", "", "", True, Field("DFA603", track2) & Field("DFD10B", pendingCard(1)) & Field("DFC30A", expiry) & Field("DFD10F", Encoding.GetEncoding(28591).GetString(hash)))
            Record("card read: " & track2)
            pendingCards.Dequeue()
        ElseIf state = "NEW_CUSTOMER" Then
            card = pendingCards.Dequeue()
            If card(2) = "05" Then SendDisplay(Field("FFE108", Field("DFE109", "03")))
            SendCardRead()
        End If
    End Sub

    ''' <summary>Reports the card read (FFD101): its name, number, expiry, holder, entry mode and hash.</summary>
    Private Sub SendCardRead()
        Dim track2 As String = card(0)
        Dim hash As Byte() = SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(track2))
        Send(Field("FFF10A", Field("DFF002", "A") & Field("DFF003", CStr(NextSequence())) & Field("DFF005", "SR1") &
             Field("FFD101", Field("DFD103", CardName(track2)) & Field("DFD10E", track2.Split("="c)(0)) & Field("DFC30A", Left(track2.Split("="c)(1), 4)) &
                             Field("DFD10B", card(1)) & Field("DFC30D", card(2)) & Field("DFD10F", Encoding.GetEncoding(28591).GetString(hash)))))
        Record(If(card(2) = "05", "card inserted: ", If(card(2) = "01", "card entered: ", "card swiped: ")) & track2)
    End Sub

    ''' <summary>The card product name by the card number's first digit.</summary>
    Private Shared Function CardName(ByVal track2 As String) As String
        Return If(track2.StartsWith("4"), "VISA", If(track2.StartsWith("5"), "MASTERCARD", "KORT"))
    End Function

    ''' <summary>One TLV: a 3-byte tag (in hex), its length and value (one character a byte).</summary>
    Public Shared Function Field(ByVal tag As String, ByVal value As String) As String
        Dim tagBytes As String = ""
        For i As Integer = 0 To tag.Length - 1 Step 2
            tagBytes &= ChrW(Convert.ToInt32(tag.Substring(i, 2), 16))
        Next
        Dim length As String = If(value.Length < 128, ChrW(value.Length), ChrW(&H82) & ChrW(value.Length \ 256) & ChrW(value.Length Mod 256))
        Return tagBytes & length & value
    End Function

    ''' <summary>The TLVs of data, in order, as (tag in hex, value); a constructed value is not opened.</summary>
    Public Shared Function Fields(ByVal data As String) As List(Of KeyValuePair(Of String, String))
        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim i As Integer = 0
        While i + 4 <= data.Length
            Dim tag As String = String.Concat(data.Substring(i, 3).Select(Function(c) AscW(c).ToString("X2")))
            Dim length As Integer = AscW(data(i + 3))
            i += 4
            If length >= &H80 Then
                Dim count As Integer = length And &H7F
                length = 0
                For Each c As Char In data.Substring(i, count)
                    length = length * 256 + AscW(c)
                Next
                i += count
            End If
            result.Add(New KeyValuePair(Of String, String)(tag, data.Substring(i, Math.Min(length, data.Length - i))))
            i += length
        End While
        Return result
    End Function

    Private Shared Function Value(ByVal fields As List(Of KeyValuePair(Of String, String)), ByVal tag As String) As String
        Return fields.Where(Function(f) f.Key = tag).Select(Function(f) f.Value).DefaultIfEmpty("").First()
    End Function

    ''' <summary>Answers a command: its tag last, after the type, the sequence number, the result and the echo.</summary>
    Private Sub Reply(ByVal command As String, ByVal seq As String, ByVal echo As String, ByVal ok As Boolean, ByVal body As String)
        Send(Field("FFF10A", Field("DFF002", "A") & Field("DFF003", If(seq = "", "1", seq)) & Field("DFF004", If(ok, "OK", "NOK")) &
                             If(echo.Length > 1, Field("DFF005", echo), "") & Field(command, body)))
    End Sub

    ''' <summary>An unsolicited display message (FFE101): type, sequence number and echo, then the fields.</summary>
    Private Sub SendDisplay(ByVal body As String)
        Send(Field("FFF10A", Field("DFF002", "A") & Field("DFF003", CStr(NextSequence())) & Field("DFF005", "DI1") & Field("FFE101", body)))
    End Sub

    Private Function NextSequence() As Integer
        sequence += 1
        Return sequence
    End Function

    ''' <summary>Takes the new state and, when it changes, announces it (FFD301 with DFD302) as the terminal does.</summary>
    Private Sub ChangeState(ByVal newState As String)
        If newState = state Then Return
        state = newState
        Send(Field("FFF10A", Field("DFF002", "A") & Field("DFF003", CStr(NextSequence())) & Field("DFF005", "SC1") & Field("FFD301", Field("DFD302", state))))
    End Sub

    ''' <summary>
    ''' Has the till relay a bank message with transaction code and fields (FFC901), and waits for the
    ''' bank's answer (hostReply): False when the till had no contact.
    ''' </summary>
    Private Function AskBank(ByVal code As String, ByVal fields As String) As Boolean
        Dim request As String = "01" & "01" & terminalId.PadRight(16).Substring(0, 16) & "000000" & Now.ToString("yyMMddHHmmss") & "FO" & code & "000" & "000" & fields
        hostAnswered.Reset()
        SyncLock Me
            Send(Field("FFF10A", Field("DFF002", "A") & Field("DFF003", CStr(NextSequence())) & Field("DFF005", "SR1") & Field("FFC901", Field("DFC902", request) & Field("DFC708", "1"))))
        End SyncLock
        If Not hostAnswered.WaitOne(30000) Then hostOk = False
        Return hostOk
    End Function

    ''' <summary>The field of the bank's answer that starts with name, without it.</summary>
    Private Function BankField(ByVal name As String) As String
        Return hostReply.Split(ChrW(28)).Skip(1).Where(Function(f) f.StartsWith(name)).Select(Function(f) f.Substring(1)).DefaultIfEmpty("").First()
    End Function

    ''' <summary>
    ''' Runs a purchase (00), refund (20) or correction (11) of track2 and amount with the bank through
    ''' the till, then answers the command.
    ''' </summary>
    Private Sub RunTransaction(ByVal code As String, ByVal command As String, ByVal seq As String, ByVal echo As String, ByVal track2 As String, ByVal amount As Long, ByVal authNo As String, ByVal chip As Boolean)
        If chip Then
            SyncLock Me
                Record("PIN asked")
                SendDisplay(Field("DFE104", "Ange PIN-kod") & Field("DFC102", "73"))
            End SyncLock
            SpinWait.SpinUntil(Function() pendingPin IsNot Nothing, 60000)
            SyncLock Me
                For Each digit As Char In If(pendingPin, "")
                    SendDisplay(Field("FFE105", Field("DFE106", "*")))
                Next
                pendingPin = Nothing
            End SyncLock
        End If
        Dim contact As Boolean = AskBank(code, ChrW(28) & "B" & amount & ChrW(28) & "q;" & track2 & "?" & If(authNo = "", "", ChrW(28) & "F" & authNo))
        Dim response As String = If(contact AndAlso hostReply.Length >= 48, hostReply.Substring(45, 3), "")
        Dim approved As Boolean = response = "000"
        Dim bankAuthNo As String = If(contact, BankField("F"), "")
        SyncLock Me
            Record("bank " & code & ": " & If(contact, response & " " & bankAuthNo, "no contact"))
            If approved AndAlso code = "00" Then
                purchases += 1
                purchaseAmount += amount
                approvedPurchases(bankAuthNo) = {track2, CStr(amount)}
            ElseIf approved AndAlso code = "20" Then
                refunds += 1
                refundAmount += amount
            ElseIf approved Then
                purchases -= 1
                purchaseAmount -= amount
                approvedPurchases.Remove(authNo)
            End If
            If contact AndAlso code <> "11" Then
                Send(Field("FFF10A", Field("DFF002", "A") & Field("DFF003", CStr(NextSequence())) & Field("DFF005", "SR1") &
                     Field("FFC301", Field("FFC302", Field("DFC310", response) & Field("DFC329", bankAuthNo) & Field("DFC31E", CardName(track2)) & Field("DFC31A", terminalId) &
                                                    Field("DFC322", Now.ToString("yyMMdd")) & Field("DFC323", Now.ToString("HHmmss")) & Field("DFC319", seq)))))
            End If
            If code <> "11" Then SendDisplay(Field("DFE104", If(approved, "Godk{nt", If(contact, "Nekat", "Ingen kontakt"))) & Field("DFC102", "82"))
            Reply(command, seq, echo, approved, "")
            If chip Then SendDisplay(Field("FFE108", Field("DFE109", "02")))
            ChangeState("OPEN")
        End SyncLock
    End Sub

    ''' <summary>
    ''' Settles (maintenance C): asks the bank for its totals through the till (50), answers with the
    ''' terminal's totals and the bank's, and starts the terminal's totals over.
    ''' </summary>
    Private Sub Settle(ByVal command As String, ByVal seq As String, ByVal echo As String)
        Dim hostTotals As String = If(AskBank("50", ""), BankField("T"), "")
        SyncLock Me
            Reply(command, seq, echo, True, Field("DFB302", "C") & Field("DFB121", Totals(purchases.ToString("0000") & purchaseAmount.ToString(New String("0"c, 19)) & refunds.ToString("0000") & refundAmount.ToString(New String("0"c, 19)))) &
                                           Field("DFB122", If(hostTotals = "", "", Totals(hostTotals))))
            purchases = 0 : refunds = 0
            purchaseAmount = 0 : refundAmount = 0
        End SyncLock
    End Sub

    ''' <summary>Acts on one message from the till.</summary>
    Protected Overrides Sub Handle(ByVal message As String)
        Dim header As List(Of KeyValuePair(Of String, String)) = Fields(Fields(message)(0).Value)
        Dim command As KeyValuePair(Of String, String) = header.Last()
        Dim seq As String = Value(header, "DFF003"), echo As String = Value(header, "DFF005")
        Dim request As List(Of KeyValuePair(Of String, String)) = Fields(command.Value)
        Select Case command.Key
            Case "FF8101"
                initPort = Value(Fields(Value(request, "FF810A")), "DF810B")
                ChangeState("INIT")
                Reply(command.Key, seq, echo, InitOk, Field("DF8208", "HFT128") & Field("DF8209", "PED0001") & Field("DFB114", state))
            Case "FF8201"
                terminalId = Value(Fields(Value(request, "FF8202")), "DF8203")
                Dim ok As Boolean = initPort = ComPort
                Record("connect on port " & initPort & If(ok, "", " refused"))
                Reply(command.Key, seq, echo, ok, Field("DFB10E", SoftwareVersion) & Field("DFB114", state))
            Case "FF8601", "FF9001", "FF8A01"
                ChangeState("OPEN")
                readRequested = False
                Reply(command.Key, seq, echo, True, "")
            Case "FF8801"
                ChangeState("CLOSE")
                Record("closed")
                Reply(command.Key, seq, echo, True, "")
            Case "FFB001"
                Reply(command.Key, seq, echo, True, Field("DFB114", state))
            Case "FF8C01"
                ChangeState("NEW_CUSTOMER")
                Record("new customer " & Value(request, "DF8C06"))
                Reply(command.Key, seq, echo, True, "")
                CardIfAsked()
            Case "FF8D01"
                Record("parameters loaded")
                Reply(command.Key, seq, echo, True, "")
            Case "FFA801"
                ChangeState("TRANSACTION")
                Record("card data entered: " & Value(request, "DFA603"))
                Reply(command.Key, seq, echo, True, "")
                ' Without track 2 the card is keyed in: the terminal asks for its expiry, then its number.
                ' With track 2 the card is read as swiped.
                If Value(request, "DFA603") = "" Then
                    manualAnswers = New List(Of String)
                    SendDisplay(Field("DFE104", "Giltig till MMAA") & Field("DFC102", "60"))
                Else
                    card = {Value(request, "DFA603"), "", "90"}
                    SendCardRead()
                End If
            Case "FFB301"
                Dim kind As String = Value(request, "DFB302")
                Record("maintenance " & kind)
                If kind = "L" Then
                    Reply(command.Key, seq, echo, True, Field("DFB302", kind) & Field("DFB306", "LOGON OK " & Now.ToString("yyyyMMddHHmmss")))
                Else
                    Dim settler As New Thread(Sub() Settle(command.Key, seq, echo))
                    settler.Start()
                End If
            Case "FFBA01"
                readRequested = True
                Record("card read requested")
                CardIfAsked()
            Case "FFE101"
                Record("answer " & Value(request, "DFB202") & " " & Value(request, "DFB208"))
                If manualAnswers IsNot Nothing Then
                    manualAnswers.Add(Value(request, "DFB208"))
                    If manualAnswers.Count = 1 Then
                        SendDisplay(Field("DFE104", "Ange kortnummer") & Field("DFC102", "260"))
                    Else
                        card = {manualAnswers(1) & "=" & Right(manualAnswers(0), 2) & Left(manualAnswers(0), 2), "", "01"}
                        manualAnswers = Nothing
                        SendCardRead()
                    End If
                End If
            Case "FF9201", "FF9801", "FFA401"
                Dim code As String = If(command.Key = "FF9201", "00", If(command.Key = "FF9801", "20", "11"))
                Dim authNo As String = Value(request, "DFC329")
                ' A purchase or refund is of the card presented (the cashback added), a correction of the purchase it names.
                Dim sale As String() = If(code = "11", If(approvedPurchases.ContainsKey(authNo), approvedPurchases(authNo), Nothing),
                                          {card(0), CStr(Val(Value(request, "DFAF11")) + Val(Value(request, "DFC306")))})
                Record("transaction " & code & " " & If(sale Is Nothing, "of unknown " & authNo, sale(1)))
                If sale Is Nothing Then
                    Reply(command.Key, seq, echo, False, "")
                Else
                    ChangeState("TRANSACTION")
                    Dim runner As New Thread(Sub() RunTransaction(code, command.Key, seq, echo, sale(0), CLng(sale(1)), authNo, code <> "11" AndAlso card(2) = "05"))
                    runner.Start()
                End If
            Case "FFC901"
                hostReply = Value(request, "DFC902")
                hostOk = Value(header, "DFF004") = "OK "
                hostAnswered.Set()
        End Select
    End Sub

    ''' <summary>Totals as the till reads them: "TOTALS", then counts: purchases (count 4, amount 19), refunds (count 4, amount 19), padded.</summary>
    Private Shared Function Totals(ByVal counts As String) As String
        Return ("TOTALS" & counts).PadRight(60)
    End Function
End Class
