Imports System.Threading
Imports Xunit

<Collection("EMV")>
Public Class EmvTerminalTests
    Private ReadOnly f As EmvFixture
    Private ReadOnly emv As P2100_EMV

    ''' <summary>
    ''' Unlike the other EMV classes, this constructor does not connect, so each test here manages
    ''' the connection itself.
    ''' </summary>
    Public Sub New(ByVal fixture As EmvFixture)
        f = fixture
        emv = fixture.Emv
    End Sub

    <Fact>
    Public Sub ConnectsFindsAndDisconnects()
        ' Port 0 has no terminal and gives -30. The emulated terminal sits on port 1.
        Assert.Equal(-30, emv.Connect(0))
        Assert.Equal(1, emv.Connect(1))
        Assert.True(emv.IsConnected())
        Assert.Equal(1, emv.Disconnect())
        Assert.False(emv.IsConnected())
        ' Disconnecting while already disconnected still returns 1.
        Assert.Equal(1, emv.Disconnect())
        ' Connect with no port searches for the terminal. GetPorts is expected to list
        ' /dev/ttyUSB1, so port numbers map to /dev/ttyUSB device names.
        Assert.Equal(1, emv.Connect())
        Assert.Contains("/dev/ttyUSB1", emv.GetPorts())
        Assert.True(emv.IsConnected())
    End Sub

    <Fact>
    Public Sub FindsATerminalOnAPortNumberedTenOrHigher()
        ' The device name for port 11 is created as a link to /dev/null only if it is missing, and
        ' it is deleted only if this test made it. The terminal is moved back to port 1 before the
        ' assert, so a failed check does not strand later tests.
        Dim made As Boolean = Not IO.File.Exists("/dev/ttyUSB11")
        If made Then Process.Start("ln", "-s /dev/null /dev/ttyUSB11").WaitForExit()
        f.Terminal.ComPort = "11"
        ' FindTerminal(True) returns the port number it found, so the search must reach the
        ' two-digit name ttyUSB11.
        Dim port As Integer = emv.FindTerminal(True)
        f.Terminal.ComPort = "1"
        If made Then IO.File.Delete("/dev/ttyUSB11")
        Assert.Equal(11, port)
    End Sub

    <Fact>
    Public Sub RefusesATerminalWithAShortSoftwareVersion()
        ' Refused at once by the reply's handler, not after the 10 s wait for a handler that failed.
        f.Terminal.SoftwareVersion = "EMV01"
        ' The stopwatch holds the refusal to under 5 s.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim result As Integer = emv.Connect(1)
        ' "EMV01130" is the version the other tests run with, and it is put back before asserting.
        f.Terminal.SoftwareVersion = "EMV01130"
        Assert.Equal(-30, result)
        Assert.InRange(watch.ElapsedMilliseconds, 0, 5000)
    End Sub

    <Fact>
    Public Sub InitRefusedByTheTerminalFails()
        f.Terminal.InitOk = False
        ' iPOS_Init is called directly with a folder under the temp path, port "1" and the COM
        ' type. A terminal that refuses init gives -1, and InitOk is set back before the assert.
        Dim result As Integer = P2100_EMV.doiPOS.iPOS_Init(IO.Path.GetTempPath() & "iPOS", "1", iPOS.comTypes.iPOS_COM, False)
        f.Terminal.InitOk = True
        Assert.Equal(-1, result)
    End Sub

    <Fact>
    Public Sub ReadsACardOnly()
        emv.Connect(1)
        ' A plain card read returns the full, unmasked track 2 in the event, unlike the masked
        ' data in transaction reads.
        Dim drawn As CardDrawnEventArgs = f.NextCardEvent(Sub()
                                                              Assert.Equal(1, emv.ReadCardOnly("Dra kortet", ""))
                                                              f.Terminal.PresentCard("4571000000000001=2912101123", "DOE/JOHN")
                                                          End Sub)
        Assert.NotNull(drawn)
        Assert.Equal("4571000000000001=2912101123", drawn.CardData)
        ' The track 2 hash is the lowercase hex SHA-1 of the track's ASCII bytes, 40 characters
        ' long.
        Dim hash As Byte() = Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.ASCII.GetBytes("4571000000000001=2912101123"))
        Assert.Equal(BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant(), emv.GetTrack2Hash())
        ' "DOE/JOHN" on the card reads back as "DOE JOHN". The expiry is the four digits after
        ' "=", and the BIN is the first six PAN digits.
        Assert.Equal("DOE JOHN", emv.GetCardholderName())
        Assert.Equal("2912", emv.GetExpireDate())
        Assert.Equal("457100", emv.GetCardBin())
        ' The stored card data must not contain the first ten PAN digits.
        Assert.DoesNotContain("4571000000", emv.GetCardData())
        ' A second read is started so that there is something to cancel. Cancelling returns "1"
        ' the first time and "-1" when nothing is pending.
        Assert.Equal(1, emv.ReadCardOnly("Dra kortet", ""))
        Assert.Equal("1", emv.CancelReadCardOnly())
        Assert.Equal("-1", emv.CancelReadCardOnly())
    End Sub
