' Stand-in for the bank host (a server that can't be had here). It listens on loopback TCP for the
' messages that P2100_EMV relays from the EMV terminal, each way as a 2-byte big-endian length and the
' message. A message is a 48-character header (device type 2, transaction number 2, terminal 16,
' employee 6, date 6, time 6, message type 1, subtype 1, transaction code 2, three flags, response
' code 3) and fields after FS characters, each named by its first character: B the amount, q the
' track 2, F the authorisation code. It decides from the message: purchase (00) by card (Luhn,
' expiry) and amount, refund (20) of a purchase it approved for that card, correction (11) of an
' authorisation it knows for that card and amount; and answers with the same header, its response
' code and the authorisation code. A reconciliation (50) is answered with its totals since the last
' one in field T, in the terminal's layout (purchases: count 4, amount 19; refunds: the same).
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Text

Public Class BankHost
    Inherits P2100Terminal.LoopbackServer

    Public Class Transaction
        Public AuthNo, PAN As String
        Public Amount, Refunded As Long
        Public Voided As Boolean
    End Class

    ''' <summary>Purchases above this (in öre) are declined.</summary>
    Public Property AmountLimit As Long = 5000000
    Public ReadOnly Purchases As New List(Of Transaction)

    Private nextAuthNo As Integer = 500000
    Private purchaseCount, refundCount As Integer
    Private purchaseTotal, refundTotal As Long

    Public Sub New(ByVal port As Integer)
        MyBase.New(port)
    End Sub

    ''' <summary>Answers one message on the connection; a connection that ends before its message gets no answer.</summary>
    Protected Overrides Sub Serve(ByVal connection As TcpClient)
        Using connection
            Dim stream As NetworkStream = connection.GetStream()
            Dim length As Byte() = ReadExactly(stream, 2)
            Dim message As Byte() = If(length Is Nothing, Nothing, ReadExactly(stream, length(0) * 256 + length(1)))
            If message Is Nothing Then Return
            Dim reply As Byte() = Encoding.GetEncoding(28591).GetBytes(Answer(Encoding.GetEncoding(28591).GetString(message)))
            stream.Write({CByte(reply.Length \ 256), CByte(reply.Length Mod 256)}, 0, 2)
            stream.Write(reply, 0, reply.Length)
        End Using
    End Sub

    ''' <summary>The reply to one message: its header with the response code, and the authorisation code.</summary>
    Public Function Answer(ByVal request As String) As String
        Dim fields As New Dictionary(Of Char, String)
        For Each field As String In request.Split(ChrW(28)).Skip(1)
            If field <> "" Then fields(field(0)) = field.Substring(1)
        Next
        Dim track As String = If(fields.ContainsKey("q"c), fields("q"c).Trim(";"c, "?"c), "")
        Dim pan As String = track.Split("="c)(0)
        Dim amount As Long
        Long.TryParse(If(fields.ContainsKey("B"c), fields("B"c), ""), amount)
        Dim code As String = "000"
        Dim authNo As String = ""
        Dim totals As String = ""
        SyncLock Purchases
            Select Case request.Substring(40, 2)
                Case "00"
                    Dim expiry As String = If(track.Contains("="), track.Split("="c)(1).PadRight(4).Substring(0, 4), "")
                    If Not Gateway.Gateway.Luhn(pan) Then
                        code = "105"
                    ElseIf expiry < Now.ToString("yyMM") Then
                        code = "101"
                    ElseIf amount <= 0 OrElse amount > AmountLimit Then
                        code = "100"
                    Else
                        authNo = NewAuthNo()
                        Purchases.Add(New Transaction With {.AuthNo = authNo, .PAN = pan, .Amount = amount})
                        purchaseCount += 1
                        purchaseTotal += amount
                    End If
                Case "20"
                    Dim purchase As Transaction = Purchases.Find(Function(t) t.PAN = pan AndAlso Not t.Voided AndAlso t.Amount - t.Refunded >= amount)
                    If purchase Is Nothing OrElse amount <= 0 Then
                        code = "100"
                    Else
                        purchase.Refunded += amount
                        authNo = NewAuthNo()
                        refundCount += 1
                        refundTotal += amount
                    End If
                Case "11"
                    Dim purchase As Transaction = Purchases.Find(Function(t) fields.ContainsKey("F"c) AndAlso t.AuthNo = fields("F"c) AndAlso t.PAN = pan AndAlso t.Amount = amount AndAlso Not t.Voided)
                    If purchase Is Nothing Then
                        code = "100"
                    Else
                        purchase.Voided = True
                        authNo = purchase.AuthNo
                        purchaseCount -= 1
                        purchaseTotal -= amount
                    End If
                Case "50"
                    totals = ChrW(28) & "T" & purchaseCount.ToString("0000") & purchaseTotal.ToString(New String("0"c, 19)) & refundCount.ToString("0000") & refundTotal.ToString(New String("0"c, 19))
                    purchaseCount = 0 : refundCount = 0
                    purchaseTotal = 0 : refundTotal = 0
                Case Else
                    code = "902"
            End Select
        End SyncLock
        If Echo Then Console.WriteLine("[bank] " & request.Substring(40, 2) & " " & pan & " " & amount & " -> " & code & " " & authNo)
        Return request.Substring(0, 45) & code & ChrW(28) & "F" & authNo & totals
    End Function

    Private Function NewAuthNo() As String
        nextAuthNo += 1
        Return CStr(nextAuthNo)
    End Function
End Class
