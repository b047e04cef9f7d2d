Imports Xunit
Imports Status = Talnedor.Position.P2100.TransactionStatusEnum

''' <summary>
''' The "P2100" collection runs these classes one at a time on a shared TerminalFixture.
''' </summary>
<Collection("P2100")>
Public Class P2100HostTests
    Private ReadOnly f As TerminalFixture
    Private ReadOnly p As P2100

    ''' <summary>
    ''' Each test starts with the host on port 47443 and "," as the receipt delimiter, which resets
    ''' the changes some tests make.
    ''' </summary>
    Public Sub New(ByVal fixture As TerminalFixture)
        f = fixture
        p = fixture.P2100
        p.SetHost("localhost:47443")
        p.SetReceiptDelimiterToken(",")
    End Sub

    <Fact>
    Public Sub ManagedTransactionIsApproved()
        f.ManagedCard("4571000000000001=2912101123")
        ' The amounts reach the gateway together: "100.00" is 10000, and the cashback of 5000
        ' makes 15000. The gateway records process code "090000" for this purchase.
        Assert.Equal(1, p.EnterAmount("100.00", "25.00"))
        Assert.Equal(1, p.EnterCashbackAmount("5000"))
        ' The delimiter is switched to ";" before authorization, and the receipt below is split on
        ' it.
        p.SetReceiptDelimiterToken(";")
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub() Assert.Equal(1, p.RequestAuthorize()))
        Assert.True(e.AuthorizeOK)
        Assert.Equal("00", p.GetTransactionResponseCode())
        Assert.Equal(e.AuthNo, p.GetTransactionAuthorizationNumber())
        Dim receipt As String() = p.GetReceiptData().Split(";"c)
        ' The receipt has eight fields: the response code, the authorization number, "B" followed
        ' by the authorization number, and, last, the expiry digits "2912".
        Assert.Equal({"00", e.AuthNo, "B" & e.AuthNo}, receipt.Take(3))
        Assert.Equal(8, receipt.Length)
        Assert.Equal("2912", receipt(7))
        Assert.Equal(15000L, f.Gateway.Transactions.Last().Amount)
        Assert.Equal("090000", f.Gateway.Transactions.Last().ProcessCode)
        Assert.True(f.Has(Status.TRANSACTION_OK))
        Assert.Equal(Convert.ToString(p.GetTransactionStatus(), 2).PadLeft(22, "0"c), p.GetTransactionStatusString())
        Assert.Equal(0, p.GetNetworkError())
        ' Cancelling the managed transaction clears TRANSACTION_ACTIVE.
        Assert.Equal(1, p.CancelManagedTransaction())
        Assert.False(f.Has(Status.TRANSACTION_ACTIVE))
    End Sub

    <Fact>
    Public Sub ExpiredCardIsDeclined()
        f.ManagedCard("4571000000000001=2001101123")
        p.EnterAmount("100.00", "25.00")
        ' The four text rows are shown joined, so the empty fourth row adds nothing to
        ' "Contactingthebank". This gateway declines this card with 54.
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub() p.RequestAuthorize("Contacting", "the", "bank", ""))
        Assert.False(e.AuthorizeOK)
        Assert.Equal("54", p.GetTransactionResponseCode())
        Assert.True(f.Has(Status.DECLINED))
        Assert.True(f.Showed("Contactingthebank"))
    End Sub

    <Fact>
    Public Sub UnreachableHostIsANetworkError()
        f.ManagedCard("4571000000000001=2912101123")
        p.EnterAmount("100.00", "25.00")
        ' The host changes after the amount is entered, so authorization goes to port 47444 and
        ' ends with the AUTHORIZE_NET_FAILURE bit set.
        p.SetHost("localhost:47444")
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub() p.RequestAuthorize())
        Assert.False(e.AuthorizeOK)
        Assert.NotEqual(0, e.NetErrorCode)
        Assert.Equal(e.NetErrorCode, p.GetNetworkError())
        Assert.True(f.Has(Status.AUTHORIZE_NET_FAILURE))
    End Sub

    <Fact>
    Public Sub ManualTransactionIsAuthorized()
        ' BeginManualTransaction returns "1" as a string, and its amount "20000" reaches the
        ' gateway as 20000.
        Assert.Equal("1", p.BeginManualTransaction("20000", "4000", "811218-9876", "4571000000000001", "1229", "7"))
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub() p.RequestAuthorize())
        Assert.True(e.AuthorizeOK)
        Assert.Equal(20000L, f.Gateway.Transactions.Last().Amount)
    End Sub

    <Fact>
    Public Sub RefundNeedsThePassword()
        ' A wrong password is refused with -1 before anything is sent. The gateway's password
        ' gives 1 and a refund with process code "200000".
        Assert.Equal(-1, p.Refund("47", "5000", "1000", "4571000000000001", "1229", "8"))
        Assert.Equal(1, p.Refund(f.Gateway.RefundPassword, "5000", "1000", "4571000000000001", "1229", "8"))
        Assert.True(f.NextAuthorizeEvent(Sub() p.RequestAuthorize()).AuthorizeOK)
        Assert.Equal("200000", f.Gateway.Transactions.Last().ProcessCode)
        ' The chargeback starts (1), but the gateway then declines it with 63.
        Assert.Equal(1, p.Chargeback("9999", "5000", "1000", "4571000000000001", "1229", "9"))
        Assert.False(f.NextAuthorizeEvent(Sub() p.RequestAuthorize()).AuthorizeOK)
        Assert.Equal("63", p.GetTransactionResponseCode())
    End Sub

    <Fact>
    Public Sub CapturesVoidsAndSettles()
        ' Totals left by earlier tests are cleared first.
        p.SettleAll()
        ' The final False leaves this authorization for the Capture below, which is why its number
        ' is kept as held.
        p.BeginManualTransaction("30000", "6000", "811218-9876", "4571000000000001", "1229", "10", "", False)
        Dim held As String = f.NextAuthorizeEvent(Sub() p.RequestAuthorize()).AuthNo
        p.BeginManualTransaction("40000", "8000", "811218-9876", "4571000000000001", "1229", "11")
        Dim other As String = f.NextAuthorizeEvent(Sub() p.RequestAuthorize()).AuthNo
        Dim raised As Integer
        Dim counter As AuthorizeEventHandler = Sub(e) Threading.Interlocked.Increment(raised)
        AddHandler p.AuthorizeEvent, counter
        ' Capturing 25000 of the 30000 returns "00" and must raise exactly one Authorize event
        ' within the half-second wait.
        Assert.Equal("00", p.Capture(held, "25000"))
        Threading.Thread.Sleep(500)
        RemoveHandler p.AuthorizeEvent, counter
        Assert.Equal(1, raised)
        Assert.Equal("00", p.VoidTransaction(other))
        ' After a successful void, voiding again or capturing the voided authorization gives "25",
        ' and an empty authorization number gives "-1".
        Assert.Equal("25", p.VoidTransaction(other))
        Assert.Equal("25", p.Capture(other))
        Assert.Equal("-1", p.Capture(""))
        ' The settlement is expected to begin with "00", one transaction and 25000, so the
        ' captured amount counts and the voided authorization does not.
        Assert.StartsWith("00,1,25000,0,", p.SettleAll())
    End Sub

    <Fact>
    Public Sub ReadsTheMaintenanceNotice()
        ' With no notice set, the gateway's "0,0,," comes back as it is.
        Assert.Equal("0,0,,", p.CheckTalnedorMaintenance())
        f.Gateway.Maintenance = "1,1,Service,Tonight 22-23"
        Assert.Equal("1,1,Service,Tonight 22-23", p.CheckTalnedorMaintenance())
        f.Gateway.Maintenance = "0,0,,"
    End Sub

    <Fact>
    Public Sub LoadsTheKeysIntoTheTerminal()
        ' The test connects first so that the keys can be loaded into the terminal.
        p.Connect()
        Assert.Equal(1, p.LoadKeys())
        Assert.True(f.Showed("GN key loaded"))
        Assert.True(f.Showed("IK key loaded"))
        ' The gateway receives a key update that starts with both key answers and contains
        ' "GN1;IK1".
        Assert.StartsWith("SvarGN=OK;SvarIK=OK;", f.Gateway.KeyUpdate)
        Assert.Contains("GN1;IK1", f.Gateway.KeyUpdate)
    End Sub

    <Fact>
    Public Sub OfflineTransactionsNeedTheLicence()
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "talnedor-offline")
        p.SetOfflinePath(folder)
        ' For this card, both the offline transaction and processing a stored one are refused with
        ' "-20".
        Assert.Equal("-20", p.OfflineTransaction("10000", "2000", "4571000000000001=2912101", "R1", "123456"))
        Assert.Equal("-20", p.ProcessOfflineTransaction("00000001"))
        Dim longPan As String = "90" & New String("0"c, 64)
        ' The test builds a 66-digit PAN: "90", sixty-four zeros and the first digit 0 to 9 that
        ' passes Gateway.Luhn, then "=1229101". With this PAN the test expects an ID of at least
        ' six digits.
        Dim pan As String = longPan & Enumerable.Range(0, 10).First(Function(d) Global.Gateway.Gateway.Luhn(longPan & d)) & "=1229101"
        Dim id As String = p.OfflineTransaction("10000", "2000", pan, "R1", "123456")
        Assert.Matches("^\d{6,}$", id)
        ' The offline transaction is saved as the ID plus ".off" in the offline folder.
        ' GetOfflinePath is joined directly to the ID, so it must end with a separator.
        Assert.True(IO.File.Exists(p.GetOfflinePath() & id & ".off"))
    End Sub

    <Fact>
    Public Sub FailedDownloadIsNotTakenForTheOldFile()
        ' A stale file with the download's target name is left in place first, so a failed
        ' download must return False rather than be judged by whether the file exists.
        IO.File.WriteAllText(IO.Path.Combine(IO.Path.GetTempPath(), "talnedor-ftp.txt"), "from an earlier run")
        ' An FTP server that logs in but has no file to send.
        Dim server As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 47021)
        server.Start()
        Dim serve As New Threading.Thread(Sub()
                                              Try
                                                  Do
                                                      ' The server takes one client at a time. It answers
                                                      ' USER with 331, PASS with 230, PWD with 257, any
                                                      ' data-connection request or RETR with 550, and
                                                      ' everything else with 200.
                                                      Using client As Net.Sockets.TcpClient = server.AcceptTcpClient(), reader As New IO.StreamReader(client.GetStream()), writer As New IO.StreamWriter(client.GetStream())
                                                          writer.AutoFlush = True
                                                          writer.Write("220 ready" & vbCrLf)
                                                          Dim line As String = reader.ReadLine()
                                                          While line IsNot Nothing
                                                              Select Case line.Split(" "c)(0)
                                                                  Case "USER" : writer.Write("331 password" & vbCrLf)
                                                                  Case "PASS" : writer.Write("230 in" & vbCrLf)
                                                                  Case "PWD" : writer.Write("257 ""/""" & vbCrLf)
                                                                  Case "PASV", "EPSV", "RETR" : writer.Write("550 no" & vbCrLf)
                                                                  Case Else : writer.Write("200 ok" & vbCrLf)
                                                              End Select
                                                              line = reader.ReadLine()
                                                          End While
                                                      End Using
                                                  Loop
                                              Catch ex As Exception
                                              End Try
                                          End Sub)
        ' As a background thread, it cannot keep the test process alive.
        serve.IsBackground = True
        serve.Start()
        Try
            ' Because the server refuses every data connection and RETR, the download is expected
            ' to report failure.
            Assert.False(New FTP().downloadFile("127.0.0.1:47021", "till", "secret", "5000", "new.txt", IO.Path.GetTempPath(), "talnedor-ftp.txt"))
        Finally
            ' The listener is stopped in Finally so that port 47021 is freed even when the assert
            ' fails.
            server.Stop()
        End Try
    End Sub
End Class
