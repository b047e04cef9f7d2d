Imports Xunit

''' <summary>
''' Joins the "P2100" collection, so every test here gets the one shared TerminalFixture and its
''' single P2100 instance, and none runs in parallel with another test of that collection.
''' </summary>
<Collection("P2100")>
Public Class P2100TerminalTests
    Private ReadOnly f As TerminalFixture
    Private ReadOnly p As P2100

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this disconnect makes every test start
    ''' unconnected, whatever the previous test left behind.
    ''' </summary>
    Public Sub New(ByVal fixture As TerminalFixture)
        f = fixture
        p = fixture.P2100
        p.Disconnect()
    End Sub

    <Fact>
    Public Sub FindsConnectsAndDisconnects()
        Assert.Contains("/dev/ttyUSB1", p.GetPortsAsArray())
        Assert.Equal(String.Join(",", p.GetPortsAsArray()), p.GetPorts())
        ' FindTerminal(False) reports the port index it found (0, the index for /dev/ttyUSB1) and,
        ' as the next assert expects, does not leave a connection open.
        Assert.Equal(0, p.FindTerminal(False))
        Assert.False(p.IsConnected())
        Assert.Equal(1, p.Connect(0))
        Assert.True(p.IsConnected())
        ' A second Connect while already connected is expected to return 2, not 1, and a following
        ' Disconnect returns 1.
        Assert.Equal(2, p.Connect())
        Assert.Equal(1, p.Disconnect())
        Assert.False(p.IsConnected())
        Assert.Equal(1, p.Connect())
        p.Disconnect()
        ' No terminal answers on port 5, so Connect must report failure with a negative code.
        Assert.True(p.Connect(5) < 0)
    End Sub

    <Fact>
    Public Sub FindsAndConnectsAfterAShortReply()
        ' The terminal gives a short attributes reply to the probe; finding must still succeed.
        f.Terminal.NextAttributes = "?"
        Assert.Equal(0, p.FindTerminal(False))
        ' Set again so the probe made by Connect also gets the short reply.
        f.Terminal.NextAttributes = "?"
        Assert.Equal(1, p.Connect(0))
    End Sub

    <Fact>
    Public Sub FindsATerminalOnPortTen()
        ' A second terminal is started so that a tenth port has something to answer.
        Dim tenth As New P2100Terminal.Terminal(47109)
        tenth.Start()
        ' Creates the port name /dev/ttyUSB10 so the port appears in the list that FindTerminal
        ' searches.
        Process.Start("ln", "-s /dev/null /dev/ttyUSB10").WaitForExit()
        ' Port 0 does not answer the first probe, so whichever port is probed first, port 9 is found.
        f.Terminal.NextAttributes = ""
        Try
            ' The expected index follows the naming seen for port 0: ttyUSB1 maps to 0, so
            ' ttyUSB10 maps to 9.
            Assert.Equal(9, p.FindTerminal(False))
        Finally
            ' Resets the reply override on the shared terminal so later tests get normal replies.
            f.Terminal.NextAttributes = Nothing
            IO.File.Delete("/dev/ttyUSB10")
            tenth.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub StoresTheTerminalPort()
        p.SetTerminalComPort(0)
        Assert.Equal(0, p.GetTerminalComPort())
        ' -1 is accepted and returned unchanged.
        p.SetTerminalComPort(-1)
        Assert.Equal(-1, p.GetTerminalComPort())
    End Sub

    <Fact>
    Public Sub ReadsTheTerminalIdentification()
        ' DAR returns the terminal's identification string with "[" in front.
        Assert.Equal("[" & f.Terminal.Identification, p.DAR())
        Assert.Equal("0012345", p.GetTerminalSerial())
        ' Reading the identification or serial while unconnected is expected to leave the terminal
        ' unconnected.
        Assert.False(p.IsConnected())
        Assert.Matches("^\d+\.\d+\.\d+\.\d+,SWE$", p.GetVersion())
        Assert.EndsWith("TalnedorPosition.dll", p.GetLocationOnDisk())
        p.Connect()
        ' An empty reply, or one with no serial field, must make GetTerminalSerial return ""
        ' rather than fail.
        f.Terminal.NextAttributes = ""
        Assert.Equal("", p.GetTerminalSerial())
        f.Terminal.NextAttributes = ChrW(27) & "[HFT105"
        Assert.Equal("", p.GetTerminalSerial())
    End Sub

    <Fact>
    Public Sub ShowsTextAndBeeps()
        ' The "<time>" marker is replaced with the current time as HH:mm before the text is shown.
        Assert.Equal(1, p.SetText("Hej <time>", 1))
        Assert.True(f.Showed("Hej " & Now.ToString("HH:mm")))
        ' Of the four rows, the first two are expected on one shown line, "Row one" directly
        ' followed by "R{k".
        Assert.Equal(1, p.SetText("Row one", "R{k", "", "Row four"))
        Assert.True(f.Showed("Row oneR{k"))
        Assert.Equal(1, p.Beep(12))
        ' A request for 12 beeps is expected to reach the terminal as "beep 9".
        Assert.True(f.Showed("beep 9"))
    End Sub

    <Fact>
    Public Sub ReadsAGoodCardMasked()
        Assert.Equal(1, p.BeginManagedTransaction("1"))
        ' NextCardEvent adds its handler before running the action, so an event raised during the
        ' swipe is not missed.
        Dim e As CardDrawnEventArgs = f.NextCardEvent(Sub()
                                                          p.RequestCard()
                                                          f.Terminal.Swipe("4571000000000001=2912101123", "3rdtrack")
                                                      End Sub)
        ' The masking keeps the last four digits of the card number and the four characters after
        ' "=", for example "4571000000000001=2912101123" becomes "************0001=2912".
        Assert.Equal("************0001=2912", e.CardData)
        Assert.True(e.CreditCard) : Assert.False(e.ReadError)
        Assert.Equal("000000", e.ProcessCode)
        Assert.Equal("************0001=2912", p.GetCardData())
        ' The status is a bit set, so CARD_OK is tested by masking rather than by equality.
        Assert.Equal(P2100.TransactionStatusEnum.CARD_OK, p.GetTransactionStatus() And P2100.TransactionStatusEnum.CARD_OK)
        ' Card data set directly is masked in the same way as swiped data.
        p.SetCardData("5299000000000001=3001")
        Assert.Equal("************0001=3001", p.GetCardData())
    End Sub

    <Fact>
    Public Sub RejectsCardsAndReportsKeys()
        p.BeginManagedTransaction("1")
        Dim blocked As CardDrawnEventArgs = f.NextCardEvent(Sub()
                                                                ' Sixteen prompt texts are passed, yet only the
                                                                ' first four are expected to appear together on one
                                                                ' shown line, "abcd".
                                                                p.RequestCard("a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p")
                                                                f.Terminal.Swipe("4583000000000001=2912101")
                                                            End Sub)
        Assert.False(blocked.CreditCard)
        Assert.True(f.Showed("abcd"))
        Dim noSeparator As CardDrawnEventArgs = f.NextCardEvent(Sub()
                                                                    p.RequestCard()
                                                                    f.Terminal.Swipe("4571000000000001")
                                                                End Sub)
        ' Track data without "=" comes back with "?" appended and is not treated as a credit card.
        Assert.Equal("4571000000000001?", noSeparator.CardData)
        Assert.False(noSeparator.CreditCard)
        Dim key As CardDrawnEventArgs = f.NextCardEvent(Sub()
                                                            p.RequestCard()
                                                            ' Pressing a key instead of swiping is reported as a
                                                            ' read error.
                                                            f.Terminal.PressKey("C")
                                                        End Sub)
        Assert.True(key.ReadError)
        Assert.Equal(1, p.CancelRequestCard())
        ' Cancelling must clear the WAITING_FOR_CARD bit.
        Assert.Equal(0, p.GetTransactionStatus() And P2100.TransactionStatusEnum.WAITING_FOR_CARD)
        Threading.Thread.Sleep(500)
        ' With no card requested, a swipe must raise no event within the 5 second wait.
        Assert.Null(f.NextCardEvent(Sub() f.Terminal.Swipe("4571000000000001=2912101123")))
        ' The card swiped while no request was pending is expected to be reported as soon as a
        ' card is requested again.
        Assert.Equal("************0001=2912", f.NextCardEvent(Sub() p.RequestCard()).CardData)
    End Sub

    <Fact>
    Public Sub TakesAManualCardNumber()
        p.BeginManagedTransaction("1")
        ' The expiry is given as MMYY and stored as YYMM after "=", so "1229" becomes "=2912".
        Dim e As CardDrawnEventArgs = f.NextCardEvent(Sub() Assert.Equal(1, p.SetCardNumberManual("4571000000000001", "1229")))
        Assert.Equal("************0001=2912", e.CardData)
        ' This number differs from the accepted one only in its last digit and is rejected with
        ' -1, while expiry "0120" on a valid number gives -2.
        Assert.Equal(-1, p.SetCardNumberManual("4571000000000002", "1229"))
        Assert.Equal(-2, p.SetCardNumberManual("4571000000000001", "0120"))
        Assert.Equal(-1, p.SetCardNumberManual("4583000000000007", "1229"))
        Assert.Equal(-10, p.SetCardNumberManual("4539040000000008", "1229"))
        Assert.Equal(1, p.SetCardNumberManual("5601940009000001", "1229"))
        Assert.Equal(1, p.SetCardNumberManual("752600190900000001", "1229"))
    End Sub

    <Fact>
    Public Sub AsksForAndChecksThePersonnummer()
        p.BeginManagedTransaction("1")
        Dim asked As New Threading.ManualResetEvent(False)
        Dim handler As PersonnummerRequiredEventHandler = Sub(e) asked.Set()
        AddHandler p.PersonnummerRequiredEvent, handler
        ' Language 1 makes the default prompt read "ID or PASSPORT"; it is set back to 0 at the
        ' end because the fixture is shared.
        p.SetTerminalLanguage(1)
        Assert.Equal(1, p.RequestPersonnummer())
        Assert.True(asked.WaitOne(5000))
        Assert.True(f.Showed("ID or PASSPORT"))
        asked.Reset()
        p.RequestPersonnummer("Show", "your", "ID", "please")
        Assert.True(asked.WaitOne(5000))
        RemoveHandler p.PersonnummerRequiredEvent, handler
        Assert.Equal(P2100.TransactionStatusEnum.WAITING_FOR_PERSNO, p.GetTransactionStatus() And P2100.TransactionStatusEnum.WAITING_FOR_PERSNO)
        ' Each failure has its own code: 8 digits give -10, 12 digits give -20, a non-digit gives
        ' -30, and a change to the last digit gives -40.
        Assert.Equal(-10, p.EnterPersonnummer("81121898"))
        Assert.Equal(-20, p.EnterPersonnummer("198112189876"))
        Assert.Equal(-30, p.EnterPersonnummer("81121898x6"))
        Assert.Equal(-40, p.EnterPersonnummer("811218-9877"))
        Assert.Equal(1, p.EnterPersonnummer("811218-9876"))
        ' An accepted number clears the WAITING_FOR_PERSNO bit.
        Assert.Equal(0, p.GetTransactionStatus() And P2100.TransactionStatusEnum.WAITING_FOR_PERSNO)
        p.SetTerminalLanguage(0)
    End Sub

    <Fact>
    Public Sub ManagesTheTerminalKeys()
        p.Connect()
        ' The supervisor password comes from a non-public method reached through reflection, so
        ' the test does not hold its own copy.
        Dim supervisor As String = GetType(P2100).GetMethod("GetSupervisorPass", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(p, Nothing)
        ' A password with six extra leading zeros must be refused with -10.
        Assert.Equal(-10, p.DelKey("000000" & supervisor))
        Assert.Equal(1, p.DelKey(supervisor))
        Assert.True(f.Showed("keys deleted"))
        Assert.Contains("SEC1", p.CheckKeys())
    End Sub

    <Fact>
    Public Sub UnlocksAK1200()
        ' Replaces the identification the terminal reports before connecting, so that Connect sees
        ' this terminal type.
        f.Terminal.Identification = "HFT507;SEC1;SN0012345;77;V2;SW0"
        Assert.Equal(1, p.Connect())
        Assert.False(p.GetLockStatus())
        Assert.True(p.UnlockPED())
        Assert.True(p.GetLockStatus())
    End Sub

    <Fact>
    Public Sub KeepsTheSettings()
        p.SetTellusPayID("10000001")
        Assert.Equal("10000001", p.GetTellusPayID())
        p.SetTerminalID("5001")
        ' The test expects "5001" to be read back as "14500", while a seven-digit ID such as
        ' "1400012" is kept as given.
        Assert.Equal("14500", p.GetTerminalID())
        p.SetTerminalID("1400012")
        Assert.Equal("1400012", p.GetTerminalID())
        p.SetTerminalLanguage(-1)
        ' A negative language is stored as "0".
        Assert.Equal("0", p.GetTerminalLanguage())
        p.SetLogFilePath("")
        ' An empty path or host falls back to a built-in default.
        Assert.Equal("C:\Talnedor.log", p.GetLogFilePath())
        p.SetHost("")
        Assert.Equal("secure.gateway.example", p.GetHost())
        p.SetWebTimeout(500)
        ' A timeout of 500 is replaced by 30000.
        Assert.Equal(30000, p.GetWebTimeout())
        p.SetSecurityLevelKey("abc")
        Assert.Equal("abc", p.GetSecurityLevelKey())
        ' Cleared again so the key does not carry over to later tests through the shared instance.
        p.SetSecurityLevelKey("")
        p.SetReceiptID("R1")
        Assert.Equal("R1", p.GetReceiptID())
        p.SetProcessCode("200000")
        Assert.Equal("200000", p.GetProcessCode())
    End Sub
End Class
