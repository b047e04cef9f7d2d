Imports System.Threading
Imports Xunit

''' <summary>
''' The shared "EMV" collection makes xUnit run this class and the other "EMV" classes one after
''' another on the same fixture. Settings and state left on the library, the emulated terminal and
''' the emulated bank therefore carry over from one test to the next.
''' </summary>
<Collection("EMV")>
Public Class EmvPaymentTests
    Private ReadOnly f As EmvFixture
    Private ReadOnly emv As P2100_EMV

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test in this class starts with the bank
    ''' host on port 47600 and a connection on port 1. This matters after the test further down that
    ''' points the host at an unreachable port.
    ''' </summary>
    Public Sub New(ByVal fixture As EmvFixture)
        f = fixture
        emv = fixture.Emv
        emv.SetHost("127.0.0.1:47600")
        emv.Connect(1)
    End Sub

    <Fact>
    Public Sub BeginTransactionPaysWithAChipCardAndPin()
        ' The ";" delimiter makes the receipt easy to split further down. The test ends by putting
        ' back "¤", which the settings test in this collection expects as the current delimiter.
        emv.SetReceiptDelimiterToken(";")
        ' The PIN is handed to the emulated terminal before the transaction starts. Its four
        ' digits are each expected to raise PinKeyPressedEvent, and they are counted with
        ' Interlocked because the handler may run off the test thread.
        f.Terminal.EnterPin("1234")
        Dim keys As Integer
        Dim keyHandler As PinKeyPressedEventHandler = Sub(k) Interlocked.Increment(keys)
        AddHandler emv.PinKeyPressedEvent, keyHandler
        ' NextAuthorizeEvent runs the action and gives back the arguments of the Authorize event
        ' that follows it. The card is presented only after BeginTransaction has returned 1.
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub()
                                                               Assert.Equal(1, emv.BeginTransaction("10000", "2500", "752", "31"))
                                                               f.Terminal.PresentCard("4571000000000001=2912101123", "DOE/JOHN", True)
                                                           End Sub)
        ' The handler is removed at once because the library instance is shared, so later tests
        ' must not add to this count.
        RemoveHandler emv.PinKeyPressedEvent, keyHandler
        Assert.True(e.AuthorizeOK)
        Assert.Equal(4, keys)
        Assert.True(f.Showed("PIN asked"))
        Assert.Equal("00", emv.GetTransactionResponseCode())
        ' The authorization number the library reports must equal the one the emulated bank
        ' stored. The first BeginTransaction argument reaches the bank unchanged in minor units:
        ' "10000" arrives as 10000.
        Assert.Equal(f.Bank.Purchases.Last().AuthNo, emv.GetTransactionAuthorizationNumber())
        Assert.Equal(10000L, f.Bank.Purchases.Last().Amount)
        Dim receipt As String() = emv.GetReceiptData().Split(";"c)
        ' The first three receipt fields are expected to be the response code, the authorization
        ' number and the card scheme.
        Assert.Equal({"00", emv.GetTransactionAuthorizationNumber(), "VISA"}, receipt.Take(3))
        emv.SetReceiptDelimiterToken("¤")
    End Sub

    <Fact>
    Public Sub BeginTransactionDeclinesAnExpiredCard()
        ' This track 2 differs from the approved card only in the digits after "=", and the
        ' emulated bank answers 02.
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub()
                                                               emv.BeginTransaction("10000", "2500", "752", "32")
                                                               f.Terminal.PresentCard("4571000000000001=2001101123")
                                                           End Sub)
        Assert.False(e.AuthorizeOK)
        Assert.Equal("02", e.ResponseCode)
        ' The transaction status is a set of flag bits. And-ing it with DECLINED gives a nonzero
        ' result only when that bit is set.
        Assert.NotEqual(0, emv.GetTransactionStatus() And P2100_EMV.TransactionStatusEnum.DECLINED)
    End Sub

    <Fact>
    Public Sub ManagedTransactionAsksForTheAmountThenPays()
        Dim amountAsked As Boolean
        AddHandler emv.AmountRequiredEvent, Sub(a) amountAsked = True
        Assert.Equal(1, emv.BeginManagedTransaction("33"))
        Dim drawn As CardDrawnEventArgs = f.NextCardEvent(Sub()
                                                              Assert.Equal(1, emv.RequestCard())
                                                              f.Terminal.PresentCard("4571000000000001=2912101123")
                                                          End Sub)
        Assert.NotNull(drawn)
        Assert.True(drawn.CreditCard)
        ' Asking for authorization before any amount is entered returns -1. The test then expects
        ' AmountRequiredEvent within 5 s.
        Assert.Equal(-1, emv.RequestAuthorize())
        Assert.True(SpinWait.SpinUntil(Function() amountAsked, 5000))
        ' The amounts add up at the bank: "75.00" is 7500 in minor units, and the cashback of 2000
        ' brings it to 9500, the amount checked below.
        Assert.Equal(1, emv.EnterAmount("75.00", "15.00"))
        Assert.Equal(1, emv.EnterCashbackAmount("2000"))
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub() Assert.Equal(1, emv.RequestAuthorize()))
        Assert.True(e.AuthorizeOK)
        Assert.Equal(9500L, f.Bank.Purchases.Last().Amount)
        ' A second managed transaction is cancelled after a card request. The results of the
        ' following RequestCard and CancelTransaction are not checked; the test only requires that
        ' the connection survives them.
        emv.BeginManagedTransaction("34")
        emv.RequestCard()
        Assert.Equal(1, emv.CancelManagedTransaction())
        emv.RequestCard()
        emv.CancelTransaction()
        Assert.True(emv.IsConnected())
    End Sub

    <Fact>
    Public Sub ManagedTransactionPaysWithAKeyedInCard()
        Assert.Equal(1, emv.BeginManagedTransaction("40"))
        ' A PAN keyed in with a four-digit expiry raises the card event, and the bank receives
        ' that PAN. "100.00" arrives as 10000.
        Assert.NotNull(f.NextCardEvent(Sub() Assert.Equal(1, emv.SetCardNumberManual("4571000000000001", "1229"))))
        Assert.Equal(1, emv.EnterAmount("100.00", "25.00"))
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub() Assert.Equal(1, emv.RequestAuthorize()))
        Assert.True(e.AuthorizeOK)
        Assert.Equal("4571000000000001", f.Bank.Purchases.Last().PAN)
        Assert.Equal(10000L, f.Bank.Purchases.Last().Amount)
        ' Keyed in as a full track 2, the card is read as swiped.
        Assert.Equal(1, emv.BeginManagedTransaction("41"))
        Assert.Equal(1, emv.RequestCard())
        ' In the masked card data only the last four PAN digits and the first four digits after
        ' "=" show: 5412750000000001=2808201456 gives ************0001=2808.
        Dim drawn As CardDrawnEventArgs = f.NextCardEvent(Sub() Assert.Equal(1, emv.SetCardNumberManual("5412750000000001=2808201456", "")))
        Assert.NotNull(drawn)
        Assert.Equal("************0001=2808", drawn.CardData)
        Assert.Equal(1, emv.EnterAmount("50.00", "10.00"))
        Assert.True(f.NextAuthorizeEvent(Sub() Assert.Equal(1, emv.RequestAuthorize())).AuthorizeOK)
        Assert.Equal("5412750000000001", f.Bank.Purchases.Last().PAN)
        Assert.Equal(5000L, f.Bank.Purchases.Last().Amount)
    End Sub

    <Fact>
    Public Sub RefundsAKnownPurchaseOnly()
        ' A purchase on this card comes first, so the refund below has a purchase at the bank to
        ' match.
        f.NextAuthorizeEvent(Sub()
                                 emv.BeginTransaction("40000", "8000", "752", "35")
                                 f.Terminal.PresentCard("5500000000000004=2912101123")
                             End Sub)
        ' The refund starts with only the password and a receipt ID. The card comes from the
        ' terminal and the amount from EnterAmount.
        Assert.Equal(1, emv.Refund("1234", "", "", "", "", "36"))
        emv.RequestCard()
        f.Terminal.PresentCard("5500000000000004=2912101123", "", True)
        ' The half-second pause gives the card read time to be handled before the amount is
        ' entered.
        Thread.Sleep(500)
        Assert.Equal(1, emv.EnterAmount("300.00", "60.00"))
        ' The customer types the PIN after 13 s, past the 10 s that the terminal's other answers take.
        Task.Delay(13000).ContinueWith(Sub(t) f.Terminal.EnterPin("1234"))
        ' Because the PIN only arrives after 13 s, NextAuthorizeEvent has to wait longer than that
        ' for the event.
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub() Assert.Equal(1, emv.RequestAuthorize()))
        Assert.True(e.AuthorizeOK)
        ' The refund of "300.00" is stored as 30000 refunded on the earlier purchase with this
        ' PAN.
        Assert.Equal(30000L, f.Bank.Purchases.Find(Function(t) t.PAN = "5500000000000004").Refunded)
        ' The test disconnects and connects again before the chargeback, so the chargeback starts
        ' on a new connection.
        Assert.Equal(1, emv.Disconnect())
        emv.Connect(1)
        Assert.Equal(1, emv.Chargeback("1234", "", "", "", "", "37"))
        emv.RequestCard()
        f.Terminal.PresentCard("4111111111111111=2912101123")
        Thread.Sleep(500)
        emv.EnterAmount("300.00", "60.00")
        ' A chargeback on a card the bank has no purchase for makes RequestAuthorize return -20,
        ' and the event reports a failed authorization.
        Assert.False(f.NextAuthorizeEvent(Sub() Assert.Equal(-20, emv.RequestAuthorize())).AuthorizeOK)
    End Sub

    <Fact>
    Public Sub VoidsAnApprovedPurchase()
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub()
                                                               emv.BeginTransaction("20000", "4000", "752", "38")
                                                               f.Terminal.PresentCard("4571000000000001=2912101123")
                                                           End Sub)
        ' A second purchase reuses receipt ID "38" with another card and amount, so the void below
        ' must pick its purchase by authorization number alone.
        f.NextAuthorizeEvent(Sub()
                                 emv.BeginTransaction("30000", "6000", "752", "38")
                                 f.Terminal.PresentCard("5500000000000004=2912101123")
                             End Sub)
        ' The bank host voids an authorisation only for its card and amount.
        Assert.Equal("1", emv.VoidTransaction(e.AuthNo))
        Assert.True(f.Bank.Purchases.Find(Function(t) t.AuthNo = e.AuthNo).Voided)
        ' Voiding the same number again returns "-1", and so does an authorization number the bank
        ' never issued.
        Assert.Equal("-1", emv.VoidTransaction(e.AuthNo))
        Assert.Equal("-1", emv.VoidTransaction("999999"))
    End Sub

    <Fact>
    Public Sub SettlesTheTerminalsAndTheHostsTotals()
        ' The first settlement clears any totals left by earlier tests; its result is not checked.
        emv.SettleAll()
        ' This purchase is voided later, so it must not show up in the totals.
        Dim voided As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub()
                                                                    emv.BeginTransaction("10000", "2500", "752", "42")
                                                                    f.Terminal.PresentCard("4571000000000001=2912101123")
                                                                End Sub)
        emv.BeginManagedTransaction("43")
        emv.RequestCard()
        f.Terminal.PresentCard("5500000000000004=2912101123")
        Thread.Sleep(500)
        emv.EnterAmount("75.00", "15.00")
        emv.EnterCashbackAmount("2000")
        f.NextAuthorizeEvent(Sub() emv.RequestAuthorize())
        emv.VoidTransaction(voided.AuthNo)
        emv.Refund("1234", "", "", "", "", "44")
        emv.RequestCard()
        f.Terminal.PresentCard("5500000000000004=2912101123")
        Thread.Sleep(500)
        emv.EnterAmount("30.00", "6.00")
        f.NextAuthorizeEvent(Sub() emv.RequestAuthorize())
        ' Each total group holds a purchase count of four digits, a purchase sum of nineteen
        ' digits, a refund count and a refund sum. 9500 is the managed purchase (7500 plus 2000
        ' cashback), and 3000 is the refund of "30.00". The voided 10000 is left out. The group
        ' appears twice, once for the terminal and once for the host.
        Dim totals As String = "0001;0000000000000009500;0001;0000000000000003000"
        Assert.Equal(totals & ";" & totals, emv.SettleAll())
        totals = "0000;0000000000000000000;0000;0000000000000000000"
        ' Settling again straight away returns zero counts and sums in both groups.
        Assert.Equal(totals & ";" & totals, emv.SettleAll())
    End Sub

    <Fact>
    Public Sub UnreachableHostIsANetworkError()
        ' Only this test uses port 47601. The next test's constructor sets 47600 again.
        emv.SetHost("127.0.0.1:47601")
        Dim e As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub()
                                                               emv.BeginTransaction("10000", "2500", "752", "39")
                                                               f.Terminal.PresentCard("4571000000000001=2912101123")
                                                           End Sub)
        Assert.False(e.AuthorizeOK)
        Assert.NotEqual(0, e.NetErrorCode)
        ' The network error in the event is nonzero and equal to what GetNetworkError reports.
        Assert.Equal(e.NetErrorCode, emv.GetNetworkError())
        Assert.True(f.Showed("no contact"))
        ' The Pay reply without a response code raises the Authorize event once more.
        Assert.Equal(e.NetErrorCode, f.NextAuthorizeEvent(Sub() Return).NetErrorCode)
    End Sub
End Class
