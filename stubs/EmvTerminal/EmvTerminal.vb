' Stand-in for the EMV card terminal (a device that can't be had here). It listens on loopback TCP, where
' the FG197045.dll stand-in carries each message as a 4-byte big-endian length and its bytes, and speaks
' the terminal's message layout: an outer TLV holding the type (DFF002), sequence number (DFF003), result
' (DFF004), echo (DFF005) and, last, the command TLV, whose value holds the fields (3-byte tags; a length
' of 1 byte, or 82 and 2 bytes). It answers each command, sends display messages and card events, and
' takes the till's answers; the card and the customer's input come from its operator or a test.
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
    ''' <summary>DFB10E; characters 6 to 8 are the version number the till checks.</summary>
    Public Property SoftwareVersion As String = "EMV01130"

    Private state As String = "CLOSE"
    Private initPort As String = ""
    Private sequence As Integer = 900
    Private pendingCard As String()
    Private readRequested As Boolean
    Private purchases, refunds As Integer
    Private purchaseAmount, refundAmount As Long

    Public Sub New(ByVal port As Integer)
        MyBase.New(port, "emv terminal")
    End Sub

    ''' <summary>
    ''' The customer presents a card: it answers a pending card read, is reported as inserted to a new
    ''' customer, or waits for either.
    ''' </summary>
    Public Sub PresentCard(ByVal track2 As String, Optional ByVal holderName As String = "")
        SyncLock Me
            pendingCard = {track2, holderName}
            CardIfAsked()
        End SyncLock
    End Sub

    ''' <summary>Shows a prompt that the till must answer (InfoEvent, then InfoResponse).</summary>
    Public Sub Prompt(ByVal text As String, Optional ByVal textId As String = "80", Optional ByVal answers As String = "EB,NO", Optional ByVal validKeys As String = "0123456789", Optional ByVal maxLength As String = "4")
        SyncLock Me
            Record("prompt: " & text)
            SendDisplay(Field("DFE104", text) & Field("DFE104", "") & Field("DFE104", "") & Field("DFE104", "") & Field("DFC102", textId) &
                        Field("DFB60C", answers) & Field("DFB608", validKeys) & Field("DFB60B", maxLength) & Field("DFE103", ChrW(255)))
        End SyncLock
    End Sub

    Private Sub CardIfAsked()
        If pendingCard Is Nothing Then Return
        Dim track2 As String = pendingCard(0)
        If readRequested Then
            readRequested = False
            Dim expiry As String = If(track2.Contains("="), track2.Split("="c)(1).Substring(0, 4), "")
            Dim hash As Byte() = SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(track2))
            Reply("FFBA01", "", "", True, Field("DFA603", track2) & Field("DFD10B", pendingCard(1)) & Field("DFC30A", expiry) & Field("DFD10F", Encoding.GetEncoding(28591).GetString(hash)))
            Record("card read: " & track2)
            pendingCard = Nothing
        ElseIf state = "NEW_CUSTOMER" Then
            SendDisplay(Field("FFE108", Field("DFE109", "03")))
            Record("card inserted: " & track2)
        End If
    End Sub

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
        sequence += 1
        Send(Field("FFF10A", Field("DFF002", "A") & Field("DFF003", CStr(sequence)) & Field("DFF005", "DI1") & Field("FFE101", body)))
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
                state = "INIT"
                Reply(command.Key, seq, echo, True, Field("DF8208", "HFT128") & Field("DF8209", "PED0001") & Field("DFB114", state))
            Case "FF8201"
                Dim ok As Boolean = initPort = ComPort
                Record("connect on port " & initPort & If(ok, "", " refused"))
                Reply(command.Key, seq, echo, ok, Field("DFB10E", SoftwareVersion) & Field("DFB114", state))
            Case "FF8601", "FF9001", "FF8A01"
                state = "OPEN"
                readRequested = False
                Reply(command.Key, seq, echo, True, "")
            Case "FF8801"
                state = "CLOSE"
                Record("closed")
                Reply(command.Key, seq, echo, True, "")
            Case "FFB001"
                Reply(command.Key, seq, echo, True, Field("DFB114", state))
            Case "FF8C01"
                state = "NEW_CUSTOMER"
                Record("new customer " & Value(request, "DF8C06"))
                Reply(command.Key, seq, echo, True, "")
                CardIfAsked()
            Case "FF8D01"
                Record("parameters loaded")
                Reply(command.Key, seq, echo, True, "")
            Case "FFA801"
                state = "TRANSACTION"
                Record("card data entered: " & Value(request, "DFA603"))
                Reply(command.Key, seq, echo, True, "")
            Case "FFB301"
                Dim kind As String = Value(request, "DFB302")
                Record("maintenance " & kind)
                Reply(command.Key, seq, echo, True, Field("DFB302", kind) & If(kind = "L", Field("DFB306", "LOGON OK " & Now.ToString("yyyyMMddHHmmss")), Field("DFB121", Totals()) & Field("DFB122", Totals())))
            Case "FFBA01"
                readRequested = True
                Record("card read requested")
                CardIfAsked()
            Case "FFE101"
                Record("answer " & Value(request, "DFB202") & " " & Value(request, "DFB208"))
        End Select
    End Sub

    ''' <summary>The totals: "TOTALS", purchases (count 4, amount 19), refunds (count 4, amount 19), padded.</summary>
    Private Function Totals() As String
        Return ("TOTALS" & purchases.ToString("0000") & purchaseAmount.ToString(New String("0"c, 19)) & refunds.ToString("0000") & refundAmount.ToString(New String("0"c, 19))).PadRight(60)
    End Function
End Class
