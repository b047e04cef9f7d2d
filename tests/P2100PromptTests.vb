Imports System.Threading
Imports Xunit
Imports Status = Talnedor.Position.P2100.TransactionStatusEnum

<Collection("P2100")>
Public Class P2100PromptTests
    Private ReadOnly f As TerminalFixture
    Private ReadOnly p As P2100

    ''' <summary>
    ''' Each test starts with the host on port 47443 and terminal language 1. The expected screen
    ''' texts below are in that language.
    ''' </summary>
    Public Sub New(ByVal fixture As TerminalFixture)
        f = fixture
        p = fixture.P2100
        p.SetHost("localhost:47443")
        p.SetTerminalLanguage(1)
    End Sub

    ''' <summary>Waits up to 10 s for condition.</summary>
    Private Shared Function Eventually(ByVal condition As Func(Of Boolean)) As Boolean
        ' The loop makes up to 500 checks 20 ms apart, so it gives up after about 10 s and returns
        ' True as soon as the condition holds.
        For i As Integer = 1 To 500
            If condition() Then Return True
            Thread.Sleep(20)
        Next
        Return False
    End Function

    <Fact>
    Public Sub RequestPinReadsKeysAndPinData()
        p.BeginManagedTransaction("1")
        Dim keys As Integer
        Dim entered As PinEnteredEventArgs = Nothing
        AddHandler p.PinKeyPressedEvent, Sub(e) Interlocked.Increment(keys)
        AddHandler p.PinEnteredEvent, Sub(e) entered = e
        Assert.Equal(1, p.RequestPin())
        Assert.True(f.Has(Status.WAITING_FOR_PIN))
        f.Terminal.EnterPin("1234")
        ' The test waits for both the entered event and all four key presses of "1234".
        Assert.True(Eventually(Function() entered IsNot Nothing AndAlso keys = 4))
        Assert.True(entered.PinOK)
        ' PIN data is 36 characters and the MAC is 16, and the event carries the same PIN data as
        ' the getter.
        Assert.Equal(36, p.GetPinData().Length)
        Assert.Equal(p.GetPinData(), entered.PinData)
        Assert.Equal(16, p.GetPinMac().Length)
        Assert.False(f.Has(Status.WAITING_FOR_PIN))
        entered = Nothing
        ' The first three rows are shown joined on the terminal. An empty PIN entry gives NoPin
        ' True and PinOK False.
        p.RequestPin("Your", "PIN", "please", "", 45, "Thank", "you", "", "")
        Assert.True(f.Showed("YourPINplease"))
        f.Terminal.EnterPin("")
        Assert.True(Eventually(Function() entered IsNot Nothing))
        Assert.True(entered.NoPin) : Assert.False(entered.PinOK)
        p.RequestPin()
        p.CancelRequestPin()
        ' Cancelling clears WAITING_FOR_PIN.
        Assert.False(f.Has(Status.WAITING_FOR_PIN))
        ' The customer still types a PIN, at a field that is gone: the next card read gets the swipe.
        Thread.Sleep(500)
        f.Terminal.EnterPin("1234")
        ' The card read returns the same masked data in the event and from GetCardData.
        Dim drawn As CardDrawnEventArgs = f.NextCardEvent(Sub()
                                                              p.RequestCard()
                                                              f.Terminal.Swipe("4571000000000001=2912101123")
                                                          End Sub)
        Assert.Equal("************0001=2912", drawn.CardData)
        Assert.Equal("************0001=2912", p.GetCardData())
        ' SetPinData replaces both values, which then read back as given.
        p.SetPinData("00112233445566778899", "MAC1")
        Assert.Equal("00112233445566778899", p.GetPinData()) : Assert.Equal("MAC1", p.GetPinMac())
    End Sub

    <Fact>
    Public Sub RequestConfirmAmountAsksConfirmsAndAborts()
        p.BeginManagedTransaction("1")
        Dim required As New ManualResetEvent(False)
        Dim confirmed As AmountConfirmedEventArgs = Nothing
        AddHandler p.AmountRequiredEvent, Sub(e) required.Set()
        AddHandler p.AmountConfirmedEvent, Sub(e) confirmed = e
        ' Asking for confirmation before any amount only raises AmountRequiredEvent; its return
        ' value is not checked.
        p.RequestConfirmAmount()
        Assert.True(required.WaitOne(5000))
        p.EnterAmount("100.00", "25.00")
        ' Once an amount is entered, the request returns 1 and the terminal shows both amounts
        ' after "E".
        Assert.Equal(1, p.RequestConfirmAmount())
        Assert.True(f.Showed("E 100.00 - 25.00"))
        ' "E" confirms and sets AMOUNT_CONFIRMED. "C" below aborts, with AbortByUser set and
        ' AmountConfirmed False.
        f.Terminal.PressKey("E")
        Assert.True(Eventually(Function() confirmed IsNot Nothing))
        Assert.True(confirmed.AmountConfirmed)
        Assert.True(f.Has(Status.AMOUNT_CONFIRMED))
        confirmed = Nothing
        p.RequestConfirmAmount("Pay", "100", "kr?", "", "Wait", "", "", "")
        Assert.True(f.Showed("Pay100kr?"))
        f.Terminal.PressKey("C")
        Assert.True(Eventually(Function() confirmed IsNot Nothing))
        Assert.True(confirmed.AbortByUser) : Assert.False(confirmed.AmountConfirmed)
        p.RequestConfirmAmount()
        ' A pending confirmation sets WAITING_FOR_AMMOUNT_CONFIRM, and the cancel clears it.
        Assert.True(f.Has(Status.WAITING_FOR_AMMOUNT_CONFIRM))
        p.CancelRequestConfirmAmount()
        Assert.False(f.Has(Status.WAITING_FOR_AMMOUNT_CONFIRM))
    End Sub

    <Fact>
    Public Sub RequestCardChoiceSetsTheProcessCode()
        p.BeginManagedTransaction("1")
        Dim choice As CardChoiceEventArgs = Nothing
        AddHandler p.CardChoiceEvent, Sub(e) choice = e
        p.RequestCardChoice()
        Assert.True(f.Showed("DEBIT     CREDIT"))
        ' Key "1" gives Choice 1, KeyPressed 1 and process code "002000".
        f.Terminal.PressKey("1")
        Assert.True(Eventually(Function() choice IsNot Nothing))
        Assert.Equal(1, choice.Choice) : Assert.Equal("002000", choice.ProcessCode) : Assert.Equal(1, choice.KeyPressed)
        choice = Nothing
        ' The result depends on the process code set beforehand: from "200000", key "2" gives
        ' Choice 0 and "203000".
        p.SetProcessCode("200000")
        p.RequestCardChoice("Konto", "eller", "kredit", "", "Vänta", "", "", "")
        f.Terminal.PressKey("2")
        Assert.True(Eventually(Function() choice IsNot Nothing))
        Assert.Equal(0, choice.Choice) : Assert.Equal("203000", p.GetProcessCode())
        p.RequestCardChoice()
        ' A pending choice sets WAITING_FOR_FSB, and the cancel clears it.
        Assert.True(f.Has(Status.WAITING_FOR_FSB))
        p.CancelRequestCardChoice()
        Assert.False(f.Has(Status.WAITING_FOR_FSB))
    End Sub

    <Fact>
    Public Sub BeginTransactionWithPinIsAuthorized()
        Dim authorized As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub()
                                                                      ' The swipe, the PIN and the "E" key all happen
                                                                      ' inside the action, and no RequestAuthorize is
                                                                      ' called, so BeginTransaction drives the whole flow
                                                                      ' up to the Authorize event.
                                                                      Assert.Equal(1, p.BeginTransaction("10000", "2500", "752", "21"))
                                                                      f.Terminal.Swipe("4571000000000001=2912101123")
                                                                      f.Terminal.EnterPin("1234")
                                                                      f.Terminal.PressKey("E")
                                                                  End Sub)
        Assert.True(authorized.AuthorizeOK)
        Assert.Equal(10000L, f.Gateway.Transactions.Last().Amount)
        ' When the transaction ends, TRANSACTION_ACTIVE clears and the terminal's idle text
        ' "V[LKOMMEN" is shown again.
        Assert.True(Eventually(Function() Not f.Has(Status.TRANSACTION_ACTIVE)))
        Assert.True(f.Showed("V[LKOMMEN"))
    End Sub

    <Fact>
    Public Sub BeginTransactionWithPersonnummerAsksForTheAmount()
        Dim asked As New ManualResetEvent(False), amountAsked As New ManualResetEvent(False)
        AddHandler p.PersonnummerRequiredEvent, Sub(e) asked.Set()
        AddHandler p.AmountRequiredEvent, Sub(e) amountAsked.Set()
        ' With an empty amount and VAT and False as the last argument, the swipe leads to
        ' PersonnummerRequiredEvent. Cancelling clears WAITING_FOR_PERSNO.
        p.BeginTransaction("", "", "752", "22", False)
        f.Terminal.Swipe("4571000000000001=2001101123")
        Assert.True(asked.WaitOne(5000))
        p.CancelRequestPersonnummer()
        Assert.False(f.Has(Status.WAITING_FOR_PERSNO))
        ' The reset keeps the next wait from passing on the earlier signal.
        asked.Reset()
        ' PIN data set before the second transaction is not sent: the gateway records an empty
        ' PinMac, and both getters are empty after the decline.
        p.SetPinData("00112233445566778899", "MAC1")
        p.BeginTransaction("", "", "752", "23", False)
        f.Terminal.Swipe("4571000000000001=2001101123")
        Assert.True(asked.WaitOne(5000))
        Assert.Equal(1, p.EnterPersonnummer("811218-9876"))
        Assert.True(amountAsked.WaitOne(5000))
        ' Entering the amount and pressing "E" is enough to reach authorization. The gateway
        ' declines this track with 54.
        Dim declined As AuthorizeEventArgs = f.NextAuthorizeEvent(Sub()
                                                                    p.EnterAmount("200.00", "50.00")
                                                                    Assert.True(f.Showed("E 200.00 - 50.00"))
                                                                    f.Terminal.PressKey("E")
                                                                End Sub)
        Assert.False(declined.AuthorizeOK)
        Assert.Equal("54", p.GetTransactionResponseCode())
        Assert.Equal("", f.Gateway.Transactions.Last().PinMac)
        Assert.Equal("", p.GetPinData()) : Assert.Equal("", p.GetPinMac())
    End Sub

    <Fact>
    Public Sub CancelTransactionStopsTheFlow()
        p.BeginTransaction("10000", "2500", "752", "24")
        f.Terminal.Swipe("4571000000000001=2912101123")
        Assert.True(Eventually(Function() f.Has(Status.WAITING_FOR_PIN)))
        ' Cancelling during the PIN wait ends the transaction and brings back the idle text.
        p.CancelTransaction()
        Assert.False(f.Has(Status.TRANSACTION_ACTIVE))
        Assert.True(f.Showed("V[LKOMMEN"))
    End Sub

    <Fact>
    Public Sub BeginManualTransactionCancelsTheRunningTransaction()
        p.BeginTransaction("10000", "2500", "752", "25")
        f.Terminal.Swipe("4571000000000001=2912101123")
        Assert.True(Eventually(Function() f.Has(Status.WAITING_FOR_PIN)))
        ' The idle texts shown so far are counted first. A new one appearing after
        ' BeginManualTransaction returns "1" shows that the running transaction was ended.
        Dim welcomes As Integer = f.Terminal.Shown.Count(Function(line) line.Contains("V[LKOMMEN"))
        Assert.Equal("1", p.BeginManualTransaction("20000", "4000", "811218-9876", "4571000000000001", "1229", "26"))
        Assert.True(Eventually(Function() f.Terminal.Shown.Count(Function(line) line.Contains("V[LKOMMEN")) > welcomes))
    End Sub
End Class
