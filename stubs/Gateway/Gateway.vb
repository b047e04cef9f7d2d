' Stand-in for the authorisation gateway (a bank-side server that can't be had here). It serves HTTPS on
' loopback for the /POS/ paths P2100 calls and answers in the comma-separated forms the code parses,
' deciding from the request: the TellusPayID and TerminalID it knows, the card (Luhn, expiry), the
' amount, the currency and a refund's password. It keeps what it approved, so that StatusLast,
' ReversalLast, Capture, Void and SettleAll act on those transactions.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Public Class Gateway
    Inherits P2100Terminal.LoopbackServer

    Public Class Transaction
        Public AuthNo, TellusPayID, TerminalID, PAN, Currency, ProcessCode, PinMac, Reply As String
        Public Amount As Long
        Public Approved, Captured, Voided, Settled As Boolean
    End Class

    Public Property TellusPayID As String = "10000001"
    Public Property TerminalID As String = "1400012"
    Public Property RefundPassword As String = "4711"
    ''' <summary>Amounts above this (in öre) are declined with "51".</summary>
    Public Property AmountLimit As Long = 5000000
    ''' <summary>The maintenance notice: "inMaintenance,count,shortText,longText".</summary>
    Public Property Maintenance As String = "0,0,,"

    Public ReadOnly Transactions As New List(Of Transaction)
    ''' <summary>The keys of the latest GetKeys, and what the terminal reported back with Update.</summary>
    Public KeyReply, KeyUpdate As String

    Private ReadOnly certificate As X509Certificate2
    Private ReadOnly random As New Random()
    Private nextAuthNo As Integer = 100000

    Public Sub New(ByVal port As Integer, ByVal certificate As X509Certificate2)
        MyBase.New(port)
        Me.certificate = certificate
    End Sub

    ''' <summary>Serves each connection on a thread of its own.</summary>
    Protected Overrides Sub Serve(ByVal connection As TcpClient)
        Dim worker As New Thread(Sub() ServeRequest(connection))
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub ServeRequest(ByVal client As TcpClient)
        Try
            Using ssl As New SslStream(client.GetStream())
                ssl.AuthenticateAsServer(certificate, False, SslProtocols.Tls12, False)
                Dim reader As New StreamReader(ssl, Encoding.ASCII)
                Dim requestLine As String = reader.ReadLine()
                While reader.ReadLine() <> ""
                End While
                Dim target As String = requestLine.Split(" "c)(1)
                Dim body As Byte() = Encoding.ASCII.GetBytes(Answer(target))
                Dim head As String = "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                ssl.Write(Encoding.ASCII.GetBytes(head), 0, head.Length)
                ssl.Write(body, 0, body.Length)
            End Using
        Catch ex As Exception
            If Echo Then Console.WriteLine("[gateway] " & ex.Message)
        End Try
        client.Close()
    End Sub

    ''' <summary>The reply to one request target (path and query).</summary>
    Public Function Answer(ByVal target As String) As String
        Dim parts As String() = target.Split({"?"c}, 2)
        Dim path As String = parts(0).ToLowerInvariant().TrimEnd("/"c)
        Dim query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If parts.Length > 1 Then
            For Each pair As String In parts(1).Split("&"c)
                Dim kv As String() = pair.Split({"="c}, 2)
                query(kv(0)) = Uri.UnescapeDataString(If(kv.Length > 1, kv(1), ""))
            Next
        End If
        Dim reply As String
        SyncLock Transactions
            Select Case path
                Case "/pos", "/pos/offline" : reply = Authorize(query)
                Case "/pos/statuslast" : reply = StatusLast(query)
                Case "/pos/reversallast" : reply = ReversalLast(query)
                Case "/pos/change/capturenet.asp" : reply = Capture(query)
                Case "/pos/reversal" : reply = Void(query)
                Case "/pos/settleall" : reply = SettleAll(query)
                Case "/pos/maintenance" : reply = Maintenance
                Case "/pos/ppl/index2.asp" : reply = GetKeys(query)
                Case "/pos/ppl"
                    KeyUpdate = "SvarGN=" & Value(query, "SvarGN") & ";SvarIK=" & Value(query, "SvarIK") & ";ActiveKeys=" & Value(query, "ActiveKeys")
                    reply = "OK"
                Case Else : reply = "404,"
            End Select
        End SyncLock
        If Echo Then Console.WriteLine("[gateway] " & path & " -> " & reply)
        Return reply
    End Function

    Private Shared Function Value(ByVal query As Dictionary(Of String, String), ByVal name As String) As String
        Dim found As String = Nothing
        Return If(query.TryGetValue(name, found), found, "")
    End Function

    Private Function Authorize(ByVal query As Dictionary(Of String, String)) As String
        Dim t As New Transaction With {
            .TellusPayID = Value(query, "TP700"), .TerminalID = Value(query, "TP410"),
            .Currency = Value(query, "TP490"), .ProcessCode = Value(query, "TP30"), .PinMac = Value(query, "TP5201")}
        Dim track As String = Value(query, "TP350")
        t.PAN = track.Split("="c)(0)
        Dim expiry As String = If(track.Contains("="), Mid(track, track.IndexOf("="c) + 2, 4), "")
        Dim amount As Long
        Dim code As String
        If t.TellusPayID <> TellusPayID Then
            code = "X1"
        ElseIf t.TerminalID <> TerminalID Then
            code = "X3"
        ElseIf t.Currency <> "752" Then
            code = "X5"
        ElseIf Not Luhn(t.PAN) OrElse expiry.Length <> 4 OrElse Not IsNumeric(expiry) Then
            code = "T3"
        ElseIf expiry < Now.ToString("yyMM") Then
            code = "54"
        ElseIf Not Long.TryParse(Value(query, "TP40"), amount) OrElse amount <= 0 Then
            code = "13"
        ElseIf amount > AmountLimit Then
            code = "51"
        ElseIf t.ProcessCode.StartsWith("2") AndAlso Value(query, "TP1649") <> RefundPassword Then
            code = "63"
        Else
            code = "00"
        End If
        t.Amount = amount
        t.Approved = (code = "00")
        t.Captured = t.Approved AndAlso Value(query, "TP01") <> "0"
        t.AuthNo = If(t.Approved, CStr(Interlocked.Increment(nextAuthNo)), "")
        t.Reply = code & "," & t.AuthNo & "," & If(t.Approved, "B" & t.AuthNo, "") & "," & code & ",VISA,CREDIT,ACCOUNT," & expiry
        Transactions.Add(t)
        Return t.Reply
    End Function

    Private Function Last(ByVal query As Dictionary(Of String, String)) As Transaction
        Return Transactions.FindLast(Function(t) t.TellusPayID = Value(query, "TP700") AndAlso t.TerminalID = Value(query, "TP410"))
    End Function

    Private Function StatusLast(ByVal query As Dictionary(Of String, String)) As String
        Dim t As Transaction = Last(query)
        Return If(t Is Nothing, "TT,,", t.Reply)
    End Function

    Private Function ReversalLast(ByVal query As Dictionary(Of String, String)) As String
        Dim t As Transaction = Last(query)
        If t Is Nothing Then Return "TT,,"
        t.Voided = True
        Return "R0," & t.AuthNo & ","
    End Function

    Private Function Find(ByVal query As Dictionary(Of String, String)) As Transaction
        Return Transactions.Find(Function(t) t.Approved AndAlso Not t.Voided AndAlso t.AuthNo = Value(query, "TP370") AndAlso t.TellusPayID = Value(query, "TP700"))
    End Function

    Private Function Capture(ByVal query As Dictionary(Of String, String)) As String
        Dim t As Transaction = Find(query)
        If t Is Nothing Then Return "25"
        Dim newAmount As Long
        If Long.TryParse(Value(query, "TP40"), newAmount) Then
            If newAmount > t.Amount Then Return "13"
            t.Amount = newAmount
        End If
        t.Captured = True
        Return "00," & t.AuthNo & ","
    End Function

    Private Function Void(ByVal query As Dictionary(Of String, String)) As String
        Dim t As Transaction = Find(query)
        If t Is Nothing OrElse t.Settled Then Return "25"
        t.Voided = True
        Return "00," & t.AuthNo & ","
    End Function

    ''' <summary>Settles the captured transactions of the terminal: "00,count,purchases,refunds,".</summary>
    Private Function SettleAll(ByVal query As Dictionary(Of String, String)) As String
        Dim count As Integer
        Dim purchases, refunds As Long
        For Each t As Transaction In Transactions
            If t.Approved AndAlso t.Captured AndAlso Not t.Voided AndAlso Not t.Settled AndAlso t.TellusPayID = Value(query, "TP700") AndAlso t.TerminalID = Value(query, "TP410") Then
                t.Settled = True
                count += 1
                If t.ProcessCode.StartsWith("2") Then refunds += t.Amount Else purchases += t.Amount
            End If
        Next
        Return "00," & count & "," & purchases & "," & refunds & ","
    End Function

    ''' <summary>
    ''' New keys for the terminal: a 32-byte GN key and a 16-byte IK, each with its check value. Their
    ''' bytes avoid NUL and ":" to "?", which the terminal link would change.
    ''' </summary>
    Private Function GetKeys(ByVal query As Dictionary(Of String, String)) As String
        If Value(query, "Action") <> "GetKeys" OrElse Value(query, "SecSN") = "" Then Return "FAIL"
        Dim gn As Byte() = SafeKey(32), ik As Byte() = SafeKey(16)
        KeyReply = "OK," & Hex(gn) & "," & Hex(P2100Terminal.Terminal.CheckValue(gn)) & ",," & Hex(SafeBytes(20)) & "," & Hex(ik) & "," & Hex(P2100Terminal.Terminal.CheckValue(ik))
        Return KeyReply
    End Function

    Private Function SafeKey(ByVal length As Integer) As Byte()
        Do
            Dim key As Byte() = SafeBytes(length)
            If Array.TrueForAll(P2100Terminal.Terminal.CheckValue(key), AddressOf IsSafe) Then Return key
        Loop
    End Function

    Private Function SafeBytes(ByVal length As Integer) As Byte()
        Dim data(length - 1) As Byte
        For i As Integer = 0 To length - 1
            Do
                data(i) = CByte(random.Next(&H20, &H7F))
            Loop Until IsSafe(data(i))
        Next
        Return data
    End Function

    Private Shared Function IsSafe(ByVal b As Byte) As Boolean
        Return b >= &H20 AndAlso b < &H7F AndAlso (b < &H3A OrElse b > &H3F)
    End Function

    Private Shared Function Hex(ByVal data As Byte()) As String
        Return BitConverter.ToString(data).Replace("-", "")
    End Function

    Public Shared Function Luhn(ByVal number As String) As Boolean
        If number.Length < 12 OrElse Not number.All(AddressOf Char.IsDigit) Then Return False
        Dim sum As Integer
        For i As Integer = 0 To number.Length - 1
            Dim d As Integer = AscW(number(number.Length - 1 - i)) - 48
            If i Mod 2 = 1 Then d = If(d * 2 > 9, d * 2 - 9, d * 2)
            sum += d
        Next
        Return sum Mod 10 = 0
    End Function

    ''' <summary>
    ''' A certificate for localhost and secure.gateway.example (the fixed maintenance host of P2100_EMV,
    ''' which the hosts file points at this machine) in folder, made with openssl on first use and
    ''' trusted by Mono (cert-sync), so the code's own HttpWebRequest validates it unchanged.
    ''' </summary>
    Public Shared Function LocalhostCertificate(ByVal folder As String) As X509Certificate2
        Dim pfx As String = Path.Combine(folder, "gateway.pfx"), pem As String = Path.Combine(folder, "gateway.pem")
        If Not File.Exists(pfx) Then
            Directory.CreateDirectory(folder)
            Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 365 -subj /CN=localhost -addext subjectAltName=DNS:localhost,DNS:secure.gateway.example,IP:127.0.0.1 -keyout """ & pem & ".key"" -out """ & pem & """")
            Run("openssl", "pkcs12 -export -legacy -passout pass: -inkey """ & pem & ".key"" -in """ & pem & """ -out """ & pfx & """")
            Run("cert-sync", "--user """ & pem & """")
        End If
        Return New X509Certificate2(pfx, "")
    End Function

    Private Shared Sub Run(ByVal command As String, ByVal arguments As String)
        Dim info As New ProcessStartInfo(command, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            p.StandardOutput.ReadToEnd()
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException(command & " " & arguments & " failed")
        End Using
    End Sub
End Class