End Class

''' <summary>
''' This class shares the "EMV" collection and connects on port 1 before each test. It keeps
''' whatever host the previous test left.
''' </summary>
<Collection("EMV")>
Public Class EmvJobTests
    Private ReadOnly f As EmvFixture
    Private ReadOnly emv As P2100_EMV

    Public Sub New(ByVal fixture As EmvFixture)
        f = fixture
        emv = fixture.Emv
        emv.Connect(1)
    End Sub

    <Fact>
    Public Sub RequestsAndCancelsACard()
        Dim info As InfoEventArgs = Nothing
        ' The handler keeps the latest InfoEvent for the wait below.
        AddHandler emv.InfoEvent, Sub(e) info = e
        Assert.Equal(1, emv.BeginManagedTransaction("1"))
        Assert.Equal(1, emv.RequestCard())
        ' Requesting a card shows "new customer P" on the terminal and sets the WAITING_FOR_CARD
        ' bit.
        Assert.True(f.Showed("new customer P"))
        Assert.NotEqual(0, emv.GetTransactionStatus() And P2100_EMV.TransactionStatusEnum.WAITING_FOR_CARD)
        f.Terminal.PresentCard("4571000000000001=2912101123", "", True)
        ' After the card is presented, an InfoEvent with ActionType 5 is expected within 10 s.
        Assert.True(SpinWait.SpinUntil(Function() info IsNot Nothing, 10000))
        Assert.Equal(5, info.ActionType)
        Assert.Equal(1, emv.CancelRequestCard())
        ' Cancelling the card request clears the WAITING_FOR_CARD bit.
        Assert.Equal(0, emv.GetTransactionStatus() And P2100_EMV.TransactionStatusEnum.WAITING_FOR_CARD)
    End Sub

    <Fact>
    Public Sub TakesAManualCardNumber()
        ' Outside a managed transaction, a keyed card number is refused with -2.
        Assert.Equal(-2, emv.SetCardNumberManual("4571000000000001", "1201"))
        Assert.Equal(1, emv.BeginManagedTransaction("2"))
        ' Inside a managed transaction, a full track 2 with an empty expiry is passed to the
        ' terminal and shown as entered card data.
        Assert.Equal(1, emv.SetCardNumberManual("4571000000000001=2912101123", ""))
        Assert.True(f.Showed("card data entered: 4571000000000001=2912101123"))
        Assert.Equal(1, emv.CancelManagedTransaction())
        ' The test ends disconnected, and the next constructor connects again.
        Assert.Equal(1, emv.Disconnect())
    End Sub

    <Fact>
    Public Sub LoadsKeys()
        Assert.Equal(1, emv.LoadKeys())
        Assert.True(f.Showed("parameters loaded"))
    End Sub

    <Fact>
    Public Sub PassesPromptsToTheTillAndItsAnswersBack()
        Dim info As InfoEventArgs = Nothing
        AddHandler emv.InfoEvent, Sub(e) info = e
        ' A prompt from the terminal reaches the till as an InfoEvent carrying the row text and
        ' the allowed answers "EB,NO".
        f.Terminal.Prompt("APPROVE?")
        Assert.True(SpinWait.SpinUntil(Function() info IsNot Nothing, 10000))
        Assert.Equal("APPROVE?", info.InfoRow1)
        Assert.Equal("EB,NO", info.ActionCommands)
        ' GetInfoEvent gives the same prompt as one delimited string that begins with row 1.
        Assert.StartsWith("APPROVE?" & emv.GetReceiptDelimiterToken(), emv.GetInfoEvent())
        ' "E" is not among the allowed answers and returns -10. "EB" with "1234" is forwarded to
        ' the terminal as "answer EB 1234".
        Assert.Equal(-10, emv.InfoResponse("E"))
        Assert.Equal(1, emv.InfoResponse("EB", "1234"))
        Assert.True(f.Showed("answer EB 1234"))
        ' An empty personnummer answers NO with empty text, shown as "answer NO ".
        Assert.Equal(1, emv.EnterPersonnummer(""))
        Assert.True(f.Showed("answer NO "))
        ' Asked to open the cash drawer, the library itself answers NO.
        f.Terminal.Prompt("Open drawer?", "61", forced:=False)
        ' The test waits until the newest line shown on the terminal is an answer.
        Assert.True(SpinWait.SpinUntil(Function() f.Terminal.Shown.Last().StartsWith("answer"), 10000))
        Assert.Equal("answer NO ", f.Terminal.Shown.Last())
    End Sub

    <Fact>
    Public Sub KeepsTheSettings()
        ' The address is taken, but the second call, with a host name, leaves GetHost returning
        ' the earlier address.
        emv.SetHost("127.0.0.1:47600")
        Assert.Equal("127.0.0.1:47600", emv.GetHost())
        emv.SetHost("localhost:47601")
        Assert.Equal("127.0.0.1:47600", emv.GetHost())
        ' "¤" is the delimiter the payment test puts back, and this test sets it back again too.
        Assert.Equal("¤", emv.GetReceiptDelimiterToken())
        emv.SetReceiptDelimiterToken(";")
        Assert.Equal(";", emv.GetReceiptDelimiterToken())
        emv.SetReceiptDelimiterToken("¤")
        ' An empty log path falls back to the default path checked here.
        emv.SetLogFilePath("")
        Assert.Equal("C:\Talnedor.log", emv.GetLogFilePath())
        emv.SetTellusPayID("10000001")
        Assert.Equal("10000001", emv.GetTellusPayID())
        emv.SetTerminalID("5001")
        Assert.Equal("14500", emv.GetTerminalID())
        emv.SetSecurityLevelKey("abc")
        Assert.Equal("abc", emv.GetSecurityLevelKey())
        emv.SetSecurityLevelKey("")
        ' The 101-character receipt ID is not read back; only the following "R7" must read back
        ' unchanged.
        emv.SetReceiptID(New String("x"c, 101))
        emv.SetReceiptID("R7")
        Assert.Equal("R7", emv.GetReceiptID())
        Assert.EndsWith(",SWE,EMV", emv.GetVersion())
        Assert.EndsWith("TalnedorPosition.dll", emv.GetLocationOnDisk())
        ' The status string is the status value in binary, padded to 22 digits. For example, a
        ' status of 6 gives twenty zeros followed by "110".
        Assert.Equal(Convert.ToString(emv.GetTransactionStatus(), 2).PadLeft(22, "0"c), emv.GetTransactionStatusString())
    End Sub

    <Fact>
    Public Sub ChecksTheMaintenanceNotice()
        ' The maintenance notice comes from the emulated gateway, and the returned text starts
        ' with it.
        f.Gateway.Maintenance = "1,1,Service,Tonight"
        Assert.StartsWith("1,1,Service,Tonight", emv.CheckTalnedorMaintenance())
        ' A long text is read whole.
        f.Gateway.Maintenance = "1,1,Service," & New String("x"c, 1200)
        ' A 1200-character notice must come back whole.
        Assert.Equal("1,1,Service," & New String("x"c, 1200), emv.CheckTalnedorMaintenance())
        ' "0,0,," is the empty notice that the P2100 maintenance test expects.
        f.Gateway.Maintenance = "0,0,,"
    End Sub
End Class
